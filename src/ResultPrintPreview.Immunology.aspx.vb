Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports QRCoder

Partial Class LabResult_ResultPrintPreview

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Builds the immunology section of the printable report for one sample as an HTML string: a
    ''' title, a four-column table of test, result, reference range and units, and optional
    ''' interpretation rows. Any exception is logged and the method returns an empty string, so a
    ''' half-built table is never returned.
    ''' </summary>
    Private Function DrawImmunologyTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String) As String
        ' strTblLbbc collects the whole section. Besides appending, the method also edits text
        ' already written: Replace fills the title token and strips subgroup labels, so handling a
        ' later row can change markup produced earlier. Only the final ToString, taken after the
        ' table and div are closed, becomes the return value. Any earlier exit goes through the
        ' Catch and discards the builder's contents.
        Dim strTblLbbc As New System.Text.StringBuilder
        Dim results As DataTable
        Dim groupcode As String
        Dim testname As String

        ' The lab parameters are looked up with the session values HoCode and LbCode. Of the
        ' returned settings, only ShowInterpretation is read, when each printed row decides
        ' whether an interpretation row follows it.
        Dim labParameters As LABParameterSettingDTO
        ' This lookup sits before the Try. An exception raised here is therefore not handled by
        ' this method's Catch and reaches the caller, instead of turning into an empty section as
        ' failures inside the Try do.
        labParameters = New LabResultBLL().GetLabParameter(Session("HoCode"), Session("LbCode"))

        Dim objresultBLL As New LabResultBLL
        ' Everything from here on is inside the Try. A failing lookup, a DBNull comparison or a
        ' failed conversion anywhere in the table abandons the whole section, not just the row
        ' being printed, and the method returns an empty string.
        Try
            ' [ResultGroup] is a placeholder that StringBuilder.Replace fills in later. Replace
            ' rewrites every occurrence in the text built so far, so the first group row that
            ' reaches a Replace uses up the token. Status calls from later group rows find nothing
            ' to replace, and the title shows the status of the first group row only.
            strTblLbbc.AppendLine("<div align='center'style='margin-top:10px;' ><b>LABORATORY REPORT <br/>[ResultGroup] </b></div>")
            ' The outer div aligns the table to the left under the centred title. It is closed
            ' together with the table at the end of the Try.
            strTblLbbc.AppendLine("<div align='left'>")
            ' The table itself has no border. The only ruled lines are the bordered separator rows
            ' written after subgroups. The LBBTable class ties the table to styling defined
            ' outside this method.
            strTblLbbc.AppendLine("<table border='0' width='100%' cellpadding='2' cellspacing='0' style='margin-top:10px;' class='LBBTable'>")

            'Header
            strTblLbbc.AppendLine("<tr style='background-color:#e3e3e3;'>")
            ' The four header widths, 30, 20, 30 and 20 percent, add up to 100 and are repeated on
            ' every data cell below. Each printed row must therefore keep exactly four cells in
            ' this order: name, result, reference range, units. The nowrap style keeps the result
            ' and units headers on one line.
            strTblLbbc.AppendLine("<td style='width:30%;'><b> Test Name </b></td>")
            strTblLbbc.AppendLine("<td style='white-space:nowrap;width:20%;'><b> Result </b></td>")
            strTblLbbc.AppendLine("<td style='width:30%;'><b> Ref. Range </b></td>")
            strTblLbbc.AppendLine("<td style='white-space:nowrap;width:20%;'><b> Units </b></td>")
            strTblLbbc.AppendLine("</tr>")

            'Initialize
            groupcode = ""
            ' GetResult receives the four method arguments unchanged plus the literal "N". Every
            ' later filter, group table and printed row comes from this one DataTable. The later
            ' lookups only add reference ranges and interpretations for individual rows.
            results = New LabResultBLL().GetResult(bmcslno, bmccnt, pdcode, pdcodesub, "N")
            ' testname is shared by every printed row. Each row resets it before building its own
            ' reference-range cell.
            testname = ""

            ' When GetResult returns Nothing or no rows, the loop is skipped and no Replace runs.
            ' The title is then written with the literal [ResultGroup] token, followed by a table
            ' holding only the header row.
            If Not IsNothing(results) AndAlso results.Rows.Count > 0 Then
                ' ToTable(True, ...) keeps one row per distinct combination of the listed columns,
                ' in order of first appearance in results, so groups print in the order GetResult
                ' returns them. A group whose rows differ in TSC_CHECKED or TSC_PRINTED appears
                ' once for each combination, and only the first of its rows draws its tests.
                Dim dtlResultGroup As DataTable = (New DataView(results)).ToTable(True, "PGC_DESC", "TSC_CHECKED", "TSC_PRINTED", "PG_CODE")
                ' One row per distinct subgroup. TSC_MAIN_PDCODESUB is the parent code that
                ' sub-tests are listed under, and PG_CODE and PD_CODE tie each subgroup back to
                ' its group and test.
                Dim dtlTestSubGroupResults As DataTable = (New DataView(results)).ToTable(True, "TESTSUBGROUPRESULT", "TSC_MAIN_PDCODESUB", "PG_CODE", "PD_CODE")

                ' This table has one row per distinct combination of test group text, group code
                ' and test code. A result group holding several tests therefore yields several
                ' rows here, and in the per-group layout each of them produces one test group
                ' header.
                Dim dtlGroupResults As DataTable = (New DataView(results)).ToTable(True, "TESTGROUPRESULT", "PG_CODE", "PD_CODE")
                Dim dtlSub As DataTable = (New DataView(results)).ToTable(True, "TSC_PDCODESUB")
                ' drawnGroups records the PG_CODE values already drawn, each wrapped in single
                ' quotes, for example "'10''20'". The quotes stop a code from matching inside a
                ' longer one. After "'11'" has been recorded, a check for code 1 searches for
                ' "'1'", which "'11'" does not contain, so group 1 is still drawn.
                Dim drawnGroups As String = ""
                ' Select with no filter returns every row of dtlResultGroup in table order, which
                ' is the order of first appearance in results.
                For Each row As DataRow In dtlResultGroup.Select
                    ' The test must come before the record that follows it. Testing first lets the
                    ' first row of each group through. Recording it then makes every later row
                    ' with the same PG_CODE skip both the status handling and the drawing.
                    If drawnGroups.Contains("'" & row("PG_CODE") & "'") Then Continue For
                    drawnGroups &= "'" & row("PG_CODE") & "'"
                    ' Pagebrk selects the layout. With "N", each group gets its own centred
                    ' heading row spanning four columns, and the title carries only the status.
                    ' Any other value puts the group description and the status into the title,
                    ' with one group header taken from the first test-group row.
                    If Pagebrk = "N" Then
                        ' In this layout each group opens with its own centred bold heading
                        ' spanning all four columns. The heading is written before the status
                        ' token is handled, so it does not depend on TSC_CHECKED.
                        strTblLbbc.AppendLine("<tr><td align='center' colspan='4'><b>" & row("PGC_DESC") & "</b></td></tr>")
                        ' The DBNull test must stay first, because a late-bound comparison of
                        ' DBNull with a string throws and the Catch would then return an empty
                        ' report. Null and "N" both read as unverified and "P" as provisional. Any
                        ' other TSC_CHECKED value counts as checked and falls through to the
                        ' printed flag, which is read as text so that a null reads as not printed.
                        If IsDBNull(row("TSC_CHECKED")) Then
                            strTblLbbc.Replace("[ResultGroup]", " UNVERIFIED RESULT ")
                        ElseIf row("TSC_CHECKED") = "P" Then
                            strTblLbbc.Replace("[ResultGroup]", " PROVISIONAL RESULT ")
                        ElseIf row("TSC_CHECKED") = "N" Then
                            strTblLbbc.Replace("[ResultGroup]", " UNVERIFIED RESULT ")
                        ElseIf row("TSC_PRINTED").ToString = "Y" Then
                            ' PrintStat is read only when the group row counts as checked and is
                            ' marked printed. "D" writes DUPLICATE without the padding spaces the
                            ' other status texts carry. Any other value clears the token.
                            If PrintStat = "D" Then
                                strTblLbbc.Replace("[ResultGroup]", "DUPLICATE")
                            Else
                                strTblLbbc.Replace("[ResultGroup]", "")
                            End If
                        Else
                            ' A checked row that is not marked printed also clears the token. The
                            ' title keeps its line break but shows no status text under LABORATORY
                            ' REPORT.
                            strTblLbbc.Replace("[ResultGroup]", "")
                        End If

                        ' predsub and subtests start empty each time a group is drawn in this
                        ' layout. They are read by the condition and the filter that follow the
                        ' subgroup loop for each test group below.
                        Dim predsub As String = ""
                        Dim subtests As String = ""
                        ' Test groups are matched to the current result group by PG_CODE in a
                        ' DataTable filter expression, with the code placed between single quotes
                        ' as a string literal.
                        For Each rwtest As DataRow In dtlGroupResults.Select("[PG_CODE]='" & row("PG_CODE") & "'")
                            ' One bold header row is written per test group of the current result
                            ' group, in the order dtlGroupResults holds them. The subgroups and
                            ' result rows that follow are matched against this row's PD_CODE.
                            strTblLbbc.AppendLine("<tr><td colspan='4'><b> " & rwtest("TESTGROUPRESULT") & " </b></td></tr>")
                            ' Every subgroup that shares the test group's PG_CODE is visited. The
                            ' result rows, not the subgroup table alone, decide whether anything
                            ' prints for the pair.
                            For Each rwtestsub As DataRow In dtlTestSubGroupResults.Select("[PG_CODE]='" & rwtest("PG_CODE") & "'")
                                ' A subgroup heading is written only when at least one result row
                                ' links this subgroup's parent code to this test's PD_CODE. The
                                ' next condition also skips it when the parent code is the test
                                ' code itself, because the group header above already names that
                                ' test.
                                If results.Select("[TSC_MAIN_PDCODESUB]='" & rwtestsub("TSC_MAIN_PDCODESUB") & "' AND [PD_CODE]='" & rwtest("PD_CODE") & "'").Count > 0 Then
                                    ' Equals compares the boxed values, so the two codes must be
                                    ' of the same type and match exactly, with no trimming, to
                                    ' count as equal.
                                    If Not rwtest("PD_CODE").Equals(rwtestsub("TSC_MAIN_PDCODESUB")) Then
                                        ' Rows.Count here counts every subgroup of every group in
                                        ' the sample, not only the subgroups of the current group.
                                        If dtlTestSubGroupResults.Rows.Count >= 1 Then
                                            ' The heading is written as "<b>", the subgroup name,
                                            ' then " </b>", with a space before the closing tag.
                                            ' The parent-test check in the row loop below searches
                                            ' for exactly this form. Changing the markup here
                                            ' without changing the search there would leave the
                                            ' heading in the output.
                                            strTblLbbc.AppendLine("<tr><td colspan='4'><b>" & rwtestsub("TESTSUBGROUPRESULT") & " </b></td></tr>")
                                        End If
                                    End If

                                End If
                                ' CopyToDataTable throws InvalidOperationException when the
                                ' selection is empty, and that would end in the Catch with an
                                ' empty section. The PD_CODE used here is taken from a subgroup
                                ' row that was itself built from results.
                                Dim dtlImmunology As DataTable = results.Select("[PD_CODE]='" & rwtestsub("PD_CODE") & "'", "[TGN_NO] ASC").CopyToDataTable

                                ' These rows drive the printed lines, and ordering by TGN_NO fixes
                                ' the sequence of tests within the subgroup.
                                For Each rows As DataRow In results.Select("[TSC_MAIN_PDCODESUB]='" & rwtestsub("TSC_MAIN_PDCODESUB") & "' AND [PD_CODE]='" & rwtest("PD_CODE") & "'", "[TGN_NO] ASC")
                                    ' When a result row is the subgroup's parent test itself, its
                                    ' bold label is removed so the test is not named twice. The
                                    ' search text is the form the subgroup heading above is written
                                    ' in. Replace clears every matching occurrence already in the
                                    ' builder, not only the latest one.
                                    If rows("TSC_PDCODESUB") = rwtestsub("TSC_MAIN_PDCODESUB") Then
                                        ' testgroup rebuilds the subgroup heading in the exact
                                        ' form it was written in. For a subgroup named Panel, the
                                        ' search text is "<b>Panel </b>".
                                        Dim testgroup = "<b>" & rwtestsub("TESTSUBGROUPRESULT") & " </b>"
                                        ' Only bold text in that exact form is removed. A test
                                        ' name that contains the same words is HTML-encoded and
                                        ' not bold, so it stays untouched. The heading's own row
                                        ' stays behind as an empty full-width cell, which prints
                                        ' as a blank line.
                                        strTblLbbc.Replace(testgroup, "")
                                    End If

                                    ' Each result row opens a table row that must receive exactly
                                    ' four cells before it is closed after the units cell.
                                    strTblLbbc.AppendLine("<tr>")
                                    ' The name cell prefers PDC_PRINT and falls back to PDC_DESC.
                                    ' TESTREMARKS, when present, goes on a second line in small
                                    ' italics. Both values are HTML-encoded, so stored markup
                                    ' prints as text.
                                    If Not IsDBNull(rows("PDC_PRINT")) Then
                                        ' TESTREMARKS, when present, goes under the name in a
                                        ' small italic span. Whether the cell takes the one-line
                                        ' or the two-line form depends only on TESTREMARKS being
                                        ' non-null.
                                        If Not IsDBNull(rows("TESTREMARKS")) Then
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & " </td>")
                                        End If
                                    Else
                                        ' Without PDC_PRINT, PDC_DESC supplies the name, with the
                                        ' same remark layout. A null PDC_DESC prints an empty
                                        ' name, because DBNull.ToString returns an empty string.
                                        If Not IsDBNull(rows("TESTREMARKS")) Then
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & " </td>")
                                        End If

                                    End If

                                    ' Reference ranges are fetched once per printed row, keyed by
                                    ' the sample number, the count and the trimmed sub-test code.
                                    Dim dtlNormalRanges As DataTable = New LabResultBLL().GetImmunologyNormalValue(rows("BMC_SLNO"), rows("BMC_CNT"), rows("TSC_PDCODESUB").ToString.Trim)
                                    ' testname collects the whole reference-range cell for the
                                    ' current row and must be reset here. Without the reset, the
                                    ' previous test's ranges would be carried into this cell.
                                    testname = ""
                                    ' The result column is chosen by TSC_NORMTYPE. "N" prints the
                                    ' numeric TSN_RESULT, and any other non-null type prints the
                                    ' text TSC_RESULT or an empty cell. A null type prints
                                    ' TSC_RESULT when present and otherwise falls back to
                                    ' TSN_RESULT.
                                    If Not IsDBNull(rows("TSC_NORMTYPE")) Then
                                        ' The comparison with "N" is late-bound. The outer test
                                        ' has already taken the null case, so this comparison sees
                                        ' only non-null type values.
                                        If rows("TSC_NORMTYPE") = "N" Then
                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                ' FormatNumber rounds to PDN_RESULTROUND decimals
                                                ' with digit grouping turned off, using the current
                                                ' culture. For example, TSN_RESULT 1234.5678 with
                                                ' PDN_RESULTROUND 2 prints 1234.57, not 1,234.57. A
                                                ' null PDN_RESULTROUND makes CInt throw, which ends
                                                ' in the Catch with an empty report.
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            Else
                                                ' Whatever PDC_RESULTROUND holds, TSN_RESULT is
                                                ' formatted here to PDN_RESULTROUND decimal places.
                                                ' FormatNumber cannot convert a null TSN_RESULT to a
                                                ' number, so a typed numeric row without a numeric
                                                ' result ends in the Catch.
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            End If

                                            ' When the range table is Nothing, testname stays
                                            ' empty but the range cell below is still written, so
                                            ' the row keeps four cells.
                                            If Not IsNothing(dtlNormalRanges) Then
                                                ' Ranges are appended in the order the lookup
                                                ' returns them, and each ends with its own line
                                                ' break. The cell therefore reads from top to bottom
                                                ' in that order.
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    ' Or evaluates both sides, which works here because
                                                    ' DBNull.ToString returns an empty string. In this
                                                    ' branch a blank label adds one space before the
                                                    ' range. Branches that add "" insert nothing, so
                                                    ' their entry starts with the range's own leading
                                                    ' space.
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += " "
                                                    Else
                                                        ' NVL_DESC is a label written before the range.
                                                        ' Replace is called late-bound on the Object value,
                                                        ' so this compiles only with Option Strict Off and
                                                        ' needs a String at run time. Only "<" and ">"
                                                        ' become numeric entities, so a label such as "<18
                                                        ' yrs" prints literally.
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    ' A non-blank NRC_VAL text range takes precedence,
                                                    ' and the numeric bounds are used only when it is
                                                    ' null or whitespace.
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        ' When both bounds are non-zero the range prints as
                                                        ' "from-to". NRN_VAL_FROM 3.5, NRN_VAL_TO 12 and
                                                        ' PDN_RESULTROUND 1 give " 3.5-12.0". The bounds use
                                                        ' the result's own decimal count so they line up
                                                        ' with the printed result.
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            ' If either bound is null, the late-bound comparison
                                                            ' with 0.0 throws. Because And evaluates both sides,
                                                            ' a null in either bound ends in the Catch. CInt is
                                                            ' called only inside a branch whose condition holds,
                                                            ' so when both bounds are zero a null
                                                            ' PDN_RESULTROUND is never converted here.
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                ' The test is "<> 0", not "> 0", so a negative lower
                                                                ' bound also prints as a pair: FROM -1, TO 1 and
                                                                ' zero decimals give " -1-1". The two bounds are not
                                                                ' compared with each other, so FROM 5 and TO 3 print
                                                                ' " 5-3". Rounding can turn a small non-zero bound
                                                                ' into zero: FROM 0.04 with one decimal prints
                                                                ' "0.0".
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        ' Zero acts as "no bound". A lower bound with a zero
                                                        ' upper bound prints "  >from": FROM 5, TO 0 and
                                                        ' PDN_RESULTROUND 0 give "  >5". The bare ">" and
                                                        ' "<" are written unescaped. A "<" followed by a
                                                        ' digit does not start an HTML tag, so it prints as
                                                        ' text.
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                ' The two spaces before ">" come from the literal
                                                                ' here, not from the label. A labelled entry such as
                                                                ' "Adult" therefore reads "Adult  >5.00" with two
                                                                ' decimals.
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        ' An upper bound alone prints "  <to": FROM 0, TO
                                                        ' 0.5 with two decimals gives "  <0.50". When both
                                                        ' bounds are zero, none of the three tests matches
                                                        ' and the entry holds only the label and the line
                                                        ' break. A negative FROM with TO 0 also prints no
                                                        ' numbers.
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        ' Each range entry ends with a line break so that
                                                        ' several rows of dtlNormalRanges stack inside one
                                                        ' cell. Two labelled ranges give "Male 13.0-17.0
                                                        ' <br/>Female 12.0-15.5 <br/>".
                                                        testname += " <br/>"
                                                    Else
                                                        ' The text range is appended after a space with only
                                                        ' "<" and ">" escaped. "< 200" stored in NRC_VAL is
                                                        ' written as "&#60; 200" and shows as "< 200".
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                    End If

                                                Next
                                            End If
                                            ' The range cell is written even when empty so that
                                            ' the units cell lands in the fourth column.
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        Else
                                            ' Other result types print TSC_RESULT as text with "<"
                                            ' and ">" escaped, so a value like ">1:320" keeps its
                                            ' sign. A null result gives an empty cell to hold the
                                            ' column.
                                            If Not IsDBNull(rows("TSC_RESULT")) Then
                                                ' The text result keeps one space on each side
                                                ' inside the cell. Only "<" and ">" are replaced
                                                ' here, while the name and units cells use
                                                ' HtmlEncode. An ampersand in the result is
                                                ' therefore written to the markup unchanged. Replace
                                                ' is called late-bound on the field value, so the
                                                ' value must be a String at run time.
                                                strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & " </td>")
                                            Else
                                                ' A null text result still writes an empty result
                                                ' cell, so the range and units stay in their
                                                ' columns.
                                                strTblLbbc.AppendLine("<td style='width:20%;'></td>")
                                            End If
                                            ' The ranges for a text-type result follow the same
                                            ' rules as for the numeric type, including one space
                                            ' for a blank label. The only difference is in the
                                            ' text-range branch, which ends each entry with "
                                            ' <br/>", with a space before the break.
                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += " "
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        ' The bounds are formatted with PDN_RESULTROUND even
                                                        ' though the result itself prints as text. A null
                                                        ' PDN_RESULTROUND therefore ends in the Catch here
                                                        ' only when a non-zero numeric bound is present.
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & " <br/>"

                                                    End If

                                                Next
                                            End If
                                            ' The range cell is written even when no range was
                                            ' found, so the units cell stays in the fourth column.
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        End If
                                    Else
                                        ' With no TSC_NORMTYPE, a stored text result wins over the
                                        ' numeric one. Ranges here are built as above, except that
                                        ' a blank label adds nothing instead of a space.
                                        If Not IsDBNull(rows("TSC_RESULT")) Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & " </td>")
                                            ' Range building here differs from the typed branches
                                            ' only in the blank label, which adds nothing. An
                                            ' unlabelled range from 3.5 to 12 with one decimal
                                            ' becomes " 3.5-12.0 <br/>", with a single leading
                                            ' space.
                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += ""
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        ' This branch ends a text range with "<br />", which
                                                        ' browsers render the same as "<br/>".
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br />"

                                                    End If

                                                Next
                                            End If
                                            ' As in every branch, the range cell is written
                                            ' whether or not testname gained any text.
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        Else
                                            ' Fallback when both TSC_NORMTYPE and TSC_RESULT are
                                            ' null: TSN_RESULT is printed with the same rounding
                                            ' as the "N" type.
                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                ' This numeric fallback needs PDC_RESULTROUND to be
                                                ' non-null for its comparison and PDN_RESULTROUND to
                                                ' be convertible by CInt. If either fails, the
                                                ' method goes to the Catch, just as for the "N"
                                                ' type.
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            Else
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            End If

                                            ' Ranges here follow the same rules as the text branch
                                            ' before it: blank labels add nothing and bounds use
                                            ' the result's decimal count. A text range ends with
                                            ' "<br/>" rather than "<br />".
                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += ""
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                    End If

                                                Next
                                            End If
                                            ' The range cell is closed with a space on each side
                                            ' of testname, as in the other branches, so all four
                                            ' result paths give the same cell layout.
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        End If
                                    End If
                                    ' Units always close the row as the fourth cell. A null
                                    ' TSC_UNITS prints as an empty cell because DBNull.ToString is
                                    ' empty.
                                    strTblLbbc.AppendLine("<td style='width:20%;'> " & HttpUtility.HtmlEncode(rows("TSC_UNITS").ToString) & " </td>")
                                    ' The result row is closed before any interpretation is
                                    ' considered. An interpretation therefore appears as a
                                    ' separate full-width row directly under its test.
                                    strTblLbbc.AppendLine("</tr>")

                                    ' Request searches the query string, form, cookies and server
                                    ' variables. When interprtn is absent, Request returns
                                    ' Nothing, which VB compares as equal to "", so both tests
                                    ' fail and the default "Y" applies. When it is present, its
                                    ' value is used as is: "N" or an empty value hides
                                    ' interpretations, and only an exact "Y" shows them.
                                    If Request("interprtn") <> "" Or Not IsNothing(Request("interprtn")) Then
                                        ' showIntprtn is reassigned for every printed row from the
                                        ' same request value. Within one request it holds the same
                                        ' value for every row.
                                        showIntprtn = Request("interprtn")
                                    Else
                                        showIntprtn = "Y"
                                    End If
                                    ' An interpretation row needs all three switches to be "Y":
                                    ' the ShowInterpretation setting, the request flag and the
                                    ' test's own PDC_INTERPRETATIONSTATUS.
                                    If labParameters.ShowInterpretation = "Y" AndAlso showIntprtn = "Y" AndAlso rows("PDC_INTERPRETATIONSTATUS") = "Y" Then
                                        ' Interpretations are fetched through the single
                                        ' objresultBLL created at the top, while result and range
                                        ' lookups each create a new LabResultBLL.
                                        Dim dtlinpt As DataTable = objresultBLL.GetInterPretation(rows("bmc_slno"), rows("bmc_cnt"), rows("pd_code"), rows("tsc_pdcodesub"), "N", "Y", "N")
                                        ' Only the first interpretation row is printed. An empty
                                        ' table prints nothing, and the next test follows
                                        ' directly.
                                        If dtlinpt.Rows.Count > 0 Then
                                            ' The interepretation value is read with ToString, so
                                            ' a null value in the first row writes an empty
                                            ' full-width row rather than failing.
                                            strTblLbbc.AppendLine("<tr>")
                                            ' The interpretation spans all four columns. "<" and
                                            ' ">" become entities, so the stored text prints
                                            ' literally instead of being read as markup.
                                            strTblLbbc.AppendLine("<td colspan='4'>" & dtlinpt.Rows(0)("interepretation").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                            strTblLbbc.AppendLine("</tr>")
                                        End If

                                    End If

                                Next
                                ' A bordered separator closes a subgroup only when it printed at
                                ' least one row. The filter is the same one that drives the loop
                                ' above, so a subgroup with no rows for this test leaves no empty
                                ' line.
                                If results.Select("[TSC_MAIN_PDCODESUB]='" & rwtestsub("TSC_MAIN_PDCODESUB") & "' AND [PD_CODE]='" & rwtest("PD_CODE") & "'", "[TGN_NO] ASC").Count > 0 Then
                                    ' The separator is an empty full-width cell with a solid black
                                    ' border, which prints as a horizontal rule between subgroups.
                                    strTblLbbc.AppendLine("<tr><td colspan='4' style='border:1px solid #000;'></td></tr>")
                                End If

                            Next

                            ' This block runs only when predsub and subtests both hold non-blank
                            ' text after trimming. And evaluates both operands, so both strings
                            ' are trimmed even when the first one is already blank.
                            If predsub.Trim.Length > 0 And subtests.Trim.Length > 0 Then

                                ' The filter selects the rows under parent code predsub whose
                                ' sub-test code appears in the list held by subtests. The IN
                                ' clause needs comma-separated quoted literals, and TrimEnd(",")
                                ' removes trailing commas, so a list built as "'A','B'," becomes
                                ' "'A','B'". The rows print in TGN_NO order.
                                For Each rows As DataRow In results.Select("[TSC_MAIN_PDCODESUB]='" & predsub & "' AND [TSC_PDCODESUB] IN (" & subtests.TrimEnd(",") & ")", "[TGN_NO] ASC")
                                    ' Rows printed here get the same four cells as in the subgroup
                                    ' loop (name with optional remark, result, ranges and units)
                                    ' and may be followed by an interpretation row.
                                    strTblLbbc.AppendLine("<tr>")
                                    If Not IsDBNull(rows("PDC_PRINT")) Then
                                        If Not IsDBNull(rows("TESTREMARKS")) Then
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & " </td>")
                                        End If

                                    Else
                                        If Not IsDBNull(rows("TESTREMARKS")) Then
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & " </td>")
                                        End If

                                    End If

                                    ' As in the subgroup loop, each printed row makes one range
                                    ' lookup keyed by sample number, count and trimmed sub-test
                                    ' code. testname is reset before its cell is built.
                                    Dim dtlNormalRanges As DataTable = New LabResultBLL().GetImmunologyNormalValue(rows("BMC_SLNO"), rows("BMC_CNT"), rows("TSC_PDCODESUB").ToString.Trim)
                                    testname = ""
                                    ' Result selection matches the subgroup loop. "N" prints
                                    ' TSN_RESULT, any other type prints TSC_RESULT or an empty
                                    ' cell, and no type prints TSC_RESULT when present and
                                    ' otherwise TSN_RESULT.
                                    If Not IsDBNull(rows("TSC_NORMTYPE")) Then
                                        If rows("TSC_NORMTYPE") = "N" Then

                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            Else
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            End If

                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    ' For typed results in this block, a blank label
                                                    ' adds one space before the range, as in the
                                                    ' subgroup loop.
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += " "
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                    End If

                                                Next
                                            End If
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        Else
                                            If Not IsDBNull(rows("TSC_RESULT")) Then
                                                strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & " </td>")
                                            Else
                                                strTblLbbc.AppendLine("<td style='width:20%;'></td>")
                                            End If
                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += " "
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        ' For a non-numeric type, text ranges here also end
                                                        ' with " <br/>", keeping the space before the break.
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & " <br/>"

                                                    End If

                                                Next
                                            End If
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        End If
                                    Else
                                        ' Untyped rows in this block add nothing for a blank
                                        ' label. A text range written after a stored text result
                                        ' ends with "<br />".
                                        If Not IsDBNull(rows("TSC_RESULT")) Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & " </td>")
                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += ""
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br />"

                                                    End If

                                                Next
                                            End If
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        Else
                                            ' When neither a type nor a text result is present,
                                            ' the rounded TSN_RESULT prints. The same CInt and
                                            ' DBNull rules apply as in the subgroup loop.
                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            Else
                                                strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                            End If

                                            If Not IsNothing(dtlNormalRanges) Then
                                                For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                    If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                        testname += ""
                                                    Else
                                                        testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                    End If
                                                    If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                        If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                            If rows("PDC_RESULTROUND") = "Y" Then
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            Else
                                                                testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                            End If

                                                        End If
                                                        testname += " <br/>"
                                                    Else
                                                        testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                    End If

                                                Next
                                            End If
                                            strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                        End If
                                    End If

                                    ' The units cell closes the row as the fourth cell,
                                    ' HTML-encoded, and empty when TSC_UNITS is null.
                                    strTblLbbc.AppendLine("<td style='width:20%;'> " & HttpUtility.HtmlEncode(rows("TSC_UNITS").ToString) & " </td>")
                                    strTblLbbc.AppendLine("</tr>")

                                    ' A request value that is present, even an empty one, is used
                                    ' as is. An absent one defaults to "Y", as in the subgroup
                                    ' loop.
                                    If Request("interprtn") <> "" Or Not IsNothing(Request("interprtn")) Then
                                        showIntprtn = Request("interprtn")
                                    Else
                                        showIntprtn = "Y"
                                    End If
                                    If labParameters.ShowInterpretation = "Y" AndAlso showIntprtn = "Y" AndAlso rows("PDC_INTERPRETATIONSTATUS") = "Y" Then
                                        ' Only the first interpretation row returned for the test
                                        ' is printed. It spans all four columns, with "<" and ">"
                                        ' turned into entities.
                                        Dim dtlinpt As DataTable = objresultBLL.GetInterPretation(rows("bmc_slno"), rows("bmc_cnt"), rows("pd_code"), rows("tsc_pdcodesub"), "N", "Y", "N")
                                        If dtlinpt.Rows.Count > 0 Then
                                            strTblLbbc.AppendLine("<tr>")
                                            strTblLbbc.AppendLine("<td colspan='4'>" & dtlinpt.Rows(0)("interepretation").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                            strTblLbbc.AppendLine("</tr>")
                                        End If

                                    End If

                                Next

                                ' This block closes with a single separator after all its rows.
                                strTblLbbc.AppendLine("<tr><td colspan='4' style='border:1px solid #000;'></td></tr>")
                            End If

                        Next


                    Else

                        '*** For Result GroupName 
                        If IsDBNull(row("TSC_CHECKED")) Then
                            ' In the page-break layout the title carries the group description
                            ' followed by the bracketed status, e.g. "<PGC_DESC>( PROVISIONAL
                            ' RESULT )". A null TSC_PRINTED is tested before it is compared. A
                            ' TSC_PRINTED value other than null, "N" or "Y" replaces nothing and
                            ' leaves the token for the next group row.
                            strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC") & "( UNVERIFIED RESULT )")
                        ElseIf row("TSC_CHECKED") = "P" Then
                            strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC") & "( PROVISIONAL RESULT )")
                        ElseIf row("TSC_CHECKED") = "N" Then
                            strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC") & "( UNVERIFIED RESULT )")
                        ElseIf IsDBNull(row("TSC_PRINTED")) Then
                            ' A checked row whose TSC_PRINTED is null or "N" puts only the group
                            ' description into the title, with no bracketed status.
                            strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC"))
                        ElseIf row("TSC_PRINTED") = "N" Then
                            strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC"))
                        ElseIf row("TSC_PRINTED") = "Y" Then
                            ' Here too, PrintStat "D" appends "(DUPLICATE)" directly after the
                            ' description, and any other value leaves the description alone.
                            If PrintStat = "D" Then
                                strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC") & "(DUPLICATE)")
                            Else
                                strTblLbbc.Replace("[ResultGroup]", row("PGC_DESC"))
                            End If

                        End If

                        ' In this layout only the first row of dtlGroupResults supplies the group
                        ' header and the PD_CODE compared below. The remaining test-group rows are
                        ' not visited.
                        strTblLbbc.AppendLine("<tr><td colspan='4'><b> " & dtlGroupResults.Rows(0)("TESTGROUPRESULT") & " </b></td></tr>")


                        ' As in the other layout, predsub and subtests start empty for each group
                        ' drawn. They are read by the extra block that follows this layout's
                        ' subgroup loop.
                        Dim predsub As String = ""
                        Dim subtests As String = ""
                        ' Every distinct subgroup of the current group is visited here.
                        For Each rwtestsub As DataRow In dtlTestSubGroupResults.Select("[PG_CODE]='" & row("PG_CODE") & "'")

                            ' The subgroup heading is written unless its parent code equals the
                            ' first test group's PD_CODE. And evaluates both operands, and <>
                            ' compares the values late-bound.
                            If dtlTestSubGroupResults.Rows.Count >= 1 And dtlGroupResults.Rows(0)("PD_CODE") <> rwtestsub("TSC_MAIN_PDCODESUB") Then
                                ' The heading is written as "<b>", the name, then " </b>". Unlike
                                ' the other layout, it is written without first checking that any
                                ' result row links this subgroup to a test code.
                                strTblLbbc.AppendLine("<tr><td colspan='4'><b>" & rwtestsub("TESTSUBGROUPRESULT") & " </b></td></tr>")
                            End If


                            ' CopyToDataTable throws on an empty selection, which would end in the
                            ' Catch. The selection here is keyed by the PD_CODE of the first
                            ' test-group row, not by the subgroup.
                            Dim dtlImmunology As DataTable = results.Select("[PD_CODE]='" & dtlGroupResults.Rows(0)("PD_CODE") & "'", "[TGN_NO] ASC").CopyToDataTable
                            ' Rows are selected by parent code alone, without the PD_CODE
                            ' condition used in the other layout, and print in TGN_NO order.
                            For Each rows As DataRow In results.Select("[TSC_MAIN_PDCODESUB]='" & rwtestsub("TSC_MAIN_PDCODESUB") & "'", "[TGN_NO] ASC")

                                ' This layout removes the plain subgroup name rather than bold
                                ' markup. Replace deletes every earlier occurrence of that text
                                ' anywhere in the builder, including the heading written above and
                                ' any matching text inside test names or ranges already written.
                                If rows("TSC_PDCODESUB") = rwtestsub("TSC_MAIN_PDCODESUB") Then
                                    ' The removal happens before the current row's own cells are
                                    ' appended, so it can only change text already written.
                                    ' StringBuilder.Replace rejects an empty search string with an
                                    ' ArgumentException, so an empty subgroup name here ends in
                                    ' the Catch.
                                    strTblLbbc.Replace(rwtestsub("TESTSUBGROUPRESULT"), "")
                                End If

                                ' In this layout the range lookup and the reset of testname come
                                ' before the row is opened, the reverse of the other layout. The
                                ' output is the same, because neither step writes to the builder.
                                Dim dtlNormalRanges As DataTable = New LabResultBLL().GetImmunologyNormalValue(rows("BMC_SLNO"), rows("BMC_CNT"), rows("TSC_PDCODESUB").ToString.Trim)
                                testname = ""

                                ' The row opened here must again receive exactly four cells: name,
                                ' result, range, units.
                                strTblLbbc.AppendLine("<tr>")
                                If Not IsDBNull(rows("PDC_PRINT")) Then
                                    If Not IsDBNull(rows("TESTREMARKS")) Then
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                    Else
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & " </td>")
                                    End If

                                Else
                                    If Not IsDBNull(rows("TESTREMARKS")) Then
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                    Else
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & " </td>")
                                    End If

                                End If


                                ' The result column follows the same rules as the other layout:
                                ' "N" prints the numeric value, another type prints text or an
                                ' empty cell, and a null type prints text when present and
                                ' otherwise the number.
                                If Not IsDBNull(rows("TSC_NORMTYPE")) Then
                                    If rows("TSC_NORMTYPE") = "N" Then

                                        ' As in every numeric branch, both values of
                                        ' PDC_RESULTROUND format TSN_RESULT to PDN_RESULTROUND
                                        ' decimal places.
                                        If rows("PDC_RESULTROUND") = "Y" Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        End If

                                        ' Ranges in this layout use the same bound rules as the
                                        ' other one. Only the handling of blank labels and the
                                        ' spacing before line breaks differ.
                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    ' In this layout a blank label adds nothing, so each
                                                    ' entry starts with the range's own leading space.
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        ' The range cell is written even when no range was built,
                                        ' so units stay in the fourth column.
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    Else
                                        If Not IsDBNull(rows("TSC_RESULT")) Then
                                            ' This text result cell has no space before its
                                            ' closing tag, unlike the other layout. HTML collapses
                                            ' that whitespace, so the printed text looks the same.
                                            strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & "</td>")
                                        Else
                                            ' A null text result still yields an empty cell to
                                            ' hold the result column.
                                            strTblLbbc.AppendLine("<td style='width:20%;'></td>")
                                        End If

                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If


                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    ' In this layout a text range for a non-numeric type
                                                    ' ends with "<br/>" and no space before it, where
                                                    ' the other layout writes " <br/>".
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    End If
                                Else
                                    ' Untyped rows in this layout follow the same rule as the
                                    ' other layout: stored text first, otherwise the rounded
                                    ' TSN_RESULT.
                                    If Not IsDBNull(rows("TSC_RESULT")) Then
                                        strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & "</td>")

                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    ' After a stored text result, a text range ends here
                                                    ' with "<br/>", while the matching branch of the
                                                    ' other layout uses "<br />". Both render as a line
                                                    ' break.
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    Else
                                        ' When both TSC_NORMTYPE and TSC_RESULT are null,
                                        ' TSN_RESULT prints with the decimal count from
                                        ' PDN_RESULTROUND, as in the other layout's fallback.
                                        If rows("PDC_RESULTROUND") = "Y" Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        End If

                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    End If
                                End If

                                ' Units close the row as the fourth cell, HTML-encoded and empty
                                ' when null.
                                strTblLbbc.AppendLine("<td style='width:20%;'> " & HttpUtility.HtmlEncode(rows("TSC_UNITS").ToString) & " </td>")
                                ' The row is closed before any interpretation, so an
                                ' interpretation appears as its own full-width row under the test.
                                strTblLbbc.AppendLine("</tr>")

                                ' Same rule as the other layout: a missing interprtn defaults to
                                ' "Y", and any value that is present, even an empty one, is used
                                ' as is.
                                If Request("interprtn") <> "" Or Not IsNothing(Request("interprtn")) Then
                                    showIntprtn = Request("interprtn")
                                Else
                                    showIntprtn = "Y"
                                End If
                                ' The interpretation rule is the same as in the other layout. The
                                ' setting, the request flag and the test's status must all be "Y",
                                ' and AndAlso keeps the status comparison from running otherwise.
                                If labParameters.ShowInterpretation = "Y" AndAlso showIntprtn = "Y" AndAlso rows("PDC_INTERPRETATIONSTATUS") = "Y" Then
                                    ' Interpretations again go through the single objresultBLL,
                                    ' with the same fixed trailing arguments as in the other
                                    ' layout.
                                    Dim dtlinpt As DataTable = objresultBLL.GetInterPretation(rows("bmc_slno"), rows("bmc_cnt"), rows("pd_code"), rows("tsc_pdcodesub"), "N", "Y", "N")
                                    If dtlinpt.Rows.Count > 0 Then
                                        strTblLbbc.AppendLine("<tr>")
                                        ' Only the first returned row is printed, with "<" and ">"
                                        ' turned into entities and a null text printing as an
                                        ' empty row.
                                        strTblLbbc.AppendLine("<td colspan='4'>" & dtlinpt.Rows(0)("interepretation").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                        strTblLbbc.AppendLine("</tr>")
                                    End If

                                End If
                            Next
                            ' In this layout a separator follows every subgroup, including
                            ' subgroups that printed no rows.
                            strTblLbbc.AppendLine("<tr><td colspan='4' style='border:1px solid #000;'></td></tr>")

                        Next
                        ' As in the other layout, this block runs only when predsub and subtests
                        ' both hold non-blank text after trimming.
                        If predsub.Trim.Length > 0 And subtests.Trim.Length > 0 Then

                            ' The filter uses the same IN form as the other layout's extra block.
                            ' In this block a blank label adds nothing for every result type,
                            ' including the typed numeric one.
                            For Each rows As DataRow In results.Select("[TSC_MAIN_PDCODESUB]='" & predsub & "' AND [TSC_PDCODESUB] IN (" & subtests.TrimEnd(",") & ")", "[TGN_NO] ASC")
                                ' Here the range lookup and the testname reset come before the row
                                ' is opened, matching this layout's subgroup loop.
                                Dim dtlNormalRanges As DataTable = New LabResultBLL().GetImmunologyNormalValue(rows("BMC_SLNO"), rows("BMC_CNT"), rows("TSC_PDCODESUB").ToString.Trim)
                                testname = ""
                                strTblLbbc.AppendLine("<tr>")
                                If Not IsDBNull(rows("PDC_PRINT")) Then
                                    If Not IsDBNull(rows("TESTREMARKS")) Then
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                    Else
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_PRINT").ToString) & " </td>")
                                    End If

                                Else
                                    If Not IsDBNull(rows("TESTREMARKS")) Then
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & "<br/><span style='color:black;font-size:10px;font-style: italic;'>" & HttpUtility.HtmlEncode(rows("TESTREMARKS").ToString) & "</span>" & " </td>")
                                    Else
                                        strTblLbbc.AppendLine("<td style='width:30%;' > " & HttpUtility.HtmlEncode(rows("PDC_DESC").ToString) & " </td>")
                                    End If

                                End If


                                ' Result selection follows the shared rule: "N" prints the rounded
                                ' number, another type prints text or an empty cell, and no type
                                ' prints text when present and otherwise the number.
                                If Not IsDBNull(rows("TSC_NORMTYPE")) Then
                                    If rows("TSC_NORMTYPE") = "N" Then

                                        If rows("PDC_RESULTROUND") = "Y" Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        End If

                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        ' The range cell is written whether or not any range text
                                        ' was built.
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    Else
                                        If Not IsDBNull(rows("TSC_RESULT")) Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & "</td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:20%;'></td>")
                                        End If
                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        ' Each result path writes exactly one range cell, so the
                                        ' units cell that follows stays fourth.
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    End If
                                Else
                                    If Not IsDBNull(rows("TSC_RESULT")) Then
                                        strTblLbbc.AppendLine("<td style='width:20%;'> " & rows("TSC_RESULT").Replace("<", "&#60;").Replace(">", "&#62;") & "</td>")
                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        ' Untyped text results print their range cell the same way
                                        ' as the typed branches.
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    Else
                                        If rows("PDC_RESULTROUND") = "Y" Then
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        Else
                                            strTblLbbc.AppendLine("<td style='width:20%;'>" & FormatNumber(rows("TSN_RESULT"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "</td>")
                                        End If

                                        If Not IsNothing(dtlNormalRanges) Then
                                            For Each rwtestrange As DataRow In dtlNormalRanges.Rows
                                                If IsDBNull(rwtestrange("NVL_DESC")) Or rwtestrange("NVL_DESC").ToString.Trim.Length = 0 Then
                                                    testname += ""
                                                Else
                                                    testname &= rwtestrange("NVL_DESC").Replace("<", "&#60;").Replace(">", "&#62;")
                                                End If
                                                If IsDBNull(rwtestrange("NRC_VAL")) Or rwtestrange("NRC_VAL").ToString.Trim.Length = 0 Then
                                                    If rwtestrange("NRN_VAL_FROM") <> 0.0 And rwtestrange("NRN_VAL_TO") <> 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += " " & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False) & "-" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") > 0.0 And rwtestrange("NRN_VAL_TO") = 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  >" & FormatNumber(rwtestrange("NRN_VAL_FROM"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    If rwtestrange("NRN_VAL_FROM") = 0.0 And rwtestrange("NRN_VAL_TO") > 0.0 Then
                                                        If rows("PDC_RESULTROUND") = "Y" Then
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        Else
                                                            testname += "  <" & FormatNumber(rwtestrange("NRN_VAL_TO"), CInt(rows("PDN_RESULTROUND")), , , TriState.False)
                                                        End If

                                                    End If
                                                    testname += " <br/>"
                                                Else
                                                    testname = testname & " " & rwtestrange("NRC_VAL").Replace("<", "&#60;").Replace(">", "&#62;") & "<br/>"

                                                End If

                                            Next
                                        End If
                                        ' The numeric fallback writes its range cell as well,
                                        ' keeping the four-cell layout.
                                        strTblLbbc.AppendLine("<td style='width:30%;'> " & testname & " </td>")
                                    End If
                                End If

                                ' The units cell is HTML-encoded and closes the row, as in every
                                ' other path.
                                strTblLbbc.AppendLine("<td style='width:20%;'> " & HttpUtility.HtmlEncode(rows("TSC_UNITS").ToString) & " </td>")
                                strTblLbbc.AppendLine("</tr>")

                                ' The same request rule applies: an absent interprtn defaults to
                                ' "Y", and any present value is used unchanged.
                                If Request("interprtn") <> "" Or Not IsNothing(Request("interprtn")) Then
                                    showIntprtn = Request("interprtn")
                                Else
                                    showIntprtn = "Y"
                                End If
                                ' An interpretation row follows only when the setting, the request
                                ' flag and the test's own status are all "Y".
                                If labParameters.ShowInterpretation = "Y" AndAlso showIntprtn = "Y" AndAlso rows("PDC_INTERPRETATIONSTATUS") = "Y" Then
                                    Dim dtlinpt As DataTable = objresultBLL.GetInterPretation(rows("bmc_slno"), rows("bmc_cnt"), rows("pd_code"), rows("tsc_pdcodesub"), "N", "Y", "N")
                                    If dtlinpt.Rows.Count > 0 Then
                                        strTblLbbc.AppendLine("<tr>")
                                        strTblLbbc.AppendLine("<td colspan='4'>" & dtlinpt.Rows(0)("interepretation").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                        strTblLbbc.AppendLine("</tr>")
                                    End If

                                End If

                            Next

                            ' One separator closes the block after all its rows.
                            strTblLbbc.AppendLine("<tr><td colspan='4' style='border:1px solid #000;'></td></tr>")
                        End If
                    End If

                    ' groupcode takes the description of the group just drawn. Assigning a null
                    ' PGC_DESC to this String variable fails the conversion and ends in the Catch.
                    groupcode = row("PGC_DESC")

                Next
            End If

            ' The table and its wrapping div are closed only when no exception occurred. A failure
            ' returns "" instead of unclosed markup.
            strTblLbbc.AppendLine("</table>")

            ' The div opened under the title is closed last, after the table.
            strTblLbbc.AppendLine("</div>")
            ' Assigning to the function name sets the return value. The section is returned only
            ' once the table and div have both been closed.
            DrawImmunologyTest = strTblLbbc.ToString
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the requested URL,
            ' and the exception itself is passed alongside. Returning "" lets the rest of the page
            ' render without this section.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' An empty string is returned in place of any partial markup, and the log entry is the
            ' only trace of the failure.
            Return ""
        End Try
    End Function


End Class
