' Fills two lab report templates for a combined print preview and merges each one into a combined
' report string at its [Result] slot. The first is a microscopy result template with an
' antibiotics table, and the second is a free-form result template. Each method reads the rows for
' one sample and test through LabResultBLL with flag "P" and replaces the template placeholders
' with values, most of them HTML-encoded. Each then builds a technician block, with PNG signature
' images embedded as data URIs. The images are kept only when the current user's LR menu has a
' SIGNATURE entry. Both methods take the template strings ByRef, fill every placeholder of their
' own template first, and only then replace [Result] in the combined string.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.HtmlControls.HtmlControl
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Drawing
Imports SautinSoft
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.tool.xml
Imports System.Math
Imports System.IO
Imports System.Globalization
Imports System.Drawing.Color
Imports System.Drawing.Bitmap
Imports QRCoder

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
#Region "To Desing Lab Results PDF - RTF Templates"

#Region "Annexure4 FreeFormResult  "
    ''' <summary>
    ''' Fills the microscopy template FileData for one sample and test, then puts it into
    ''' FileDataCombined at [Result]. Both strings are ByRef, so the caller gets the filled text
    ''' back. If the data is missing, the fields are blanked before the merge. If a step fails, the
    ''' error is logged and shown instead.
    ''' </summary>
    Private Sub DrawSerologyTestCombined(ByRef FileData As String, ByVal BmcSlno As String, ByVal Bmccnt As String, ByVal MastPdCode As String, ByVal pd_Code As String, ByRef FileDataCombined As String)
        Dim Genfun As New GenFunction
        Dim lbBLL As New LabResultBLL
        Dim dt As New DataTable
        Dim dtResult As New DataTable
        Try
            ' The template's captions: the single report shows each only beside a value, this print beside every value.
            FileData = FileData.Replace("[Specimen:]", "Specimen:").Replace("[Site:]", "Site:").Replace("[EssentialClinicalDetails:]", "Essential Clinical Details:").Replace("[ProvisionalDiagnosis:]", "Provisional Diagnosis:").Replace("[Report1:]", "Report 1:").Replace("[Report2:]", "Report 2:").Replace("[Opinion:]", "Opinion:").Replace("[BasedOnAnti]", "")
            ' Both queries use the same sample serial, count and test code with flag "P". Only the
            ' first master row supplies the header fields, but every master row adds its
            ' technician code.
            dt = lbBLL.GetMicroscopyMaster(BmcSlno.Trim, Bmccnt.Trim(), pd_Code.Trim(), "P")
            dtResult = lbBLL.GetAntibioticsForResult(BmcSlno, Bmccnt, pd_Code, "P")
            If dt.Rows.Count > 0 Then
                Dim ltdt As DataTable
                Dim smsdt As DataTable
                Dim lttechdt As DataTable
                Dim sigdt As DataTable
                Dim TestGroup As String = ""
                Dim ltname As String = ""
                Dim ltnames As String = ""
                Dim ltquali As String = ""
                Dim ltdesg As String = ""
                Dim i As Integer
                Dim str As String = ""

                Dim ShowDuplicate As Integer
                Dim ltdtrows() As DataRow

                Dim sigrows() As DataRow
                Dim imagebyte As Byte()
                Dim strm As MemoryStream
                Dim base64String As String
                ' Distinct LT_CODE values across all master rows, so a technician named on several
                ' rows is printed once. For example, rows with codes A, B, A give two entries, A
                ' then B.
                ltdt = (New DataView(dt)).ToTable(True, "LT_CODE")
                ' A "P" in TSC_CHECKED marks the result provisional and overrides the duplicate
                ' rule. Otherwise the duplicate marker is added only when TSC_PRINTED is "Y",
                ' PrintStat is "D" and the ShowDuplicate setting is 1. For example, group G
                ' printed before with setting 1 gives "G(DUPLICATE)", and with setting 0 gives
                ' "G".
                If dt.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGroup = dt.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                Else
                    If dt.Rows(0)("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                            If IsNothing(ShowDuplicate) Then
                                ShowDuplicate = 0
                            End If
                            If ShowDuplicate = 1 Then
                                TestGroup = dt.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                            Else
                                TestGroup = dt.Rows(0)("TESTGROUPNAME")
                            End If
                        Else
                            TestGroup = dt.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        TestGroup = dt.Rows(0)("TESTGROUPNAME")
                    End If

                End If
                FileData = FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(TestGroup))
                FileData = FileData.Replace("[EsCliDetails]", HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(0)("CLINICAL_DETL"))))
                FileData = FileData.Replace("[ProDiagnosis]", HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(0)("MRC_DIAGNOSIS"))))
                '---------------------Antibiotics 17-Jun-2019
                Dim Antibiotics As String = ""
                ' With no antibiotic rows, [Antibiotics] becomes an empty string, so no table
                ' header without rows is printed. Each cell value is HTML-encoded.
                If (dtResult.Rows.Count > 0) Then
                    Antibiotics += "<table   style='border: solid 1px black;width:80%;' rules='rows' ><tr>"
                    Antibiotics += "<th ><b>Name</b></th>"
                    Antibiotics += "<th ><b>Doze</b></th>"
                    Antibiotics += "<th  ><b>Duration</b></th></tr>"
                    For Each row As DataRow In dtResult.Rows()
                        Antibiotics += "<tr>"
                        Antibiotics += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(row("AntbioticsName"))) & "</td>"
                        Antibiotics += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(row("Doze"))) & "</td>"
                        Antibiotics += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(row("Duration"))) & "</td>"
                        Antibiotics += "</tr>"
                    Next
                    Antibiotics += "</table>"
                End If
                FileData = FileData.Replace("[Antibiotics]", Antibiotics)

                FileData = FileData.Replace("[Specimen]", HttpUtility.HtmlEncode(IIf(IsDBNull(dt.Rows(0)("SMC_DESC")) = True, "", dt.Rows(0)("SMC_DESC")).ToString()))
                ' The date is formatted with the invariant culture, so the 12-hour AM/PM text does
                ' not depend on the server locale. For example, 14:07:09 on 5 March 2020 prints as
                ' 05/03/2020 02:07:09 PM.
                FileData = FileData.Replace("[DateCollection]", CDate(dt.Rows(0)("mrd_colldate")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                FileData = FileData.Replace("[Site]", HttpUtility.HtmlEncode(IIf(IsDBNull(dt.Rows(0)("MRC_SITE")) = True, "", dt.Rows(0)("MRC_SITE")).ToString()))
                FileData = FileData.Replace("[Test]", HttpUtility.HtmlEncode(IIf(IsDBNull(dt.Rows(0)("PDC_DESC")) = True, "", dt.Rows(0)("PDC_DESC")).ToString()))
                ' The two report texts and the opinion go in without HTML encoding, so markup
                ' stored in them renders as part of the page. The other fields are encoded.
                FileData = FileData.Replace("[Report1]", IIf(IsDBNull(dt.Rows(0)("MRC_PRELIMINARY")) = True, "", dt.Rows(0)("MRC_PRELIMINARY")))
                FileData = FileData.Replace("[Report2]", IIf(IsDBNull(dt.Rows(0)("MRC_REPORT")) = True, "", dt.Rows(0)("MRC_REPORT")))
                FileData = FileData.Replace("[Opinion]", IIf(IsDBNull(dt.Rows(0)("MRC_OPINION")) = True, "", dt.Rows(0)("MRC_OPINION")))
                ' The signature table ("L") and the full technician list are each fetched once,
                ' then searched per technician code in the loop below.
                sigdt = (New LabResultBLL()).GetLabTechnicianSignatures("L")
                lttechdt = (New LabResultBLL()).GetLabTechnician("", "")
                For i = 0 To ltdt.Rows.Count - 1
                    If IsNothing(lttechdt) = False Then

                        ltdtrows = lttechdt.Select("[LT_CODE]='" + ltdt.Rows(i)("LT_CODE").ToString() + "'")
                        If IsNothing(ltdtrows) = False Then
                            If ltdtrows.Count() > 0 Then
                                ltname = HttpUtility.HtmlEncode(Convert.ToString(ltdtrows(0)("LTC_DESC")))
                                ' Qualification and designation are overwritten for each matched
                                ' technician, so when there are several, only the last one's
                                ' values reach the template.
                                ltquali = IIf(IsDBNull(ltdtrows(0)("LTC_QUALIFICATION")) = True, "", ltdtrows(0)("LTC_QUALIFICATION").ToString())

                                ltdesg = IIf(IsDBNull(ltdtrows(0)("LTC_DESG")) = True, "", ltdtrows(0)("LTC_DESG").ToString())
                                ' A line break parts each technician from the one before.
                                If ltnames <> "" Then
                                    str = str & " <br/>"
                                    ltnames = ltnames & " <br/>"
                                End If
                                If IsNothing(sigdt) = False Then
                                    If sigdt.Rows.Count > 0 Then
                                        ' Signature rows are keyed by DO_CODE, which is matched
                                        ' against the technician's LT_CODE.
                                        sigrows = sigdt.Select("[DO_CODE]='" + ltdt.Rows(i)("LT_CODE").ToString() + "'")
                                        If IsNothing(sigrows) = False Then
                                            If sigrows.Count > 0 Then


                                                imagebyte = sigrows(0)("SIG")

                                                strm = New MemoryStream(imagebyte)
                                                ' The stored bytes become a PNG data URI, so the
                                                ' image is embedded in the HTML itself and shown 50
                                                ' pixels high above the name.
                                                base64String = "data:image/png;base64," + Convert.ToBase64String(strm.ToArray(), 0, strm.ToArray().Length)
                                                str = str & "<img src='" + base64String + "'  height='50' /> <br/>"
                                            End If
                                        End If

                                    End If
                                End If
                                ' The name follows any signature image, so str and ltnames differ
                                ' only by the images. For technicians A and B who both have
                                ' signatures, str is image, A, break, image, B, while ltnames is
                                ' A, break, B.
                                str = str & "" & ltname & ""
                                ltnames = ltnames & ltname
                            End If
                        End If
                    End If

                Next


                ' A SIGNATURE entry in the user's LR menu keeps the signature images built above.
                ' Without that entry, or when no or an empty menu table comes back, only the plain
                ' names are printed.
                smsdt = (New MenuBLL).GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")


                If IsNothing(smsdt) = False Then
                    If smsdt.Rows.Count > 0 Then
                        Dim rows() As DataRow
                        rows = smsdt.Select("[CMENU_UNIQUEID]='SIGNATURE'")
                        Dim signatureCount = rows.Count()
                        If signatureCount > 0 Then
                        Else
                            ' The images are dropped; every technician's name is kept.
                            str = ltnames
                        End If
                    Else
                        str = ltnames
                    End If

                Else
                    str = ltnames
                End If
                '----------------------End Lab technologist signature
                FileData = FileData.Replace("[LabTechnician]", str.ToString())
                ' Qualification and designation are encoded here. The name was encoded when it was
                ' read, because str also carries image markup that must stay unencoded.
                FileData = FileData.Replace("[LabTechQualification]", HttpUtility.HtmlEncode(ltquali.ToString()))
                FileData = FileData.Replace("[LabTechDesig]", HttpUtility.HtmlEncode(ltdesg.ToString()))
                ' The filled template is merged only after all of its own placeholders are set.
                ' Replace fills every [Result] in the combined report. When no master row is
                ' found, the blanked template is merged below.
                FileDataCombined = FileDataCombined.Replace("[Result]", FileData.ToString())
            Else
                FileData = FileData.Replace("[TestGroup]", "")
                FileData = FileData.Replace("[EsCliDetails]", "")
                FileData = FileData.Replace("[ProDiagnosis]", "")
                FileData = FileData.Replace("[Antibiotics]", "")
                FileData = FileData.Replace("[Specimen]", "")
                FileData = FileData.Replace("[DateCollection]", "")
                FileData = FileData.Replace("[Site]", "")
                FileData = FileData.Replace("[Test]", "")
                FileData = FileData.Replace("[Report1]", "")
                FileData = FileData.Replace("[Report2]", "")
                FileData = FileData.Replace("[Opinion]", "")
                FileData = FileData.Replace("[LabTechnician]", "").Replace("[LabTechQualification]", "").Replace("[LabTechDesig]", "")
                FileDataCombined = FileDataCombined.Replace("[Result]", FileData.ToString())

            End If

        Catch ex As Exception
            ' The error is logged and shown through a client script, with the message escaped for
            ' JavaScript. The main placeholders are blanked, but FileDataCombined is not changed
            ' here.
            Genfun.AddToLogFile("ResultPrintPreview.aspx > DrawSerologyTest()", ex, "", "")
            Genfun.RunScript(Me, "ShowError('Error','Error ! " & HttpUtility.JavaScriptStringEncode(ex.Message.ToString()) & "');", True)
            FileData = FileData.Replace("[TestGroup]", "")
            FileData = FileData.Replace("[EsCliDetails]", "")
            FileData = FileData.Replace("[ProDiagnosis]", "")
            FileData = FileData.Replace("[Antibiotics]", "")
            FileData = FileData.Replace("[Specimen]", "")
            FileData = FileData.Replace("[DateCollection]", "")
            FileData = FileData.Replace("[Site]", "")
            FileData = FileData.Replace("[Test]", "")
            FileData = FileData.Replace("[Report1]", "")
            FileData = FileData.Replace("[Report2]", "")
            FileData = FileData.Replace("[Opinion]", "")
        End Try
    End Sub
    ''' <summary>
    ''' Fills the free-form template _FileData for one sample and test and merges it into
    ''' _FileDataCombined at [Result]. It uses the same heading and signature-menu rules as
    ''' DrawSerologyTestCombined, but prints only the technician of the first result row. Both
    ''' strings are ByRef.
    ''' </summary>
    Private Sub DrawFreeFormResultCombined(ByVal Bmc_Slno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        Dim Genfun As New GenFunction
        Dim lbBLL As New LabResultBLL
        Dim dt As New DataTable
        Dim FFdtoReq As New FreeFormDTO
        Try
            ' Keys are trimmed before the query. Fprint "P" matches the flag passed to the
            ' microscopy queries.
            FFdtoReq.BMC_CNT = bmccnt.Trim()
            FFdtoReq.BMC_SLNO = Bmc_Slno.Trim
            FFdtoReq.PD_CODE = pdcode.Trim()
            FFdtoReq.Fprint = "P"
            dt = lbBLL.GetFreeFormResult(FFdtoReq)
            If dt.Rows.Count > 0 Then
                Dim lttechdt As DataTable
                Dim sigdt As DataTable
                Dim TestGroup As String = ""

                ' The printed heading is built in cmprovisional from the null-safe TestGroup, using
                ' the same provisional and duplicate rules as the microscopy template.
                Dim cmprovisional As String
                ' A null group name becomes empty, so the heading still gets its marker. For
                ' example, a null group with TSC_CHECKED "P" prints just "(PROVISIONAL RESULT)".
                If IsDBNull(dt.Rows(0)("TESTGROUPNAME")) = True Then
                    TestGroup = ""
                Else
                    TestGroup = dt.Rows(0)("TESTGROUPNAME")
                End If
                cmprovisional = ""
                If dt.Rows(0)("TSC_CHECKED") = "P" Then
                    cmprovisional = TestGroup & "(PROVISIONAL RESULT)"
                Else
                    If dt.Rows(0)("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            Dim ShowDuplicate As Integer = 0
                            ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                            If IsNothing(ShowDuplicate) Then
                                ShowDuplicate = 0
                            End If
                            If ShowDuplicate = 1 Then
                                cmprovisional = TestGroup & "(DUPLICATE)"
                            Else
                                cmprovisional = TestGroup
                            End If
                        Else
                            cmprovisional = TestGroup
                        End If
                    Else
                        cmprovisional = TestGroup
                    End If

                End If

                _FileData = _FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(cmprovisional))
                Dim rpcdetails As String = ""
                If IsDBNull(dt.Rows(0)("RPC_DETAILS1")) = True Then
                    rpcdetails = ""
                Else
                    ' Spaces become &nbsp; so the free-form layout survives HTML whitespace
                    ' collapsing, and the second replace restores the break tags the first one
                    ' altered. For example, "A  B<br />" becomes "A&nbsp;&nbsp;B<br&nbsp;/>" and
                    ' then "A&nbsp;&nbsp;B<br />".
                    rpcdetails = dt.Rows(0)("RPC_DETAILS1").ToString().Replace(" ", "&nbsp;")
                    rpcdetails = rpcdetails.Replace("<br&nbsp;/>", "<br />")
                End If
                ' The template's own [Result] must be filled before the merge below. Otherwise the
                ' merge would carry a new [Result] slot into _FileDataCombined.
                _FileData = _FileData.Replace("[Result]", rpcdetails)
                _FileData = _FileData.Replace("[TestName]", HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(0)("PDC_DESC"))))

                sigdt = (New LabResultBLL()).GetLabTechnicianSignatures("L")
                lttechdt = (New LabResultBLL()).GetLabTechnician("", "")
                Dim sign As String = ""
                Dim ltquali As String = ""
                Dim ltname As String = ""
                Dim ltdesg As String = ""
                Dim ltdtrows() As DataRow
                Dim sigrows() As DataRow


                ' The technician lookup runs only when the signature table came back. If it is
                ' Nothing, the name, qualification and designation stay empty, and the menu check
                ' below then prints an empty name.
                If IsNothing(sigdt) = False Then

                    ltdtrows = lttechdt.Select("[LT_CODE]='" + dt.Rows(0)("LT_CODE").ToString() + "'")
                    If IsNothing(ltdtrows) = False Then
                        If ltdtrows.Count() > 0 Then
                            ltname = HttpUtility.HtmlEncode(Convert.ToString(ltdtrows(0)("LTC_DESC")))
                            ltquali = IIf(IsDBNull(ltdtrows(0)("LTC_QUALIFICATION")) = True, "", ltdtrows(0)("LTC_QUALIFICATION").ToString())
                            ltdesg = IIf(IsDBNull(ltdtrows(0)("LTC_DESG")) = True, "", ltdtrows(0)("LTC_DESG").ToString())

                            If IsNothing(sigdt) = False Then
                                If sigdt.Rows.Count > 0 Then
                                    ' The first result row's LT_CODE is matched to the signature
                                    ' table's DO_CODE.
                                    sigrows = sigdt.Select("[DO_CODE]='" + dt.Rows(0)("LT_CODE").ToString() + "'")
                                    If IsNothing(sigrows) = False Then
                                        If sigrows.Count > 0 Then


                                            Dim imagebyte As Byte() = sigrows(0)("SIG")

                                            Dim strm As New MemoryStream(imagebyte)

                                            Dim base64String As String = "data:image/png;base64," + Convert.ToBase64String(strm.ToArray(), 0, strm.ToArray().Length)

                                            sign = sign & "<img src='" + base64String + "'  height='50' /> <br/>"
                                        End If
                                    End If

                                End If
                            End If
                            sign = sign & "" & ltname & ""

                        End If
                    End If
                End If


                ' With a SIGNATURE entry in the user's LR menu, sign keeps the image and the name.
                ' Without one, or when no or an empty menu table comes back, only the encoded name
                ' remains.
                Dim smsdt As DataTable = (New MenuBLL).GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")


                If IsNothing(smsdt) = False Then
                    If smsdt.Rows.Count > 0 Then
                        Dim rows() As DataRow
                        rows = smsdt.Select("[CMENU_UNIQUEID]='SIGNATURE'")
                        Dim signatureCount = rows.Count()
                        If signatureCount > 0 Then
                        Else
                            sign = ltname
                        End If
                    Else
                        sign = ltname
                    End If

                Else
                    sign = ltname
                End If

                _FileData = _FileData.Replace("[LabTechnician]", sign.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", HttpUtility.HtmlEncode(ltquali.ToString()))
                _FileData = _FileData.Replace("[LabTechDesig]", HttpUtility.HtmlEncode(ltdesg.ToString()))
                ' Merged only after every free-form placeholder is set. Replace fills every
                ' [Result] in the combined text.
                _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())

            Else
                ' No free-form row found: the placeholders are cleared, and the blanked template
                ' goes into the combined report.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[Result]", "")
                _FileData = _FileData.Replace("[TestName]", "")
                _FileData = _FileData.Replace("[LabTechnician]", "")
                _FileData = _FileData.Replace("[LabTechQualification]", "").Replace("[LabTechDesig]", "")
                _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())

            End If
        Catch ex As Exception
            ' Failures are only logged, with the method name and the request URL. No message is
            ' shown, and nothing is merged into _FileDataCombined, so placeholders set before the
            ' failure stay in _FileData.
            Dim ReflectionObj As System.Reflection.MethodBase = System.Reflection.MethodInfo.GetCurrentMethod()
            _genFun.AddToLogFile("Method : " & ReflectionObj.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

#End Region
#End Region

End Class
