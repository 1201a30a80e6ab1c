' Fills an HTML report template with one semen analysis result. DrawSemenAnalysisTest fetches the
' result rows for the given keys and replaces bracketed placeholders such as [TestGroup] and
' [CollectedTime] in the caller's template string with header values taken from the first row. It
' then builds the [LabresultData] body as tables of physical, motility, morphology and
' miscellaneous findings for every row. Next it gathers the names and, when the current user's
' menu rights allow, the signature images of the technicians matched from the distinct technician
' codes on the result into [LabTechnician]. The template is passed by reference, so each Replace
' is seen by the caller even when a later step fails and the Catch only logs the error and shows
' an error script.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain.LabResultBLL
Imports System.IO
Imports System.Drawing


Partial Class LabResult_ResultPrintPreview

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes the three keys that are passed straight to GetSemenAnalysisResultPrintingDetails, plus
    ''' the template text in _FileData, which it rewrites in place. String.Replace replaces every
    ''' occurrence of a placeholder, and a placeholder the template lacks is a no-op, so templates
    ''' may use any subset of these tokens. Both branches that finish normally fill or clear the
    ''' same set of placeholders, so the caller gets no bracketed tokens for these fields in either
    ''' case.
    ''' </summary>
    Public Sub DrawSemenAnalysisTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String)
        ' Used only in the Catch block, to log the exception and push the error script to the
        ' page.
        Dim generalFunctions As New GenFunction
        ' Starts as an empty table and is refilled with the distinct LT_CODE values only when rows
        ' are found; the technician loop further down reads it.
        Dim dtult As New DataTable
        Dim SemenAnalysisResult As DataTable
        Try
            ' The result set drives everything else: the first row supplies the header
            ' placeholders, and every row adds its own block of tables to the body.
            SemenAnalysisResult = New LabResultBLL().GetSemenAnalysisResultPrintingDetails(bmcslno, bmccnt, pdcode)
            Dim innerHTML As String = ""
            ' An empty result falls to the Else branch, which blanks the header placeholders and
            ' puts a 'No Result Found' table in the body.
            If SemenAnalysisResult.Rows.Count > 0 Then
                ' ToTable with distinct set to True keeps one row per LT_CODE value, so result
                ' rows coded A, B, A give a two-row table of A and B, and each technician is
                ' listed once in the signature block.
                dtult = New DataView(SemenAnalysisResult).ToTable(True, "LT_CODE")
                Dim TestGroupList As String = ""
                ' The title suffix is chosen from the first row only, in a fixed order: a 'P'
                ' check status wins, then 'N', and only a result that is neither and is already
                ' marked printed ('Y') can get the duplicate label. The suffix is joined with no
                ' space, so a group description of SEMEN ANALYSIS becomes SEMEN
                ' ANALYSIS(PROVISIONAL RESULT).
                If SemenAnalysisResult.Rows(0).Item("TSC_CHECKED") = "P" Then
                    TestGroupList = FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PGC_DESC") & "(PROVISIONAL RESULT)")
                ElseIf SemenAnalysisResult.Rows(0).Item("TSC_CHECKED") = "N" Then
                    TestGroupList = FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PGC_DESC") & "(UNVERIFIED RESULT)")
                ElseIf SemenAnalysisResult.Rows(0).Item("TSC_PRINTED") = "Y" Then
                    ' A printed result gets the duplicate label only when PrintStat is 'D' and the
                    ' ShowDuplicate application setting is 1; any other PrintStat value prints the
                    ' plain description.
                    If PrintStat = "D" Then
                        Dim Showduplicate As Integer = 0
                        ' The setting is read as a string and converted to Integer on assignment,
                        ' so a configured value of '1' turns the label on and '0' leaves it off.
                        Showduplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(Showduplicate) Then
                            Showduplicate = 0
                        End If
                        ' Only exactly 1 adds the (DUPLICATE) suffix; every other number leaves
                        ' the plain group description.
                        If Showduplicate = 1 Then
                            TestGroupList = FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PGC_DESC") & "(DUPLICATE)")
                        Else
                            TestGroupList = FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PGC_DESC"))
                        End If
                    Else
                        TestGroupList = FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PGC_DESC"))
                    End If

                Else
                    ' Reached when the check status is neither 'P' nor 'N' and the result is not
                    ' marked printed, which gives the plain title with no suffix.
                    TestGroupList = FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PGC_DESC"))
                End If
                ' The title goes in first; every other header placeholder below is filled from the
                ' same first row, whatever the later rows hold.
                _FileData = _FileData.Replace("[TestGroup]", TestGroupList)

                ' Test name, clinical details and provisional diagnosis pass through
                ' FormatLesserGreaterSymbols, like every other value this method writes into the
                ' HTML.
                _FileData = _FileData.Replace("[TestName]", FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PDC_DESC")))
                _FileData = _FileData.Replace("[ClinicalDetails]", FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("CLINIC_DETLS")))
                _FileData = _FileData.Replace("[ProvDiag]", FormatLesserGreaterSymbols(SemenAnalysisResult.Rows(0).Item("PROV_DIAG")))
                ' A null collection time is replaced with an empty string instead of being
                ' formatted. Otherwise the pattern prints day, month and four-digit year, then a
                ' 12-hour time with its AM/PM designator, so a time of 14:05:09 appears as
                ' 02:05:09 PM.
                If Not IsDBNull(SemenAnalysisResult.Rows(0).Item("SMN_COLLCTDT")) Then
                    _FileData = _FileData.Replace("[CollectedTime]", Format(SemenAnalysisResult.Rows(0).Item("SMN_COLLCTDT"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[CollectedTime]", "")
                End If
                ' Same null handling and the same pattern as the collection time, applied to the
                ' examination time.
                If Not IsDBNull(SemenAnalysisResult.Rows(0).Item("SMN_EXAMNDT")) Then
                    _FileData = _FileData.Replace("[ExaminedTime]", Format(SemenAnalysisResult.Rows(0).Item("SMN_EXAMNDT"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[ExaminedTime]", "")
                End If

                ' One wrapper div holds the tables of every row; it is closed only after the loop
                ' ends.
                innerHTML += "<div >"

                ' Each result row emits its own complete set of four tables, so a result with two
                ' rows prints the whole physical, motility, morphology and miscellaneous layout
                ' twice inside the one div.
                For Each dr As DataRow In SemenAnalysisResult.Rows
                    ' The physical examination table is nine columns wide, made of three label,
                    ' colon and value triples per row, which is why the heading and spacer rows
                    ' all span nine.
                    innerHTML += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    innerHTML += "<thead> "
                    innerHTML += "<tr> "
                    innerHTML += "       <th colspan='9' nowrap width='1%' style='text-align:left;font-size:10pt;'>PHYSICAL EXAMINATION</th>"
                    innerHTML += "</tr>"
                    innerHTML += "</thead> "

                    innerHTML += "<tbody> "
                    innerHTML += "<tr> "
                    ' A thin spacer with a grey bottom border underlines the section heading; the
                    ' height-only rows after it only add vertical gaps between the value rows.
                    innerHTML += "       <td colspan='9' nowrap style='height:3px;border-bottom:1px solid #ccc;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='9' nowrap style='height:10px;'></td>"
                    innerHTML += "</tr> "
                    ' First triple row: colour, odour and liquification, each as label, centred
                    ' colon and value.
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>Color</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:center;width:5px;'>:</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(dr("COLOUR")) & "</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>Odour</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:center;width:5px;'>:</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(dr("ODOUR")) & "</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>Liquification</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:center;width:5px;'>:</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(dr("LIQUIFICATION")) & "</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='9' nowrap style='height:10px;'></td>"
                    innerHTML += "</tr> "
                    ' Second triple row: volume, viscosity and reaction, in the same label, colon
                    ' and value cell order so the columns line up with the row above.
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>Volume</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:center;width:5px;'>:</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(dr("VOLUME")) & "</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>Viscosity</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:center;width:5px;'>:</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(dr("VISCOSITY")) & "</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>Reaction</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:center;width:5px;'>:</td>"
                    innerHTML += "       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(dr("REACTION")) & "</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='9' nowrap style='height:10px;'></td>"
                    innerHTML += "</tr> "
                    ' The microscopic label takes the first cell and the fixed note spans the
                    ' other eight, keeping this row at nine columns like the rest of the table.
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap style='width:1px;font-weight:bold;'>Microscopic : </td>"
                    innerHTML += "       <td colspan='8'  style='font-size: 12px;text-align:left;'>Multiple cover slip preparations examinations shows the following findings</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='9' nowrap style='height:3px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "</tbody> "
                    innerHTML += "</table>"

                    ' Motility table: three columns, with a blank top-left cell above the row
                    ' labels and headers for the first and second hour.
                    innerHTML += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    innerHTML += "<thead> "
                    innerHTML += "<tr> "
                    innerHTML += "       <th colspan='3' nowrap width='1%' style='text-align:left;font-size:9pt;font-weight:bold;'>Motility at the end of :</th>"
                    innerHTML += "</tr>"
                    innerHTML += "</thead> "

                    innerHTML += "<tbody> "
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='3' nowrap style='height:3px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "<tr> "
                    ' Borders are drawn per cell: the first header cell is boxed on all sides and
                    ' the others add only top, bottom and right, so adjacent cells share one line
                    ' instead of doubling it.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;border:1px solid #000;'></td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;font-weight:bold;border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>First Hr.&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;font-weight:bold;border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>Second Hr.&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Actively Motile</td>"
                    ' Each motility value is parsed with Val, which reads the leading number and
                    ' ignores trailing text, then printed with three decimals and a percent sign,
                    ' so a stored 45.5 shows as 45.500% and 12abc as 12.000%.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("ACT_MOTLE_FIRST")).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("ACT_MOTLE_SECOND")).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Moderately Motile</td>"
                    ' These two cells call ToString on the field before Val, so a null value
                    ' becomes an empty string, which Val reads as 0, and the cell prints 0.000%.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("MOD_MOTLE_FIRST").ToString).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("MOD_MOTLE_SECOND").ToString).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    ' Sluggishly and non-motile rows follow the same parse-and-format rule as the
                    ' actively motile row, first hour then second hour.
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Sluggishly Motile</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("SLUG_MOTLE_FIRST")).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("SLUG_MOTLE_SECOND")).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Non-Motile</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("NON_MOTLE_FIRST")).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(dr("NON_MOTLE_SECOND")).ToString("####0.000") & "%") & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='3' nowrap style='height:5px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "</tbody> "
                    innerHTML += "</table>"

                    ' Morphology table: three columns of finding, count and range; its heading row
                    ' is an empty spanning cell, so the section has no title line.
                    innerHTML += "<table style='margin-top: 0px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    innerHTML += "<thead> "
                    innerHTML += "<tr> "
                    innerHTML += "       <th colspan='3' nowrap width='1%' style='text-align:left;font-size:9pt;font-weight:bold;'></th>"
                    innerHTML += "</tr>"
                    innerHTML += "</thead> "

                    innerHTML += "<tbody> "
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='3' nowrap style='height:5px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "<tr> "
                    ' The Referal Range header spans the count and range columns, so the header
                    ' row still covers all three columns.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;border:1px solid #000;font-weight:bold;'>&nbsp;Morphology</td>"
                    innerHTML += "       <td nowrap colspan='2'  width='1%' style='height:20px;vertical-align:middle;text-align:right;font-weight:bold;border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>Referal Range</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    ' Normal and abnormal forms, oval and round carry a range taken from the row;
                    ' the remaining findings leave that cell empty so every row keeps three
                    ' bordered cells.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Normal forms %</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("NORMAL_FORMS")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("NORMFROM_RANGE")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Oval</td>"
                    ' Fields read with ToString turn a database null into an empty string before
                    ' formatting, so the cell prints blank.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_OVAL").ToString) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_OVALRANGE").ToString) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Round</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_ROUND").ToString) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_ROUNDRANGE").ToString) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Abnormal Forms %</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("ABNORMAL_FORMS")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("ABNORMFROM_RANGE")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    ' From here down only the count cell holds data; the third cell is an empty
                    ' bordered placeholder that keeps the grid closed.
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Double</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_DOUBLE").ToString) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Giant Head</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("GIANT_HEAD")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Tapering</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_TAPERING").ToString) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Double Head</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("DOUBLE_HEAD").ToString) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Rudimentary</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_RUDIMENTARY").ToString) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Micro Head</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("MICRO_HEAD")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Long Neck</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("LONG_NECK")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Long & Bifid Tail</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("LONG_BIFID_TAIL")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'></td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='9' nowrap style='height:3px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "</tbody> "
                    innerHTML += "</table>"

                    ' Miscellaneous table: four columns of finding, value, unit and normal value;
                    ' the label column is set to 30% of the width on its first row.
                    innerHTML += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    innerHTML += "<thead> "
                    innerHTML += "<tr> "
                    innerHTML += "       <th colspan='4' nowrap width='1%' style='text-align:left;font-size:9pt;font-weight:bold;'>Miscellaneous :</th>"
                    innerHTML += "</tr>"
                    innerHTML += "</thead> "

                    innerHTML += "<tbody> "
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='4' nowrap style='height:3px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "<tr> "
                    ' Pus Cells and Approx Sperm Count each start a boxed group, so they add a top
                    ' border that the rows beneath them leave out.
                    innerHTML += "       <td nowrap width='30%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>&nbsp;Pus Cells</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("PUS_CELLS")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("PUC_CELLS_UNIT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("PUC_CELLS_NORMAL")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;RBCs</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("RBCS")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("RBCS_UNIT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("RBCS_NORMAL")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Parasites</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("PARASITES")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("PARASITES_UNIT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("PARASITES_NORMAL")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Epithelial Cells</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("EPITH_CELLS")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("EPITH_CELLS_UNIT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("EPITH_CELLS_NORMAL")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Immature Cells</td>"
                    ' Immature Cells has no unit or normal value, so its value cell spans the last
                    ' three columns to keep the four-column grid.
                    innerHTML += "       <td nowrap width='1%' colspan='3' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("IMMATURE_CELLS")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    ' A 10px gap separates the cell findings from the sperm count group.
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='4' nowrap style='height:10px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>&nbsp;Approx Sperm Count</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("APPROX_SPERM")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("APRX_SPERM_UNIT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("APRX_SPERM_NORMAL")) & "&nbsp;</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Absolute Sperm Count</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("ABS_SPERM_COUNT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("ABS_SPERM_UNIT")) & "&nbsp;</td>"
                    innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("ABS_SPERM_NORMAL")) & "&nbsp;</td>"
                    innerHTML += "</tr>"

                    ' The fructose row is printed only when the trimmed value is non-empty; a null
                    ' field becomes an empty string through ToString and is skipped as well.
                    If dr("FRUCT_ESTIMATION").ToString.Trim <> "" Then
                        innerHTML += "<tr> "
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Fructose Estimation</td>"
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("FRUCT_ESTIMATION")) & "&nbsp;</td>"
                        ' This unit cell has a bottom border but no right border, so the value and
                        ' normal cells frame an open gap where other rows show a unit.
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;'></td>"
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("FRUCT_ESTIMATION_NORMAL")) & "&nbsp;</td>"
                        innerHTML += "</tr>"
                    End If
                    ' Sperm agglutination follows the same rule: left out entirely when blank or
                    ' null, otherwise laid out like the fructose row with its normal value in the
                    ' last column.
                    If dr("SAC_SPERMAUG").ToString.Trim <> "" Then
                        innerHTML += "<tr> "
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>&nbsp;Sperm Agglutination</td>"
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_SPERMAUG").ToString) & "&nbsp;</td>"
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;'></td>"
                        innerHTML += "       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(dr("SAC_SPERMAUGNORMAL").ToString) & "&nbsp;</td>"
                        innerHTML += "</tr>"
                    End If

                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='4' nowrap style='height:10px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "<tr> "
                    ' The comment cell spans all four columns and, unlike most cells, is not
                    ' nowrap, so long comments wrap within the table width.
                    innerHTML += "       <td colspan='4'  style='font-size: 12px;text-align:left;'><b>Comments&nbsp;:&nbsp;</b>" & FormatLesserGreaterSymbols(dr("SMN_COMMENTS")) & "</td>"
                    innerHTML += "</tr>"
                    innerHTML += "<tr> "
                    innerHTML += "       <td colspan='4' nowrap style='height:5px;'></td>"
                    innerHTML += "</tr> "
                    innerHTML += "</tbody> "
                    innerHTML += "</table>"

                Next
                ' Closes the wrapper opened before the loop; the body goes into the template only
                ' after the technician section, at the end of the Try.
                innerHTML += "</div>"
                Dim LabTechnicianSignatures As DataTable
                Dim USERDETAILS As DataTable
                ' The signature table and the technician list are each fetched once here and then
                ' filtered for each distinct code inside the loop.
                LabTechnicianSignatures = New LabResultBLL().GetLabTechnicianSignatures("L"c)
                USERDETAILS = New LabResultBLL().GetLabTechnician("", "")
                ' value collects the HTML for the technician block, and names holds the plain name
                ' list that replaces it when signatures are not allowed.
                Dim value As String = ""
                Dim qualification As String = ""
                Dim name As String = ""
                Dim names As String = ""
                Dim designation As String = ""
                Dim filteredDtl1() As DataRow
                Dim signature As Byte()
                Dim strm As MemoryStream
                Dim imageUrl As String
                Dim i As Integer

                ' This walks each distinct LT_CODE on the result. For each one that matches a
                ' technician, its signature image (if any) is followed by the name, and both are
                ' appended to value. The name ends with a line break, and names gathers the names
                ' alone. name, qualification and designation are overwritten on each match, so the
                ' last matched technician's qualification and designation are placed in the
                ' template.
                For i = 0 To dtult.Rows.Count - 1
                    If IsNothing(USERDETAILS) = False Then
                        ' Technicians are matched by LT_CODE here, while signatures are matched by
                        ' DO_CODE against the same code value; only the first matching row of each
                        ' is used.
                        filteredDtl1 = USERDETAILS.Select("[LT_CODE]='" & dtult.Rows(i).Item("LT_CODE").ToString & "'")
                        If IsNothing(filteredDtl1) = False Then
                            If filteredDtl1.Count > 0 Then
                                ' A code with no technician row adds nothing to value or names,
                                ' and its signature is never looked up.
                                name = filteredDtl1(0).Item("LTC_DESC")
                                qualification = If(IsDBNull(filteredDtl1(0).Item("LTC_QUALIFICATION")) = True, "", filteredDtl1(0).Item("LTC_QUALIFICATION").ToString)
                                designation = If(IsDBNull(filteredDtl1(0).Item("LTC_DESG")) = True, "", filteredDtl1(0).Item("LTC_DESG").ToString)
                                If IsNothing(LabTechnicianSignatures) = False Then
                                    If LabTechnicianSignatures.Rows.Count > 0 Then
                                        Dim filteredDtl() As DataRow
                                        filteredDtl = LabTechnicianSignatures.Select("[DO_CODE]='" & dtult.Rows(i).Item("LT_CODE").ToString & "'")
                                        If IsNothing(filteredDtl) = False Then
                                            If filteredDtl.Count > 0 Then
                                                ' The SIG column holds raw image bytes, which are
                                                ' Base64-encoded into a data URI so the image sits
                                                ' inside the HTML with no separate file; the URI is
                                                ' labelled PNG whatever format the bytes hold.
                                                signature = filteredDtl(0).Item("SIG")
                                                strm = New MemoryStream(signature)
                                                imageUrl = "data:image/png;base64," + Convert.ToBase64String(strm.ToArray(), 0, strm.ToArray.Length)
                                                ' The image is scaled to 50 pixels high and followed
                                                ' by a line break, so the name appears below it.
                                                value = value + "<img src='" + imageUrl + "'  height='50' /> <br/>"
                                            End If
                                        End If
                                    End If
                                End If
                                ' Each matched technician's name ends with a line break in value,
                                ' whether or not a signature was found.
                                value = value + "" + name + " <br/>"
                                ' The separator goes only between names, so technicians A and B
                                ' give 'A <br/>B' with no trailing break.
                                names &= If(names.Length > 0, " <br/>", "") & name

                            End If

                        End If
                    End If
                Next


                ' The signature images stay on the report only when this user's menu rights
                ' include an entry with CMENU_UNIQUEID 'SIGNATURE'. A null result or a table with
                ' no rows replaces the block with the plain names. CStr of a missing session value
                ' gives an empty string, so the lookup still runs.
                Dim UserWiseMenuDetails As DataTable = New MenuBLL().GetUserMenuData(CStr(Session("HoCode")), CStr(Session("UserCode")), CStr(Session("UserName")), "LR", "S", "")

                If Not IsNothing(UserWiseMenuDetails) Then
                    If UserWiseMenuDetails.Rows.Count > 0 Then
                        ' Select returns the matching rows, so one or more rows with
                        ' CMENU_UNIQUEID 'SIGNATURE' keeps value as built, images included.
                        Dim sigFilterCount As Integer = UserWiseMenuDetails.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count()
                        If sigFilterCount > 0 Then
                            '' sign will display.....
                        Else
                            ' This replaces every image and name built in the loop with the
                            ' matched technicians' names alone.
                            value = names
                        End If
                    Else
                        ' A menu table with no rows falls back to the names alone, the same as a
                        ' table without the SIGNATURE entry.
                        value = names
                    End If
                Else
                    ' A null menu table is treated the same as lacking the SIGNATURE right, so
                    ' only the names are printed.
                    value = names
                End If

                ' Qualification and designation hold whichever technician matched last, so with
                ' codes A then B both matched, B's details print under the combined name block;
                ' with no match both stay empty.
                _FileData = _FileData.Replace("[LabTechnician]", value.ToString)
                _FileData = _FileData.Replace("[LabTechQualification]", qualification.ToString)
                _FileData = _FileData.Replace("[LabTechDesig]", designation.ToString)
            Else
                ' With no result rows, the placeholders are blanked and [LabresultData] gets the
                ' "No Result Found" message.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[TestName]", "")
                _FileData = _FileData.Replace("[ClinicalDetails]", "")
                _FileData = _FileData.Replace("[ProvDiag]", "")
                _FileData = _FileData.Replace("[CollectedTime]", "")
                _FileData = _FileData.Replace("[ExaminedTime]", "")
                ' The technician placeholders are cleared too, since the signature lookup and the
                ' menu-rights check are skipped when there are no result rows.
                _FileData = _FileData.Replace("[LabTechnician]", "")
                _FileData = _FileData.Replace("[LabTechQualification]", "")
                _FileData = _FileData.Replace("[LabTechDesig]", "")
                innerHTML = "<table><tr><td>No Result Found</td></tr></table>"
            End If
            ' Runs for both branches, writing either the built tables or the no-result table into
            ' the body placeholder.
            _FileData = _FileData.Replace("[LabresultData]", innerHTML.ToString)
        Catch ex As Exception
            ' On any exception the error is logged under the page and method name, and the
            ' replacements already made stay in _FileData because it is passed by reference.
            generalFunctions.AddToLogFile("ResultPrintPreview.aspx > DrawSemenAnalysisTest()", ex, "", "")
            ' JavaScriptStringEncode escapes quotes and line breaks in the message so it cannot
            ' end the ShowError string literal early.
            generalFunctions.RunScript(Me, "ShowError('Error','Error ! " & HttpUtility.JavaScriptStringEncode(ex.Message.ToString) & "');", True)
        End Try
    End Sub


End Class
