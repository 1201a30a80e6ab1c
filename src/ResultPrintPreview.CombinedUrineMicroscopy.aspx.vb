' Builds the printable urine microscopy section of a lab report. It loads the result rows for one
' specimen and test, fills heading placeholders in the template passed as _FileData, and adds one
' six-column table for each row. It then gathers the distinct technicians named on the rows and
' pairs each with a stored signature image where one exists. The images are kept only when the
' current user's menu data holds the signature entry. The filled template is then put into
' _FileDataCombined at [Result], so callers pass both templates by reference and read them back
' afterwards; errors are logged and shown to the user rather than thrown.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI


Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both string parameters are changed in place through several replacements in a row, so an
    ''' exception part way through can leave _FileData partly filled and _FileDataCombined
    ''' untouched.
    ''' </summary>
    Public Sub DrawUrineMicroResultCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        Dim objGen As New GenFunction
        Try
            ' These rows drive the whole section: each row becomes its own table, while the
            ' heading and status text come from the first row only.
            Dim dtParaResult As DataTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetUrineMicroscopyPrintingDetails(bmcslno, bmccnt, pdcode)
            Dim tableContent As String = ""

            If dtParaResult.Rows.Count > 0 Then
                Dim view As New DataView(dtParaResult)
                ' ToTable with distinct set to True keeps one row per technician code, so a
                ' technician on several result rows is listed once; for example, codes A, B, A
                ' give two entries.
                Dim distinctLabLT As DataTable = view.ToTable(True, "LT_CODE")

                Dim strPrintStat As String = ""
                ' The first row sets the status heading. A checked flag of "P" marks the result
                ' provisional and wins over the printed flag. A printed flag of "Y" adds
                ' "(DUPLICATE)" only when PrintStat is "D" and the ShowDuplicate setting is 1.
                ' Every other case shows the plain group description.
                If (dtParaResult.Rows(0)("TSC_CHECKED") = "P") Then
                    strPrintStat = dtParaResult.Rows(0)("PGC_DESC") & "(PROVISIONAL RESULT)"
                ElseIf (dtParaResult.Rows(0)("TSC_PRINTED") = "Y") Then
                    If PrintStat = "D" Then
                        Dim ShowDup As Integer
                        ' The setting text is turned into an Integer through Visual Basic's
                        ' implicit conversion when it is assigned.
                        ShowDup = System.Configuration.ConfigurationManager.AppSettings("ShowDuplicate")
                        If (IsNothing(ShowDup)) Then ShowDup = 0
                        If (ShowDup = 1) Then
                            strPrintStat = dtParaResult.Rows(0)("PGC_DESC") & "(DUPLICATE)"
                        Else
                            strPrintStat = dtParaResult.Rows(0)("PGC_DESC")
                        End If
                    Else
                        strPrintStat = dtParaResult.Rows(0)("PGC_DESC")
                    End If
                Else
                    strPrintStat = dtParaResult.Rows(0)("PGC_DESC")
                End If

                ' The heading text is HTML-encoded before it goes into the template, and so is
                ' every database value placed in the tables below.
                _FileData = _FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(strPrintStat))
                ' A null description becomes an empty test name rather than the text form of the
                ' null.
                _FileData = _FileData.Replace("[TestName]", HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(dtParaResult.Rows(0)("PDC_DESC")), dtParaResult.Rows(0)("PDC_DESC"), ""))))

                tableContent += "<div >"
                Dim row As DataRow
                ' Each row gives a header, a divider line, a spacer, the six values in the same
                ' order as the headers, a taller spacer, then a remarks row.
                For Each row In dtParaResult.Rows
                    tableContent += "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    tableContent += "<thead> "
                    tableContent += "<tr> "
                    tableContent += "       <th nowrap width='1%' style='text-align:center;font-size:10pt;'>Pus Cells</th>"
                    tableContent += "       <th nowrap width='1%' style='text-align:center;font-size:10pt;'>RBC Cells</th>"
                    tableContent += "       <th nowrap width='1%' style='text-align:center;font-size:10pt;'>Epith Cells</th>"
                    tableContent += "       <th nowrap width='1%' style='text-align:center;font-size:10pt;'>Crystal Cells</th>"
                    tableContent += "       <th nowrap width='1%' style='text-align:center;font-size:10pt;'>Cast Cells</th>"
                    tableContent += "       <th nowrap width='1%' style='text-align:center;font-size:10pt;'>Parasite Cells</th>"
                    tableContent += "</tr>"
                    tableContent += "</thead> "

                    tableContent += "<tbody> "
                    tableContent += "<tr> "
                    tableContent += "       <td colspan='6' nowrap style='height:10px;border-bottom:1px solid #ccc;'></td>"
                    tableContent += "</tr> "

                    tableContent += "<tr> "
                    tableContent += "       <td colspan='6' nowrap style='height:10px;'></td>"
                    tableContent += "</tr> "

                    tableContent += "<tr> "
                    tableContent += "       <td nowrap width='1%' style='text-align:center;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("URC_PUS"))) & "</td>"
                    tableContent += "       <td nowrap width='1%' style='text-align:center;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("URC_RBC"))) & "</td>"
                    tableContent += "       <td nowrap width='1%' style='text-align:center;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("URC_EPITH"))) & "</td>"
                    tableContent += "       <td nowrap width='1%' style='text-align:center;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("URC_CRYSTAL"))) & "</td>"
                    tableContent += "       <td nowrap width='1%' style='text-align:center;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("URC_CAST"))) & "</td>"
                    tableContent += "       <td nowrap width='1%' style='text-align:center;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("URC_PARASITE"))) & "</td>"
                    tableContent += "</tr>"

                    tableContent += "<tr> "
                    tableContent += "       <td colspan='6' nowrap style='height:20px;'></td>"
                    tableContent += "</tr> "

                    tableContent += "<tr> "
                    tableContent += "       <td nowrap style='width:1px;'>Remarks:</td>"
                    ' With the label cell, the five spanned columns make the remarks row match the
                    ' six header columns.
                    tableContent += "       <td colspan='5'  style='font-size: 12px;text-align:left;'>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("REMARKS"))) & "</td>"
                    tableContent += "</tr>"

                    tableContent += "</tbody> "

                    tableContent += "</table>"

                Next


                'Signature START
                tableContent += "</div>"

                ' This signature table is searched below by DO_CODE, using each technician's
                ' LT_CODE as the key.
                Dim Sign As DataTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("L"c)

                ' The full technician list is loaded once with empty filters and then searched in
                ' memory for each code.
                Dim dtLabLT As DataTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnician("", "")
                Dim TechSignature As String = ""
                Dim LabTech As String = ""
                Dim LabTechName As String = ""
                Dim LabTechNames As String = ""
                Dim LabTechQualification As String = ""
                Dim LabTechDesig As String = ""
                ' Codes with no matching technician row are skipped. Qualification and designation
                ' are overwritten on each match, so the template shows those of the last matched
                ' technician only.
                For i As Integer = 0 To distinctLabLT.Rows.Count - 1
                    If Not IsNothing(dtLabLT) Then
                        Dim radata As DataRow() = dtLabLT.Select("[LT_CODE]='" & distinctLabLT.Rows(i)("LT_CODE").ToString() & "'")
                        If Not IsNothing(radata) AndAlso radata.Count > 0 Then
                            LabTech = radata(0)("LTC_DESC")
                            LabTechQualification = If(IsDBNull(radata(0)("LTC_QUALIFICATION")), "", radata(0)("LTC_QUALIFICATION").ToString())
                            LabTechDesig = If(IsDBNull(radata(0)("LTC_DESG")), "", radata(0)("LTC_DESG").ToString())
                            ' A line break parts each technician from the one before.
                            If LabTechNames <> "" Then
                                TechSignature += " <br/>"
                                LabTechNames += " <br/>"
                            End If
                            If Not IsNothing(Sign) AndAlso Sign.Rows.Count > 0 Then
                                Dim drdosign As DataRow() = Sign.Select("[DO_CODE]='" & distinctLabLT.Rows(i)("LT_CODE").ToString() & "'")
                                If Not IsNothing(drdosign) AndAlso drdosign.Count > 0 Then
                                    ' The stored SIG bytes are placed in the page as a base64 PNG
                                    ' data URI, so the image travels inside the generated HTML.
                                    Dim SignBytes = CType(drdosign(0)("SIG"), Byte())
                                    Dim SignStream As New MemoryStream(SignBytes)
                                    Dim imgBase64Data As String = "data:image/png;base64," & Convert.ToBase64String(SignStream.ToArray(), 0, SignStream.ToArray().Length)
                                    TechSignature += "<img src='" & imgBase64Data & "'  height='50' /> <br/>"
                                End If
                            End If

                            ' TechSignature collects images plus names, and LabTechNames collects
                            ' the same names with the same breaks but no images, so either can
                            ' become the final text.
                            TechSignature += "" & HttpUtility.HtmlEncode(LabTech) & ""
                            LabTechNames += HttpUtility.HtmlEncode(LabTech)
                        End If
                    End If
                Next

                Dim dtdatauser As DataTable
                Dim objMenu As New Cylaza.Mediware.CAS.Domain.MenuBLL
                ' The menu rows are requested with the session's office, user code and user name.
                ' A row whose CMENU_UNIQUEID is 'SIGNATURE' is what keeps the images.
                dtdatauser = objMenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtdatauser) Then
                    If dtdatauser.Rows.Count > 0 Then
                        Dim ifexist As Integer
                        ifexist = dtdatauser.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If ifexist > 0 Then
                        Else
                            ' Without the right, the images are dropped and every technician's
                            ' name is kept.
                            TechSignature = LabTechNames
                        End If
                    Else
                        TechSignature = LabTechNames
                    End If
                Else
                    ' No menu data at all, like an empty table, is treated the same as no right.
                    TechSignature = LabTechNames
                End If
                ' TechSignature is inserted without encoding because it already holds markup; the
                ' names inside it were encoded as they were added.
                _FileData = _FileData.Replace("[LabTechnician]", TechSignature.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", HttpUtility.HtmlEncode(LabTechQualification.ToString()))
                _FileData = _FileData.Replace("[LabTechDesig]", HttpUtility.HtmlEncode(LabTechDesig.ToString()))
                'Signature End

            Else
                ' With no rows, the heading, name and technician placeholders are cleared.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[TestName]", "")
                ' Clearing these stops raw placeholder text from showing on the printed page.
                _FileData = _FileData.Replace("[LabTechnician]", "").Replace("[LabTechQualification]", "").Replace("[LabTechDesig]", "")
                tableContent = "<table><tr><td>No Result Found</td></tr></table>"
            End If

            ' [LabresultData] is filled in both branches, either with the result tables or with
            ' the no-result message.
            _FileData = _FileData.Replace("[LabresultData]", tableContent.ToString())
            ' String.Replace swaps every occurrence of [Result], so the whole filled section goes
            ' in at each marker in the combined template.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())

        Catch ex As Exception
            ' The message is JavaScript-encoded so that quotes or line breaks in it cannot break
            ' the script string passed to ShowError.
            objGen.AddToLogFile("ResultPrintPreview.aspx > DrawUrineMicroResult()", ex, "", "")
            objGen.RunScript(Me, "ShowError('Error','Error ! " + HttpUtility.JavaScriptStringEncode(ex.Message.ToString()) + "');", True)
        End Try
    End Sub
End Class
