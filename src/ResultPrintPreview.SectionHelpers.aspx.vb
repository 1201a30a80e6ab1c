Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' "Y" groups the report sections by page group (PGCODE). PrintMethod sets it from the lab
    ''' parameters, PrintMail and PrintMethodforCombined from GetPageBreakParam.
    ''' </summary>
    Dim Pagebrk As String
    ''' <summary>
    ''' The request's interprtn ("Y" when absent). Only "Y" prints interpretations.
    ''' </summary>
    Dim showIntprtn As String

#Region "Patient Information"
    ''' <summary>
    ''' Fills the patient header of one section in _FileData, as the combined print fills its own
    ''' (the bill's row of the "PrintData" table gives the counts and sub-codes of the lookup).
    ''' </summary>
    Private Sub PatientInformation(ByVal bmcslno As String, ByVal smcSlno As String, ByRef _FileData As String, ByVal pdcodesub As String)
        PatientInformationCombined(bmcslno, _FileData)
    End Sub
#End Region

#Region "Normal Value Result"
    ''' <summary>
    ''' Fills [LabresultData] of the normal-value template (REPTYPE N, X, I) with the result table
    ''' of DrawImmunologyTest. That table carries a test's interpretation when the ShowInterpretation
    ''' parameter (DrawImmunologyTest reads the lab's parameters itself), the request's interprtn and
    ''' the test's PDC_INTERPRETATIONSTATUS say so; a test that interpretations lists with an
    ''' IntrPrtnStatus other than "Y" loses that row here. interpretations is Nothing for the mail.
    ''' </summary>
    Private Sub DrawTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, ByRef _FileData As String, ByVal interpretations As List(Of InterpretationList), ByVal parameters As LABParameterSettingDTO)
        Try
            Dim LabResult As String = DrawImmunologyTest(bmcslno, bmccnt, pdcode, pdcodesub)
            If Not IsNothing(interpretations) Then
                For Each test As InterpretationList In interpretations
                    If test.IntrPrtnStatus <> "Y" Then
                        Dim dtInterpretation As DataTable = New LabResultBLL().GetInterPretation(test.BmcSlno, test.BmcCnt, test.MainTestName, test.TestName, "N", "Y", "N")
                        If dtInterpretation.Rows.Count > 0 Then
                            ' The row as DrawImmunologyTest appends it (AppendLine ends each line with
                            ' Environment.NewLine).
                            LabResult = LabResult.Replace("<tr>" & Environment.NewLine & "<td colspan='4'>" & dtInterpretation.Rows(0)("interepretation").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>" & Environment.NewLine & "</tr>" & Environment.NewLine, "")
                        End If
                    End If
                Next
            End If
            _FileData = _FileData.Replace("[LabresultData]", LabResult)
            ' The first remark of the section's procedures, as the mail and combined prints fill it.
            Dim Remarks As DataRow() = New DataView(New LabResultBLL().GetResult(bmcslno, bmccnt, pdcode, pdcodesub, "N")).ToTable(True, "PDC_RESULTREMARK").Select("", "PDC_RESULTREMARK ASC")
            _FileData = _FileData.Replace("[Remarks:]", If(Remarks.Count > 0, "Remarks:", "")).Replace("[ProcedureRemarks]", If(Remarks.Count > 0, Remarks(0)("PDC_RESULTREMARK").ToString, ""))
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The combined form of DrawTest: fills the normal-value section and puts it into [Result] of
    ''' _FileDataCombined. bmcslno may be a quoted list of bills.
    ''' </summary>
    Private Sub DrawNormalValueResultforCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        DrawTest(bmcslno, bmccnt, pdcode, pdcodesub, _FileData, Nothing, Nothing)
        _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData)
    End Sub
#End Region

#Region "Authorized Data"
    ''' <summary>
    ''' Fills the block of the doctor who authorised the result ([AuthSignature], [AuthorizedBy],
    ''' [AuthorizeQualification], [AuthorizeDesignation]) through DrawApprovedDoctorBasedOnUser for
    ''' the section's sub-codes (which also fills its approval tokens where a template still has
    ''' them), then blanks the block when no such doctor is found.
    ''' </summary>
    Private Sub DrawAuthorizedData(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, ByRef _FileData As String)
        Try
            DrawApprovedDoctorBasedOnUser(_FileData, bmcslno, pdcodesub)
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        _FileData = _FileData.Replace("[AuthSignature]", "")
        _FileData = _FileData.Replace("[AuthorizedBy]", "")
        _FileData = _FileData.Replace("[AuthorizeQualification]", "")
        _FileData = _FileData.Replace("[AuthorizeDesignation]", "")
    End Sub
#End Region

#Region "Single Report Forms"
    ''' <summary>
    ''' The single-report form of DrawUrineMicroResultCombined: fills _FileData only.
    ''' </summary>
    Private Sub DrawUrineMicroResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim _FileDataCombined As String = ""
        DrawUrineMicroResultCombined(bmcslno, bmccnt, pdcode, _FileData, _FileDataCombined)
    End Sub

    ''' <summary>
    ''' The single-report form of DrawTypeRHTestCombined: fills _FileData only.
    ''' </summary>
    Private Sub DrawTypeRHTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim _FileDataCombined As String = ""
        DrawTypeRHTestCombined(bmcslno, bmccnt, pdcode, _FileData, _FileDataCombined)
    End Sub

    ''' <summary>
    ''' The combined form of DrawMicroScopyTest: fills the microscopy section and puts it into
    ''' [Result] of _FileDataCombined.
    ''' </summary>
    Private Sub DrawMicroScopyTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        DrawMicroScopyTest(bmcslno, bmccnt, mastpdcode, pdcode, _FileData)
        _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData)
    End Sub
#End Region

#Region "Addendum"
    ''' <summary>
    ''' Fills [AddendumEntry] with the date and time of the last addendum entry (HPD_ADDENDUMDATE) of
    ''' the lines, or with "" when they have none. The callers call it only when Tsc_Addendumentered is not "N" and pass
    ''' the lists without quotes.
    ''' </summary>
    Private Sub DrawAddendumData(ByRef FileData As String, ByVal BmcSlno As String, ByVal Bmccnt As String, ByVal MastPdCode As String, ByVal pd_Code As String)
        Dim AddendumEntry As String = ""
        Try
            Dim dt As DataTable = New LabResultBLL().GetHistoPathologyResult(BmcSlno.Trim, pd_Code.Trim, Bmccnt, "P")
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("HPD_ADDENDUMDATE")) Then
                AddendumEntry = "Addendum entered on " & _genFun.GetDateString(dt.Rows(0)("HPD_ADDENDUMDATE"), "dd/MM/yyyy hh:mm tt")
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        FileData = FileData.Replace("[AddendumEntry]", AddendumEntry)
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' The hospital name and address of PDFFooter, for the page's own templates.
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String) As Boolean
        Return PDFFooter.HospitalInformationIncReport(_FileData)
    End Function

    ''' <summary>
    ''' True when the PDF library can read the bytes as an image.
    ''' </summary>
    Private Function IsValidImage(ByVal bytes As Byte()) As Boolean
        Try
            iTextSharp.text.Image.GetInstance(bytes)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns RTF into HTML (RtfPipe) in the shape the callers cut: a "&lt;style type" block
    ''' followed by the text between a bare "&lt;body&gt;" and "&lt;/body&gt;". The two flags are not
    ''' read; the callers pass False for both.
    ''' </summary>
    Private Function ConvertRtfToHtml(ByVal rtf As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As String
        Return "<style type=""text/css""></style><body>" & RtfPipe.Rtf.ToHtml(rtf) & "</body>"
    End Function
#End Region

End Class
