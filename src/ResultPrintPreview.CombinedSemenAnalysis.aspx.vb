' Renders one semen analysis result into the HTML of a printable lab report and places it in a
' combined report page. The single method fetches result rows through LabResultBLL. It picks a
' heading suffix from the row's checked and printed flags, the page's PrintStat and a
' ShowDuplicate app setting. It fills header placeholders from the first row and builds findings
' tables for every row. It then gathers technician names and signature images, and the current
' user's menu data decides whether images or plain names are printed; failures are logged and
' reported through a client script.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Configuration
Imports QRCoder
Imports iTextSharp.text
Imports iTextSharp.text.html
Imports iTextSharp.text.pdf
Imports iTextSharp.tool.xml
Imports VB = Microsoft.VisualBasic
Imports System.Security
Imports System.Security.Permissions
Imports System.Net.Mail
Imports SautinSoft.RtfToHtml
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain
Imports System.Drawing

Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
#Region "Histopathology"
#Region "Semen Analysis Test"
    ''' <summary>
    ''' Fills the semen analysis placeholders in the single-test template held in _FileData, then
    ''' embeds that template into the [Result] slot of _FileDataCombined. Both strings are ByRef
    ''' and are rewritten in place, so any replacements made before an exception are kept in the
    ''' caller's copies.
    ''' </summary>
    Public Sub DrawSemenAnalysisTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        ' GnFun is used only by the Catch block, for logging and for the error script, so it is
        ' created before Try where the handler can always reach it.
        Dim GnFun As New GenFunction
        ' dt starts as an empty table and is filled with technician codes only once result rows
        ' exist; the technician loop further down reads it.
        Dim dt As New DataTable
        Try
            Dim dtTable As DataTable
            ' Rows are fetched by the three keys passed in. The header placeholders read only row
            ' 0, the findings loop renders every row, and the LT_CODE column decides which
            ' technicians are listed.
            dtTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetSemenAnalysisResultPrintingDetails(bmcslno, bmccnt, pdcode)
            Dim stritem As String = ""
            If dtTable.Rows.Count > 0 Then
                ' ToTable with distinct set to True keeps only the LT_CODE column, one row per
                ' distinct value; result rows coded A, A and B yield two rows, A and B, so a
                ' technician shared by several result rows is signed once.
                dt = New DataView(dtTable).ToTable(True, "LT_CODE")

                'Provisional and duplicate display in result print
                Dim TestGrpName As String = ""
                ' A provisional result, TSC_CHECKED "P", wins over everything else, so a
                ' provisional row is never labelled duplicate even if it was already printed.
                ' Example: a PGC_DESC of "SEMEN ANALYSIS" becomes "SEMEN ANALYSIS(PROVISIONAL
                ' RESULT)" before symbol formatting, with no space before the bracket.
                If dtTable.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGrpName = FormatLesserGreaterSymbols(dtTable.Rows(0)("PGC_DESC") & "(PROVISIONAL RESULT)")
                Else
                    ' The duplicate label needs three conditions at once: the row is marked
                    ' printed ("Y"), the page's PrintStat is "D", and the ShowDuplicate setting
                    ' equals 1. If any one is missing, the heading falls back to the bare PGC_DESC
                    ' text in one of the plain branches below.
                    If dtTable.Rows(0)("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            Dim showduplicate As Integer
                            ' The AppSettings string is converted implicitly to Integer, and a
                            ' missing key gives Nothing, which Visual Basic converts to 0, so the
                            ' suffix stays off. A non-numeric value raises an InvalidCastException
                            ' that lands in the Catch below, leaving the template only partly
                            ' filled.
                            showduplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                            If IsNothing(showduplicate) Then
                                showduplicate = 0
                            End If
                            ' Only the exact value 1 turns the duplicate label on; 0, 2 or any
                            ' other number prints the plain group description.
                            If showduplicate = 1 Then
                                TestGrpName = FormatLesserGreaterSymbols(dtTable.Rows(0)("PGC_DESC") & "(DUPLICATE)")
                            Else
                                TestGrpName = FormatLesserGreaterSymbols(dtTable.Rows(0)("PGC_DESC"))
                            End If
                        Else
                            ' Reached when the row is marked printed but PrintStat holds anything
                            ' other than "D", so the heading carries no suffix.
                            TestGrpName = FormatLesserGreaterSymbols(dtTable.Rows(0)("PGC_DESC"))
                        End If
                    Else
                        ' A row not marked printed with "Y" always gets the plain heading,
                        ' whatever PrintStat holds.
                        TestGrpName = FormatLesserGreaterSymbols(dtTable.Rows(0)("PGC_DESC"))
                    End If
                End If
                ' String.Replace swaps every occurrence, so a template that repeats a placeholder
                ' gets the same value in each place, and a placeholder the template lacks is left
                ' alone without error.
                _FileData = _FileData.Replace("[TestGroup]", TestGrpName)
                _FileData = _FileData.Replace("[TestName]", FormatLesserGreaterSymbols(dtTable.Rows(0)("PDC_DESC")))
                _FileData = _FileData.Replace("[ClinicalDetails]", FormatLesserGreaterSymbols(dtTable.Rows(0)("CLINIC_DETLS")))
                _FileData = _FileData.Replace("[ProvDiag]", FormatLesserGreaterSymbols(dtTable.Rows(0)("PROV_DIAG")))

                ' The DBNull check turns an absent collection time into an empty string, so the
                ' literal placeholder never reaches the print. The pattern is day-first with a
                ' 12-hour clock and the culture's AM/PM designator, so 14:05:09 prints as 02:05:09
                ' PM under an English culture.
                If Not IsDBNull(dtTable.Rows(0)("SMN_COLLCTDT")) Then
                    _FileData = _FileData.Replace("[CollectedTime]", Format(dtTable.Rows(0)("SMN_COLLCTDT"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[CollectedTime]", "")
                End If


                ' Examined time gets the same treatment and the identical day-first pattern, so
                ' both time stamps appear in one format on the report.
                If Not IsDBNull(dtTable.Rows(0)("SMN_EXAMNDT")) Then
                    _FileData = _FileData.Replace("[ExaminedTime]", Format(dtTable.Rows(0)("SMN_EXAMNDT"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[ExaminedTime]", "")
                End If


                ' All rows share one outer div, and each row adds four tables in a fixed order:
                ' physical examination, motility, morphology and miscellaneous. With two result
                ' rows the whole block appears twice, one after the other, under the single header
                ' filled from row 0.
                stritem = stritem & ("<div >")
                For Each row As DataRow In dtTable.Rows


                    ' The physical examination table is nine columns wide, three label, colon and
                    ' value triples per row. That is why its heading, separators and spacer rows
                    ' use colspan 9, so they stretch across the full width.
                    stritem = stritem & ("<table style='margin-top: 5px;' " & "width='100%'   cellspacing='0' cellpadding='0' >")

                    stritem = stritem & ("<thead> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <th colspan=" & "'9' " & "nowrap width='1%' style='text-align:left;font-size:10pt;'>" & "PHYSICAL EXAMINATION" & "</th>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("</thead> ")
                    stritem = stritem & ("<tbody> ")

                    stritem = stritem & ("<tr> ")
                    ' A thin grey bottom border under the heading, then a 10px blank row, set the
                    ' heading apart from the first value row; these empty cells carry only
                    ' styling.
                    stritem = stritem & ("       <td colspan=" & "'9' " & "nowrap style='height:3px;border-bottom:1px solid #ccc;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'9' " & "nowrap style='height:10px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & "Color" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:center;width:5px;'>" & ":" & "</td>")
                    ' Each printed value is passed as the raw row object through
                    ' FormatLesserGreaterSymbols, the same helper used for the header fields, so
                    ' every field of the report is handled the same way.
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(row("COLOUR")) & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & "Odour" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:center;width:5px;'>" & ":" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(row("ODOUR")) & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & "Liquification" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:center;width:5px;'>" & ":" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(row("LIQUIFICATION")) & "</td>")
                    stritem = stritem & ("</tr>")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'9' " & "nowrap style='height:10px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & "Volume" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:center;width:5px;'>" & ":" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(row("VOLUME")) & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & "Viscosity" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:center;width:5px;'>" & ":" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(row("VISCOSITY")) & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & "Reaction" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:center;width:5px;'>" & ":" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='text-align:left;'>" & FormatLesserGreaterSymbols(row("REACTION")) & "</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'9' " & "nowrap style='height:10px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("<tr> ")
                    ' The Microscopic label takes one column and the fixed sentence after it spans
                    ' the remaining eight, keeping the row at nine columns to match the table.
                    stritem = stritem & ("       <td nowrap style='width:1px;font-weight:bold;'>" & "Microscopic : " & "</td>")
                    stritem = stritem & ("       <td colspan=" & "'8' " & " style='font-size: 12px;text-align:left;'>" & "Multiple cover slip preparations examinations shows the following findings" & "</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'9' " & "nowrap style='height:3px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("</tbody> ")
                    stritem = stritem & ("</table>")

                    ' The motility table has three columns: a label column and one each for the
                    ' first and second hour. Its top-left header cell is empty but fully bordered,
                    ' so the grid lines still close around the corner.
                    stritem = stritem & ("<table style='margin-top: 5px;' " & "width='100%'   cellspacing='0' cellpadding='0' >")
                    stritem = stritem & ("<thead> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <th colspan=" & "'3' " & "nowrap width='1%' style='text-align:left;font-size:9pt;font-weight:bold;'>" & "Motility at the end of :" & "</th>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("</thead> ")
                    stritem = stritem & ("<tbody> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'3' " & "nowrap style='height:3px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;border:1px solid #000;'>" & "" & "</td>")
                    ' The hour captions are right-aligned with a trailing non-breaking space, the
                    ' same padding the percentages below use, so captions and values line up on
                    ' the right edge.
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;font-weight:bold;border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>" & "First Hr.&nbsp;" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;font-weight:bold;border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>" & "Second Hr.&nbsp;" & "</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Actively Motile" & "</td>")
                    ' Each motility value goes through Val, which reads the leading number of its
                    ' text as a Double, then is formatted with "####0.000" and a percent sign.
                    ' Example: "45.5" prints as "45.500%" and "0.25" prints as "0.250%", while
                    ' text with no leading number prints as "0.000%".
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("ACT_MOTLE_FIRST")).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("ACT_MOTLE_SECOND")).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Moderately Motile" & "</td>")
                    ' The moderately motile cells call ToString before Val, so a DBNull value
                    ' becomes an empty string and Val returns 0, which prints as "0.000%".
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("MOD_MOTLE_FIRST").ToString()).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("MOD_MOTLE_SECOND").ToString()).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Sluggishly Motile" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("SLUG_MOTLE_FIRST")).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("SLUG_MOTLE_SECOND")).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Non-Motile" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("NON_MOTLE_FIRST")).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(Val(row("NON_MOTLE_SECOND")).ToString("####0.000") & "%") & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'3' " & "nowrap style='height:5px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("</tbody> ")
                    stritem = stritem & ("</table>")

                    ' The morphology table reuses the three-column layout behind an empty header
                    ' row. Its first bordered row pairs the Morphology label with a "Referal
                    ' Range" caption spanning the two right columns, which the rows below split
                    ' into value and range.
                    stritem = stritem & ("<table style='margin-top: 0px;' " & "width='100%'   cellspacing='0' cellpadding='0' >")
                    stritem = stritem & ("<thead> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <th colspan=" & "'3' " & "nowrap width='1%' style='text-align:left;font-size:9pt;font-weight:bold;'>" & "" & "</th>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("</thead> ")
                    stritem = stritem & ("<tbody> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'3' " & "nowrap style='height:5px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;border:1px solid #000;font-weight:bold;'>" & "&nbsp;Morphology" & "</td>")
                    stritem = stritem & ("       <td nowrap colspan=" & "'2' " & " width='1%' style='height:20px;vertical-align:middle;text-align:center;font-weight:bold;border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>" & "Referal Range" & "</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Normal forms %" & "</td>")
                    ' Normal forms, oval, round and abnormal forms each print a value cell
                    ' followed by a range cell taken from a paired range column of the same row.
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("NORMAL_FORMS")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("NORMFROM_RANGE")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Oval" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_OVAL").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_OVALRANGE").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Round" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_ROUND").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_ROUNDRANGE").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Abnormal Forms %" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("ABNORMAL_FORMS")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("ABNORMFROM_RANGE")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Double" & "</td>")
                    ' The rows from Double down to Long & Bifid Tail print no range cell, so their
                    ' value spans two columns and keeps the right border aligned with the rows
                    ' above.
                    stritem = stritem & ("       <td nowrap colspan='2' width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_DOUBLE").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Giant Head" & "</td>")
                    stritem = stritem & ("       <td nowrap colspan='2' width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("GIANT_HEAD")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Tapering" & "</td>")
                    stritem = stritem & ("       <td nowrap colspan='2' width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_TAPERING").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Double Head" & "</td>")
                    stritem = stritem & ("       <td nowrap colspan='2' width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("DOUBLE_HEAD")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Rudimentary" & "</td>")
                    stritem = stritem & ("       <td nowrap colspan='2' width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_RUDIMENTARY").ToString()) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Micro Head" & "</td>")
                    stritem = stritem & ("       <td nowrap colspan='2' width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("MICRO_HEAD")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Long Neck" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' colspan='2' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("LONG_NECK")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Long & Bifid Tail" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' colspan='2' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("LONG_BIFID_TAIL")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")

                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'9' " & "nowrap style='height:3px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("</tbody> ")
                    stritem = stritem & ("</table>")

                    ' The miscellaneous table has four columns: label, value, unit and normal
                    ' value. The label column is fixed at 30 percent so the bordered labels keep
                    ' one width across the rows.
                    stritem = stritem & ("<table style='margin-top: 5px;' " & "width='100%'   cellspacing='0' cellpadding='0' >")
                    stritem = stritem & ("<thead> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <th colspan=" & "'4' " & "nowrap width='1%' style='text-align:left;font-size:9pt;font-weight:bold;'>" & "Miscellaneous :" & "</th>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("</thead> ")
                    stritem = stritem & ("<tbody> ")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'4' " & "nowrap style='height:3px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")

                    stritem = stritem & ("<tr> ")
                    ' Pus Cells opens a bordered block, so its cells also draw a top border; the
                    ' rows under it draw only bottom and side borders, and together they form one
                    ' grid.
                    stritem = stritem & ("       <td nowrap width='30%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & "&nbsp;Pus Cells" & "</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(row("PUS_CELLS")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(row("PUC_CELLS_UNIT")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(row("PUC_CELLS_NORMAL")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;RBCs" & "</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("RBCS")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("RBCS_UNIT")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("RBCS_NORMAL")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Parasites" & "</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("PARASITES")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("PARASITES_UNIT")) & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("PARASITES_NORMAL")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Epithelial Cells" & "</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("EPITH_CELLS")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("EPITH_CELLS_UNIT")) & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("EPITH_CELLS_NORMAL")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Immature Cells" & "</td>")
                    ' Immature cells print no unit or normal value, so the value spans the last
                    ' three columns to keep the grid four columns wide.
                    stritem = stritem & ("       <td nowrap width='1%' colspan='3' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("IMMATURE_CELLS")) & "&nbsp;</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    ' This 10px spacer row breaks the grid, and the sperm count rows after it
                    ' start a new bordered block, which is why Approx Sperm Count again draws a
                    ' top border.
                    stritem = stritem & ("       <td colspan=" & "'4' " & "nowrap style='height:10px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("<tr> ")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & "&nbsp;Approx Sperm Count" & "</td>")
                    ' Both sperm count rows follow the value, unit and normal value pattern of the
                    ' cell rows above, each reading three matching columns of the same row.
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(row("APPROX_SPERM")) & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(row("APRX_SPERM_UNIT")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;border-top:1px solid #000;'>" & FormatLesserGreaterSymbols(row("APRX_SPERM_NORMAL")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Absolute Sperm Count" & "</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("ABS_SPERM_COUNT")) & "&nbsp;</td>")
                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("ABS_SPERM_UNIT")) & "&nbsp;</td>")

                    stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("ABS_SPERM_NORMAL")) & "&nbsp;</td>")

                    stritem = stritem & ("</tr>")
                    ' Fructose estimation is printed only when its text is non-blank after
                    ' trimming. DBNull.ToString gives an empty string, so a missing value drops
                    ' the whole row instead of printing an empty line.
                    If row("FRUCT_ESTIMATION").ToString().Trim() <> "" Then
                        stritem = stritem & ("<tr> ")
                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Fructose Estimation" & "</td>")
                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("FRUCT_ESTIMATION")) & "&nbsp;</td>")

                        ' The unit cell is left empty for this row but keeps its bottom border,
                        ' holding the four-column grid together.
                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;'>" & "" & "</td>")
                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("FRUCT_ESTIMATION_NORMAL")) & "&nbsp;</td>")
                        stritem = stritem & ("</tr>")
                    End If
                    ' Sperm agglutination follows the same rule as fructose: the row appears only
                    ' when SAC_SPERMAUG has non-blank text, and its unit cell is likewise empty.
                    If row("SAC_SPERMAUG").ToString().Trim() <> "" Then
                        stritem = stritem & ("<tr> ")
                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:left;font-weight:bold;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;Sperm Agglutination" & "</td>")

                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_SPERMAUG").ToString()) & "&nbsp;</td>")

                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;'>" & "" & "</td>")
                        stritem = stritem & ("       <td nowrap width='1%' style='height:20px;vertical-align:middle;text-align:right;border-bottom:1px solid #000;border-right:1px solid #000;'>" & FormatLesserGreaterSymbols(row("SAC_SPERMAUGNORMAL").ToString()) & "&nbsp;</td>")
                        stritem = stritem & ("</tr>")
                    End If
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'4' " & "nowrap style='height:10px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("<tr> ")
                    ' The comments cell spans all four columns and, unlike most cells, is not
                    ' nowrap, so long text wraps within the page width.
                    stritem = stritem & ("       <td colspan=" & "'4' " & " style='font-size: 12px;text-align:left;'>" & "<b>" & "Comments" & "&nbsp;:&nbsp;" & "</b>" & FormatLesserGreaterSymbols(row("SMN_COMMENTS")) & "</td>")
                    stritem = stritem & ("</tr>")
                    stritem = stritem & ("<tr> ")
                    stritem = stritem & ("       <td colspan=" & "'4' " & "nowrap style='height:5px;'>" & "" & "</td>")
                    stritem = stritem & ("</tr> ")
                    stritem = stritem & ("</tbody> ")
                    stritem = stritem & ("</table>")
                Next
                ' The closing div ends the block for all rows. stritem now holds the complete
                ' findings markup that later replaces [LabresultData].
                stritem = stritem & ("</div>")

                Dim dtLabTechSignature As DataTable
                ' Both technician lookups are read once before the loop and then filtered in
                ' memory for each technician code, rather than queried per technician.
                dtLabTechSignature = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("L"c)
                Dim dtLabTech As DataTable
                dtLabTech = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnician("", "")
                Dim strLabTechnician As String = ""
                Dim strLabTechQualification As String = ""
                Dim strLabTechName As String = ""
                Dim strLabTechNames As String = ""
                Dim RowSng() As DataRow
                Dim strLabTechDesig As String = ""
                ' dt holds one row per distinct LT_CODE, so each technician is processed once.
                ' Signature images and names are appended to strLabTechnician for every match,
                ' with a line break between one technician and the next. Qualification and
                ' designation are overwritten on each match, so only the last matched technician's
                ' values reach the template.
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' A technician whose code has no row in dtLabTech adds nothing: no name and no
                    ' signature.
                    If Not IsNothing(dtLabTech) Then
                        ' The technician is matched by LT_CODE, and when more than one row matches
                        ' only the first is used.
                        RowSng = dtLabTech.Select("[LT_CODE]='" + dt.Rows(i)("LT_CODE").ToString() + "'")

                        If Not IsNothing(RowSng) AndAlso RowSng.Count > 0 Then
                            strLabTechName = RowSng(0)("LTC_DESC")
                            ' DBNull qualification and designation become empty strings, so their
                            ' template placeholders are cleared rather than printing a null value.
                            strLabTechQualification = If(IsDBNull(RowSng(0)("LTC_QUALIFICATION")), "", RowSng(0)("LTC_QUALIFICATION").ToString())
                            strLabTechDesig = If(IsDBNull(RowSng(0)("LTC_DESG")), "", RowSng(0)("LTC_DESG").ToString())
                            ' A separator goes before the second and later names only. Example:
                            ' technicians A and B, both with signatures, give image, break, A,
                            ' break, image, break, B in strLabTechnician, and A, break, B in
                            ' strLabTechNames.
                            If strLabTechNames <> "" Then
                                strLabTechnician = strLabTechnician + " <br/>"
                                strLabTechNames = strLabTechNames + " <br/>"
                            End If
                            If Not IsNothing(dtLabTechSignature) AndAlso dtLabTechSignature.Rows.Count > 0 Then
                                ' The signature table is keyed by DO_CODE and matched against the
                                ' technician's LT_CODE value; a technician with no signature row
                                ' still gets a printed name.
                                RowSng = dtLabTechSignature.Select("[DO_CODE]='" + dt.Rows(i)("LT_CODE").ToString() + "'")
                                If Not IsNothing(RowSng) AndAlso RowSng.Count > 0 Then
                                    ' The stored SIG bytes are base64-encoded into a PNG data URI,
                                    ' so the image is carried inside the HTML itself with no
                                    ' separate file. It prints 50 pixels high, followed by a line
                                    ' break.
                                    Dim bytes As Byte() = RowSng(0)("SIG")
                                    Dim ms As New MemoryStream(bytes)
                                    Dim strBase64 As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                    strLabTechnician = strLabTechnician + "<img src='" + strBase64 + "'  height='50' /> <br/>"
                                End If
                            End If
                            ' The name is appended after the signature image, or on its own when
                            ' no signature was found, so it always sits on the line below any
                            ' image.
                            strLabTechnician = strLabTechnician + "" + strLabTechName + ""
                            strLabTechNames = strLabTechNames + strLabTechName
                        End If

                    End If
                Next
                Dim dtMenu As DataTable
                ' Menu data is looked up for the current user with the HoCode, UserCode and
                ' UserName values held in Session; its rows decide below whether signature images
                ' stay in the output.
                dtMenu = New Cylaza.Mediware.CAS.Domain.MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                ' A user whose menu data has no 'SIGNATURE' entry, or whose menu table is Nothing,
                ' gets plain text instead of the signature markup. The text is strLabTechNames,
                ' the names of every technician matched in the loop above. A menu table with
                ' zero rows gets the same plain text.
                If Not IsNothing(dtMenu) Then
                    If dtMenu.Rows.Count > 0 Then
                        ' The code counts menu rows whose CMENU_UNIQUEID is exactly 'SIGNATURE'.
                        ' One or more keeps strLabTechnician with its images; zero replaces it
                        ' with the names only.
                        Dim SignatureCount As Integer = dtMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count()
                        If SignatureCount <= 0 Then
                            strLabTechnician = strLabTechNames
                        End If
                    Else
                        strLabTechnician = strLabTechNames
                    End If
                Else
                    strLabTechnician = strLabTechNames
                End If



                ' All three technician placeholders are filled even when no technician matched, in
                ' which case they become empty strings.
                _FileData = _FileData.Replace("[LabTechnician]", strLabTechnician)
                _FileData = _FileData.Replace("[LabTechQualification]", strLabTechQualification)
                _FileData = _FileData.Replace("[LabTechDesig]", strLabTechDesig)

            Else
                ' With no rows, the heading, test name, clinical details, dates and technician
                ' placeholders are blanked and [LabresultData] gets the "No Result Found" table.
                _FileData = _FileData.Replace("[TestGroup]", "")
                ' Each Replace returns a new string, so the calls chain, and a template lacking
                ' one of these placeholders is unaffected.
                _FileData = _FileData.Replace("[TestName]", "").Replace("[ClinicalDetails]", "").Replace("[ProvDiag]", "")
                _FileData = _FileData.Replace("[CollectedTime]", "").Replace("[ExaminedTime]", "")
                _FileData = _FileData.Replace("[LabTechnician]", "").Replace("[LabTechQualification]", "").Replace("[LabTechDesig]", "")
                ' stritem holds this fallback table, so the shared replacement after the If serves
                ' both branches without a separate one here.
                stritem = "<table><tr><td>No Result Found</td></tr></table>"
            End If
            ' This runs for both branches, so a [LabresultData] placeholder always ends up
            ' replaced, with either the findings or the fallback table.
            _FileData = _FileData.Replace("[LabresultData]", stritem)
            ' The section goes into the combined page only once its result data is in place.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData)
        Catch ex As Exception
            ' Any failure ends here, such as a missing column or a bad cast while reading rows.
            ' Since [Result] is replaced only as the last step, an exception leaves the combined
            ' page with its [Result] placeholder untouched.
            GnFun.AddToLogFile("ResultPrintPreview.aspx > DrawSemenAnalysisTest()", ex, "", "")
            ' The message passes through JavaScriptStringEncode, so quotes or line breaks in it
            ' cannot end the script's string literal early. The ShowError call is then handed to
            ' GenFunction.RunScript for this page.
            GnFun.RunScript(Me, "ShowError('Error','Error ! " & HttpUtility.JavaScriptStringEncode(ex.Message.ToString()) & "');", True)
        End Try
    End Sub
#End Region
#End Region
End Class
