Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports System.Configuration
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.tool.xml

Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the cytology placeholders in the _FileData template, then pastes the filled template
    ''' into [Result] of _FileDataCombined. Both strings are ByRef, so the caller's copies are what
    ''' change. If an exception occurs, both strings keep whatever replacements had already been
    ''' made before it.
    ''' </summary>
    Public Sub DrawCytologyTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        ' _GenFun is created before the Try so the Catch block can use it for logging and for the
        ' error script. An exception thrown by this constructor is not handled here and leaves the
        ' method.
        Dim _GenFun As New GenFunction
        Try
            ' _LabResultBLL stays in use after the findings are built, because the technician and
            ' signature lookups near the end call it again.
            Dim _LabResultBLL As New LabResultBLL
            ' bmcslno, bmccnt and pdcode are passed through unchanged to select the cytology rows,
            ' and each DataTable row yields one rendered findings block below. If the call returns
            ' Nothing, the Rows check that follows throws and the Catch block handles it, so no
            ' placeholder in either string is replaced.
            Dim _TestDetails As DataTable = _LabResultBLL.GetCytologyResultPrintingDetails(bmcslno, bmccnt, pdcode)
            ' The whole findings HTML builds up in this string and is substituted into
            ' [LabresultData] only at the end.
            Dim _TestResult As String = ""

            ' With no detail rows, the report shows "No Result Found" and all technician lookups
            ' are skipped.
            If _TestDetails.Rows.Count > 0 Then
                ' _TechnicianCodes is filled from the distinct view below and is read only by the
                ' signature loop after all findings are built.
                Dim _TechnicianCodes As DataTable
                ' Both tables are loaded once after the row loop, not once per result row. Each
                ' technician code is then searched in them with DataTable.Select.
                Dim _LabTechnicianSignatures As DataTable, _LabTechnicianResult As DataTable
                Dim _SubTestName As String
                ' _Count is shared by every numbered list, and each list resets it before its
                ' first item.
                Dim _ShowDupDetectType, _Count As Integer

                ' The DataView is created with no filter or sort and is used only to call ToTable
                ' with distinct set. The source table itself is not changed.
                Dim dv As New DataView(_TestDetails)
                ' Holds one row per distinct LT_CODE, so a technician who appears on several
                ' result rows is signed only once. This table drives the signature loop below.
                _TechnicianCodes = dv.ToTable(True, "LT_CODE")

                ' Starting from "" keeps _SubTestName defined before the header choice below, and
                ' every branch of that choice overwrites it.
                _SubTestName = ""
                ' The header is taken from the first row only. A provisional result (TSC_CHECKED =
                ' "P") wins over the printed flag and gets "(PROVISIONAL RESULT)" appended with no
                ' space before it.
                If (_TestDetails.Rows(0).Item("TSC_CHECKED") = "P") Then
                    ' Example: PGC_DESC "Pap Smear" with TSC_CHECKED "P" gives "Pap
                    ' Smear(PROVISIONAL RESULT)". TSC_PRINTED and PrintStat make no difference
                    ' here, because this test comes first.
                    _SubTestName = _TestDetails.Rows(0).Item("PGC_DESC") & "(PROVISIONAL RESULT)"
                ElseIf (_TestDetails.Rows(0).Item("TSC_PRINTED") = "Y") Then
                    ' An already printed result shown with PrintStat "D" is headed by
                    ' TESTGROUPNAME instead of PGC_DESC. The ShowDuplicate setting decides whether
                    ' "(DUPLICATE)" is appended.
                    If (PrintStat = "D") Then
                        ' AppSettings returns a string, and assigning it to the Integer relies on
                        ' VB's implicit conversion. A setting that cannot be read as a number
                        ' throws here and sends the whole report to the Catch block. Example: "1"
                        ' becomes 1 and appends the marker, while "0" keeps the plain group name.
                        _ShowDupDetectType = ConfigurationManager.AppSettings("ShowDuplicate")
                        If (IsNothing(_ShowDupDetectType)) Then
                            _ShowDupDetectType = 0
                        End If
                        ' Only a setting of 1 adds the marker; any other number keeps the plain
                        ' group name.
                        If _ShowDupDetectType = 1 Then
                            ' Example: TESTGROUPNAME "CYTOLOGY" with ShowDuplicate set to 1 gives
                            ' "CYTOLOGY(DUPLICATE)", with no separating space.
                            _SubTestName = _TestDetails.Rows(0).Item("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            _SubTestName = _TestDetails.Rows(0).Item("TESTGROUPNAME")
                        End If
                    Else
                        ' A printed result with any PrintStat other than "D" keeps the PGC_DESC
                        ' heading. That is the same text an unprinted, non-provisional result gets
                        ' below.
                        _SubTestName = _TestDetails.Rows(0).Item("PGC_DESC")
                    End If
                Else
                    ' Reached when TSC_CHECKED is not "P" and TSC_PRINTED is not "Y", so the
                    ' heading is PGC_DESC with nothing appended.
                    _SubTestName = _TestDetails.Rows(0).Item("PGC_DESC")
                End If

                ' Database text is HTML-encoded because the template is HTML; a value containing
                ' "<" or "&" would otherwise alter the markup.
                _FileData = _FileData.Replace("[TestGroup]", System.Web.HttpUtility.HtmlEncode(_SubTestName))
                ' PDC_DESC goes through ToString before encoding, so a DBNull becomes an empty
                ' test name instead of failing. Replace acts on every [TestName] in the template,
                ' not only the first.
                _FileData = _FileData.Replace("[TestName]", System.Web.HttpUtility.HtmlEncode(_TestDetails.Rows(0).Item("PDC_DESC").ToString))

                ' The div opened here is closed only after the For Each loop, so every per-row
                ' table sits inside this one element.
                _TestResult += "<div>"

                ' Each result row renders as its own full table, so several rows stack one block
                ' after another inside the single outer div.
                For Each row As DataRow In _TestDetails.Rows

                    ' Each row's outer table has four rows. The first is an upper band for
                    ' clinical details and adequacy, the second a lower band for the two findings
                    ' columns, then a spacer row and the recommendation footer.
                    _TestResult += "<table style='margin-top: 0px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    _TestResult += "<tr> "
                    ' The first outer row holds one cell spanning both columns, so the nested
                    ' 70/30 table can take the full width.
                    _TestResult += "<td nowrap colspan='2'>"
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    _TestResult += "<tr> "
                    ' The left cell holds clinical diagnosis and specimen; the right cell holds
                    ' adequacy and smear type.
                    _TestResult += "<td style='width:70%;'> "
                    ' This inner table has two columns: a nowrap label cell, and a 12px value cell
                    ' whose text starts with the colon and padding spaces.
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    _TestResult += "<tr> "
                    ' nowrap keeps each label on one line. The small 5% and 1% widths let the
                    ' label cells shrink toward their text while the value cell takes the
                    ' remaining width.
                    _TestResult += "       <td nowrap width='5%'>Clinical Diagnosis</td>"
                    ' ToString turns a DBNull clinical diagnosis into "", so the row still prints,
                    ' with an empty value after the colon.
                    _TestResult += "       <td   style='font-size: 12px;'>&nbsp;:&nbsp;&nbsp;&nbsp;" & System.Web.HttpUtility.HtmlEncode(row("CYC_CLINICAL").ToString) & "</td>"
                    _TestResult += "</tr>"
                    _TestResult += "<tr> "
                    ' This 10px spacer row spans both columns and separates the two label rows.
                    _TestResult += "       <td colspan='2' style='height:10px;' nowrap width='5%'></td>"
                    _TestResult += "</tr>"
                    _TestResult += "<tr> "
                    _TestResult += "       <td nowrap width='1%'>Specimen Received</td>"
                    ' The specimen value gets the same DBNull-to-"" and encoding treatment as the
                    ' clinical diagnosis above.
                    _TestResult += "       <td   style='font-size: 12px;'>&nbsp;:&nbsp;&nbsp;&nbsp;" & System.Web.HttpUtility.HtmlEncode(row("CYC_SPECIMEN").ToString) & "</td>"
                    _TestResult += "</tr>"
                    _TestResult += "</table> "
                    _TestResult += "</td> "
                    _TestResult += "<td style='width:30%;'> "
                    ' The 30% cell holds a four-column table. Every row written into it, including
                    ' the blank fallbacks, has four cells so the columns line up.
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    ' A flag counts as set only when it reads "Y" after trimming and upper-casing,
                    ' so " y" qualifies. A DBNull becomes "" through ToString and counts as not
                    ' set. Satisfactory is checked first, so it wins if both adequacy flags are
                    ' "Y".
                    If row("CYC_SPC_ADEQUACY_SAT").ToString.Trim.ToUpper = "Y" Then
                        ' Status rows place a 2px indent cell before the underlined text and two
                        ' empty cells after it, filling the four columns.
                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='2px'></td>"
                        _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Speciman Adequacy is Satisfactory</span></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"
                    ElseIf row("CYC_SPC_ADEQUACY_UNSAT").ToString.Trim.ToUpper = "Y" Then
                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='2px'></td>"
                        _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Speciman Adequacy is Unsatisfactory</span></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"
                    Else
                        ' When neither adequacy flag is "Y", a blank row of four 10px cells takes
                        ' the slot, so the right cell still has two rows.
                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"
                    End If

                    ' Conventional smear is checked before liquid based, so it wins if both flags
                    ' are "Y".
                    If row("CYC_SPC_ADEQUACY_CSMEAR").ToString.Trim.ToUpper = "Y" Then
                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='2px'></td>"
                        _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Smear is Conventional Smear</span></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"
                    ElseIf row("CYC_SPC_ADEQUACY_LBSMEAR").ToString.Trim.ToUpper = "Y" Then
                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='2px'></td>"
                        _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Smear is Liquid Based Smear</span></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"
                    Else
                        ' The same blank fallback applies when neither smear flag is set. With all
                        ' four adequacy and smear flags unset, the right cell shows only two short
                        ' blank rows.
                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"
                    End If

                    ' These six closing tags unwind the upper band in reverse order: the right
                    ' inner table, its 30% cell, the 70/30 row, the 70/30 table, the spanning cell
                    ' and the outer row.
                    _TestResult += "</table> "
                    _TestResult += "</td> "
                    _TestResult += "</tr> "
                    _TestResult += "</table> "
                    _TestResult += "</td>"
                    _TestResult += "</tr>"

                    ' The lower band opens here. Its nested table holds one row split 49% / 2% /
                    ' 49% into the left findings column, a gutter and the right column.
                    _TestResult += "<tr> "
                    _TestResult += "<td nowrap colspan='2'>"
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    _TestResult += "<tr> "
                    _TestResult += "<td style='width:49%;'> "
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    ' The title row is padded by blank 10px rows above and below. The section
                    ' table that follows is a separate table in the same left cell.
                    _TestResult += "<tr> "
                    _TestResult += "       <td style='height:10px;'></td>"
                    _TestResult += "       <td style='height:10px;'></td>"
                    _TestResult += "</tr>"
                    _TestResult += "<tr> "
                    _TestResult += "       <td style='height:20px;font-weight:bold;Vertical-align:middle;width:1px;text-align:left;'>Microscopic Findings</td>"
                    _TestResult += "       <td style='height:10px;'></td>"
                    _TestResult += "</tr>"
                    _TestResult += "<tr> "
                    _TestResult += "       <td style='height:10px;'></td>"
                    _TestResult += "       <td style='height:10px;'></td>"
                    _TestResult += "</tr>"

                    ' Closing the title table here leaves the left 49% cell open for the section
                    ' table that follows.
                    _TestResult += "</table>"

                    ' This section table stays open across both the squamous and the glandular
                    ' blocks and is closed only after the glandular block, so both blocks share
                    ' one four-column layout.
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    ' The heading is driven by parent flags, while the numbered lines below check
                    ' separate detail flags. A row with CYC_ASC = "Y" but neither CYC_ASC_US nor
                    ' CYC_ASC_H set prints the heading and the Squamous Cells subheading with no
                    ' numbered items.
                    If row("CYC_ASC").ToString.Trim.ToUpper = "Y" Or row("CYC_LSIL").ToString.Trim.ToUpper = "Y" Or row("CYC_HSIL").ToString.Trim.ToUpper = "Y" Or row("CYC_CARCINOMA").ToString.Trim.ToUpper = "Y" Then

                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='5px'>I.</td>"
                        _TestResult += "       <td   style='font-size: 12px;'>Ephithelial cell abnormally</td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='2px'></td>"
                        _TestResult += "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Squamous Cells</span></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"

                        ' Numbering counts only the lines actually printed, so the numbers stay
                        ' consecutive. Example: ASC-US not set, ASC-H and LSIL set gives "1." for
                        ' ASC-H and "2." for LSIL.
                        _Count = 0

                        ' The first numbered line has no spacer row before it, because the
                        ' subheading block already ends with one. Every later line writes its own
                        ' 10px spacer first.
                        If row("CYC_ASC_US").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            ' Numbered lines use colspan='2' for the text. Together with the
                            ' leading indent cell and a trailing empty cell, the row still fills
                            ' four columns.
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical Squamous cells of undetermined significance (ASC-US)</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' From here on, each numbered squamous item writes a spacer row first.
                        ' This item is numbered 1 if ASC-US was not set and 2 if it was.
                        If row("CYC_ASC_H").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical Squamous cells cannot exclude HSIL (ASC-H)</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' The LSIL line checks CYC_LSIL_CINI, while the heading condition tests
                        ' CYC_LSIL. A row with CYC_LSIL set but CYC_LSIL_CINI unset shows the
                        ' heading with no LSIL line.
                        If row("CYC_LSIL_CINI").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Low grade Squamous intraephithelial lesion encompassing HPV/mild dy splasia</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' The two HSIL lines check their own flags, CYC_HSIL_ENCOMPASS and
                        ' CYC_HSIL_INVASION, and either or both may print. The parent CYC_HSIL
                        ' only opens the heading.
                        If row("CYC_HSIL_ENCOMPASS").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;High grade Squamous intraephithelial lesion encompassing CIS / CIN2 and CIN3</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_HSIL_INVASION").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;High grade Squamous intraephithelial lesion with features suspicious for invasion</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' CYC_CARCINOMA serves both as a heading trigger above and as its own
                        ' numbered line.
                        If row("CYC_CARCINOMA").ToString.Trim.ToUpper = "Y" Then
                            ' Carcinoma is the last squamous line, so with all six squamous detail
                            ' flags set it is numbered 6.
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Squamous cell Carcinoma</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                    End If

                    If row("CYC_NOS").ToString.Trim.ToUpper = "Y" Or row("CYC_NEOPLAST").ToString.Trim.ToUpper = "Y" Or row("CYC_AIS").ToString.Trim.ToUpper = "Y" Or row("CYC_ADENO_CARCI").ToString.Trim.ToUpper = "Y" Or row("CYC_NEOPLASM").ToString.Trim.ToUpper = "Y" Then

                        ' The block opens with its own spacer row because it may follow directly
                        ' after the last squamous line.
                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td nowrap width='2px'></td>"
                        _TestResult += "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Glandular Cells</span></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"

                        ' Glandular numbering restarts at 1 rather than continuing from the
                        ' squamous list.
                        _Count = 0

                        ' The first glandular line, like the first squamous one, writes no spacer
                        ' of its own, because the subheading block already ends with one.
                        If row("CYC_NOS_ENDOCERVICAL").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical NOS - Endocervical</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' Example: with only CYC_NOS_ENDOMETRIAL and CYC_AIS set, Endometrial is
                        ' "1." and AIS is "2.", because the unset lines do not advance _Count.
                        If row("CYC_NOS_ENDOMETRIAL").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical NOS - Endometrial</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_NOS_GLANDULAR").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical NOS - Glandular</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' Both neoplastic lines, CYC_NEOPLAST_CERVICAL and CYC_NEOPLAST_GLANDULAR,
                        ' fall under the single parent flag CYC_NEOPLAST and may print together.
                        If row("CYC_NEOPLAST_CERVICAL").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical Fav or Neoplastic - Endocervical</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_NEOPLAST_GLANDULAR").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical Fav or Neoplastic - Glandular</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' CYC_AIS, like CYC_NEOPLASM below, acts both as a heading trigger and as
                        ' a numbered line.
                        If row("CYC_AIS").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Endocervical Adenocarcinoma in Silu (AIS)</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' The three adenocarcinoma lines check their own flags and can all print
                        ' under the one parent CYC_ADENO_CARCI.
                        If row("CYC_ADENO_CARCI_CERVICAL").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Adenocarcinoma - Endocervical</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_ADENO_CARCI_METRIAL").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Adenocarcinoma - Endometrial</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_ADENO_CARCI_OTHER").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Adenocarcinoma - Other</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' Other Malignant Neoplasm is the last glandular line. With all ten
                        ' glandular detail flags set it is numbered 10.
                        If row("CYC_NEOPLASM").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Other Malignant Neoplasm</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                    End If

                    ' This closes the section table and the left 49% cell. With no squamous or
                    ' glandular flag set, the left column shows only the Microscopic Findings
                    ' title.
                    _TestResult += "</table> "
                    _TestResult += "</td> "

                    ' The 2% cell only serves as a gutter between the two findings columns.
                    _TestResult += "<td style='width:2%;'> "
                    _TestResult += "</td> "

                    ' The right column gets its own four-column table, which holds section II and
                    ' the categorical diagnosis.
                    _TestResult += "<td style='width:49%;'> "
                    _TestResult += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    ' The three group flags are worked out first, so the headings can be decided
                    ' before any item is written. _Count restarts at 0 here for the organism list.
                    Dim _Org As Boolean = False, _Inflam As Boolean = False, _CAT As Boolean = False
                    _Count = 0

                    ' _Org becomes True when any of the five organism flags is "Y". These are the
                    ' same five flags tested one by one in the organism list below.
                    If row("CYC_ORG_TRICHOMONAS").ToString.Trim.ToUpper = "Y" Or row("CYC_ORG_CANDIDA").ToString.Trim.ToUpper = "Y" Or row("CYC_ORG_ACTINOMYCES").ToString.Trim.ToUpper = "Y" Or row("CYC_ORG_FLORA").ToString.Trim.ToUpper = "Y" Or row("CYC_ORG_HERPES").ToString.Trim.ToUpper = "Y" Then
                        _Org = True
                    End If
                    ' _Inflam collects the five non-neoplastic flags. It controls both the section
                    ' II heading and the Reactive cellular block inside it.
                    If row("CYC_INFLAMATION").ToString.Trim.ToUpper = "Y" Or row("CYC_RADIATION").ToString.Trim.ToUpper = "Y" Or row("CYC_IUCD").ToString.Trim.ToUpper = "Y" Or row("CYC_ATROPHY").ToString.Trim.ToUpper = "Y" Or row("CYC_HYSTERECTOMY").ToString.Trim.ToUpper = "Y" Then
                        _Inflam = True
                    End If
                    ' _CAT collects the three categorical flags and is read only by the
                    ' Categorical Diagnosis block further down.
                    If row("CYC_CAT_DIAGNOSIS").ToString.Trim.ToUpper = "Y" Or row("CYC_CAT_DIAGNOSIS_ECA").ToString.Trim.ToUpper = "Y" Or row("CYC_CAT_DIAGNOSIS_OTHER").ToString.Trim.ToUpper = "Y" Then
                        _CAT = True
                    End If

                    ' The section II heading and all its lists are written only when an organism
                    ' or non-neoplastic flag is set.
                    If _Org = True Or _Inflam = True Then
                        ' Example: a row with only CYC_ATROPHY set gets the II heading, no
                        ' Organisms subheading, then the non-neoplastic block with "1. Atrophy".
                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td  colspan='2' style='font-size: 12px;'>II.&nbsp;Negative for intraephithelial lesion or malignancy</td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "       <td style=''></td>"
                        _TestResult += "</tr>"

                        _TestResult += "<tr> "
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "       <td style='height:10px;'></td>"
                        _TestResult += "</tr>"

                        ' The Organisms subheading depends on _Org, and the items below check the
                        ' same five flags, so organism items never appear without it.
                        If _Org = True Then
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Organisms</span></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' Unlike the first squamous and glandular lines, the first organism line
                        ' writes its own spacer row. The Organisms subheading has no trailing
                        ' spacer, so this row supplies the gap.
                        If row("CYC_ORG_TRICHOMONAS").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Organisms consistent with Trichomonas Vaginals</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' Organism lines share the _Count reset before the flags were gathered.
                        ' With Trichomonas unset and Candida set, Candida is numbered 1.
                        If row("CYC_ORG_CANDIDA").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Fungal organism morphologically consistent with Candida</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_ORG_ACTINOMYCES").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Bacteria morphologically consistent with Actinomyces</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        If row("CYC_ORG_FLORA").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Shift in flora suggestive bacterial vaginosis</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' Herpes is the fifth and last organism line, so it is numbered 5 only
                        ' when all five organism flags are set.
                        If row("CYC_ORG_HERPES").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Cell changes consistent with Herpes Simplex Virus</td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                        End If

                        ' The "Reactive cellular associated with," line introduces the list below,
                        ' which is indented with non-breaking spaces.
                        If _Inflam = True Then
                            ' The non-neoplastic block writes a spacer, its bold subheading,
                            ' another spacer and then the indented lead-in line, all before any
                            ' numbered item.
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Other non-neoplastic findings</span></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>&nbsp;&nbsp;&nbsp;Reactive cellular associated with, </span></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"

                            ' Non-neoplastic findings are numbered from 1 again, separately from
                            ' the organisms.
                            _Count = 0

                            ' Items here put the number and label in the second cell after five
                            ' non-breaking spaces, which sets them under the lead-in line. The
                            ' styled third cell is left empty.
                            If row("CYC_INFLAMATION").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Inflammation</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                            If row("CYC_RADIATION").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Radiation</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                            If row("CYC_IUCD").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;IUCD</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                            If row("CYC_ATROPHY").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Atrophy</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                            ' With all five non-neoplastic flags set, Hysterectomy is numbered 5.
                            If row("CYC_HYSTERECTOMY").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Glandular Cells Status Post - Hysterectomy</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                        End If
                    End If

                        ' Categorical Diagnosis prints whenever a CYC_CAT_* flag is set, with or without
                        ' the section II findings above.
                        If _CAT = True Then
                            ' The block opens with a spacer row, so it stays separated whether it
                            ' follows the last section II item or starts the right column.
                            _TestResult += "<tr> "
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "       <td style='height:10px;'></td>"
                            _TestResult += "</tr>"
                            _TestResult += "<tr> "
                            _TestResult += "       <td nowrap width='2px'></td>"
                            _TestResult += "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Categorical Diagnosis</span></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "       <td style=''></td>"
                            _TestResult += "</tr>"

                            ' Categorical lines are also numbered from 1 again.
                            _Count = 0

                            ' CYC_CAT_DIAGNOSIS comes first in the categorical list, so whenever
                            ' it is set it is numbered 1.
                            If row("CYC_CAT_DIAGNOSIS").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                ' Categorical lines are indented by three non-breaking spaces, two
                                ' fewer than the non-neoplastic items.
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Negative for intraepithelial Lesion or Malignancy</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                            If row("CYC_CAT_DIAGNOSIS_ECA").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Epithelial Cell Abnormality</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                            ' Example: with ECA and Other set and CYC_CAT_DIAGNOSIS unset, the
                            ' lines read "1. Epithelial Cell Abnormality" and "2. Other".
                            If row("CYC_CAT_DIAGNOSIS_OTHER").ToString.Trim.ToUpper = "Y" Then
                                _Count += 1
                                _TestResult += "<tr> "
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "       <td style='height:10px;'></td>"
                                _TestResult += "</tr>"
                                _TestResult += "<tr> "
                                _TestResult += "       <td nowrap width='2px'></td>"
                                _TestResult += "       <td style=''>&nbsp;&nbsp;&nbsp;" & _Count.ToString & ".&nbsp;Other</td>"
                                _TestResult += "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                _TestResult += "       <td style=''></td>"
                                _TestResult += "</tr>"
                            End If

                        End If

                    ' These six closing tags unwind the lower band: the right column table, its
                    ' cell, the 49/2/49 row and table, the spanning cell and the outer row.
                    _TestResult += "</table> "
                    _TestResult += "</td> "
                    _TestResult += "</tr>"
                    _TestResult += "</table> "
                    _TestResult += "</td> "
                    _TestResult += "</tr> "


                    _TestResult += "<tr> "
                    ' A spanning 10px spacer row separates the findings band from the
                    ' recommendation footer.
                    _TestResult += "       <td colspan='2' style='height:10px;' nowrap width='5%'></td>"
                    _TestResult += "</tr>"

                    _TestResult += "<tr> "
                    ' The recommendation is encoded like the other free-text fields and spans both
                    ' columns at the foot of each row's block.
                    _TestResult += "       <td  colspan='2'  style='font-size: 12px;'>Interpretation / Recommendation&nbsp;:&nbsp;&nbsp;&nbsp;" & System.Web.HttpUtility.HtmlEncode(row("CYC_RECOMMEND").ToString) & "</td>"
                    _TestResult += "</tr>"

                    ' Closing the per-row outer table here means the next result row starts a new
                    ' table directly after it, still inside the div.
                    _TestResult += "</table>"
                Next

                ' The div opened before the loop closes here, around all the row tables.
                _TestResult += "</div>"

                ' Signature rows are matched by DO_CODE against the same LT_CODE values used for
                ' the names.
                _LabTechnicianSignatures = _LabResultBLL.GetLabTechnicianSignatures("L"c)
                ' GetLabTechnician is called with two empty strings. The loop reads LT_CODE,
                ' LTC_DESC, LTC_QUALIFICATION and LTC_DESG from its result.
                _LabTechnicianResult = _LabResultBLL.GetLabTechnician("", "")

                ' _csign builds the signature block with images and names, while _ClabTechNames
                ' builds a names-only copy. The menu check below picks one of the two. The
                ' qualification and designation holders are overwritten on each match.
                Dim _csign As String = "", _ClabTechQualification As String = "", _ClabTechDesig As String = ""
                ' i is declared here and reused as the For loop counter.
                Dim _ClabTech As String = "", _ClabTechNames As String = "", i As Integer = 0

                ' Technicians whose code has no match in _LabTechnicianResult add nothing to the
                ' signature block.
                For i = 0 To _TechnicianCodes.Rows.Count - 1
                    ' A Nothing technician table skips every code, which leaves both name strings
                    ' and the qualification and designation as "".
                    If (Not IsNothing(_LabTechnicianResult)) Then

                        ' Only the first matching row is used if a code appears more than once.
                        Dim _drResult As DataRow() = _LabTechnicianResult.Select("[LT_CODE]='" & _TechnicianCodes.Rows(i)("LT_CODE").ToString & "'")
                        ' Select returns an array. Count on it comes from LINQ, and zero means the
                        ' code has no technician row.
                        If (Not IsNothing(_drResult) AndAlso _drResult.Count > 0) Then

                            ' LTC_DESC is assigned without the DBNull check the next two columns
                            ' get. A null name therefore fails the conversion to String and sends
                            ' the report to the Catch block.
                            _ClabTech = _drResult(0)("LTC_DESC")
                            ' Null qualification and designation become "", so the placeholders
                            ' below receive empty text.
                            _ClabTechQualification = If(IsDBNull(_drResult(0)("LTC_QUALIFICATION")), "", _drResult(0)("LTC_QUALIFICATION").ToString)
                            _ClabTechDesig = If(IsDBNull(_drResult(0)("LTC_DESG")), "", _drResult(0)("LTC_DESG").ToString)
                            ' A line break parts each technician from the one before.
                            If _ClabTechNames <> "" Then
                                ' Example: codes A and B both match, A with a signature and B
                                ' without. This gives _csign = "<img .../> <br/>A <br/>B" and
                                ' _ClabTechNames = "A <br/>B".
                                _csign += " <br/>"
                                _ClabTechNames += " <br/>"
                            End If

                            ' The signature table is searched only when it exists and has rows.
                            ' Otherwise the name is added without an image.
                            If (Not IsNothing(_LabTechnicianSignatures)) Then
                                If (_LabTechnicianSignatures.Rows.Count > 0) Then
                                    ' If several signature rows share a DO_CODE, only the first
                                    ' one is drawn.
                                    Dim _drSignature As DataRow() = _LabTechnicianSignatures.Select("[DO_CODE]='" & _TechnicianCodes.Rows(i)("LT_CODE").ToString & "'")
                                    If (Not IsNothing(_drSignature) AndAlso _drSignature.Count > 0) Then
                                        ' SIG must hold a byte array. A value of any other type
                                        ' fails the cast and sends the whole report to the error
                                        ' handler.
                                        Dim bytes As Byte() = DirectCast(_drSignature(0).Item("SIG"), Byte())
                                        ' The base64 text encodes the whole byte array. The data
                                        ' URI always declares image/png, whatever format the
                                        ' stored bytes are in.
                                        Dim ms As New MemoryStream(bytes)
                                        Dim strBase64 As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                        ' The signature is inlined as a base64 data URI, so the
                                        ' page needs no separate image file. It is drawn 50 px
                                        ' high, with the name on the next line.
                                        _csign += "<img src='" & strBase64 & "'  height='50' /> <br/>"
                                    End If
                                End If
                            End If
                            ' Each name is encoded here because _csign also carries img tags and
                            ' is inserted below without encoding.
                            _csign += "" & System.Web.HttpUtility.HtmlEncode(_ClabTech) & ""
                            ' The names-only list gets the same encoded name without any img tag,
                            ' so it can replace _csign when signatures are not shown.
                            _ClabTechNames += System.Web.HttpUtility.HtmlEncode(_ClabTech)
                        End If
                    End If

                Next

                ' MenuBLL is used only for this signature permission lookup.
                Dim _MenuBLL As New MenuBLL
                ' The signature images are kept only when the user's menu data for "LR" / "S"
                ' contains a SIGNATURE entry. A Nothing result, an empty table, or a table without
                ' that entry falls back to the plain names.
                Dim _UserMenuData As DataTable = _MenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(_UserMenuData) Then
                    If _UserMenuData.Rows.Count > 0 Then
                        ' Count() counts the rows that Select returns, so a single SIGNATURE row
                        ' is enough to keep the images.
                        Dim _SignatureCount As Integer = _UserMenuData.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count()
                        ' The empty branch leaves _csign exactly as the loop built it, images
                        ' included.
                        If _SignatureCount > 0 Then

                        Else
                            ' _ClabTechNames holds the names of every technician matched in the
                            ' loop, without their images, or "" if none matched.
                            _csign = _ClabTechNames
                        End If
                    Else
                        _csign = _ClabTechNames
                    End If
                Else
                    _csign = _ClabTechNames
                End If

                ' Not encoded again, since the string already holds img tags and encoded names.
                _FileData = _FileData.Replace("[LabTechnician]", _csign)
                ' Qualification and designation also come from the last technician matched in the
                ' loop. They are "" when no technician matched or when the columns were null.
                _FileData = _FileData.Replace("[LabTechQualification]", System.Web.HttpUtility.HtmlEncode(_ClabTechQualification))
                _FileData = _FileData.Replace("[LabTechDesig]", System.Web.HttpUtility.HtmlEncode(_ClabTechDesig))

            Else
                ' When there are no rows, [TestGroup], [TestName] and the technician placeholders
                ' are blanked and [LabresultData] gets the "No Result Found" table.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[TestName]", "")
                ' The three technician placeholders are blanked in one chain. Each Replace returns
                ' a new string, and the next call works on that string.
                _FileData = _FileData.Replace("[LabTechnician]", "").Replace("[LabTechQualification]", "").Replace("[LabTechDesig]", "")
                ' This fixed table takes the place of the findings a non-empty result would have
                ' built, and is inserted by the shared Replace that follows.
                _TestResult = "<table><tr><td>No Result Found</td></tr></table>"
            End If

            ' Runs for both branches, so the template always receives either the findings or the
            ' "No Result Found" table.
            _FileData = _FileData.Replace("[LabresultData]", _TestResult)
            ' String.Replace swaps every [Result] in the combined document; if the marker is
            ' missing, the combined text is left unchanged.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData)


        Catch ex As Exception
            ' The exception is logged and its message shown to the user. Nothing is rethrown, so
            ' the caller continues with the partly filled strings.
            _GenFun.AddToLogFile("ResultPrintPreview.aspx > DrawCytologyTest()", ex, "", "")
            ' JavaScriptStringEncode escapes quotes and line breaks in the message, so the text
            ' stays inside the single-quoted ShowError argument.
            _GenFun.RunScript(Me, "ShowError('Error','Error ! " & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message.ToString) & "');", True)
        End Try
    End Sub

End Class
