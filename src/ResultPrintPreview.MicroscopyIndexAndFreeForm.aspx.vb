' Fills bracketed placeholders in HTML report templates for microscopy and free-form lab results,
' and renders a result index as a PDF written straight to the HTTP response. DrawMicroScopyTest
' and DrawFreeFormResult take the template text by reference, load rows through LabResultBLL, and
' replace tokens such as [TestGroup], [Result] and [LabTechnician] in place. Technician signatures
' are embedded as base64 PNG data URIs and kept only when the user's menu data has a SIGNATURE
' entry. PrintIndex fills ResultIndex.html and passes it through iTextSharp's XMLWorker into an A4
' document on Response.OutputStream. Each method logs exceptions through _genFun.AddToLogFile and
' does not rethrow them, so a failure part way leaves the template only partly filled.
#Region "Namespaces"
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports System.Data.SqlClient
Imports System.Web.Security
Imports iTextSharp.tool.xml
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.html
Imports iTextSharp.tool.xml.parser
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.pipeline.end
Imports iTextSharp.tool.xml.pipeline.html
Imports Cylaza.Mediware.CAS.Domain.LabResultBLL
Imports SautinSoft.RtfToHtml
#End Region

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    'Object for the class GenFunction which contains all functions

#Region "MicroScopy"
    ''' <summary>
    ''' Each result row repeats the report header fields and adds one antibiotic, so the header is
    ''' read from the first distinct row and the antibiotic table gets every row. The first query
    ''' runs outside the Try, so its exceptions reach the caller. When it returns no rows, _FileData
    ''' is left unchanged and every placeholder stays in place.
    ''' </summary>
    Private Sub DrawMicroScopyTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim GetAntiBioticData As DataTable
        Dim dtMicroscopyForAntiBiotic As DataTable

        Dim vQuery = ""

        GetAntiBioticData = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetMicroscopyResultForPrint(bmcslno, bmccnt, mastpdcode, pdcode)
        dtMicroscopyForAntiBiotic = New DataTable

        Try
            If Not IsNothing(GetAntiBioticData) AndAlso GetAntiBioticData.Rows.Count > 0 Then


                Dim dvAntibotic As DataView = New DataView(GetAntiBioticData)
                ' Gives one row per distinct LT_CODE, so a technician named on several antibiotic
                ' rows is signed only once in the loop further down.
                dtMicroscopyForAntiBiotic = dvAntibotic.ToTable(True, "LT_CODE")

                Dim dvICD As DataView = New DataView(GetAntiBioticData)
                ' Only row 0 of this distinct set is used, so if header columns differ between
                ' result rows, the other combinations are ignored.
                Dim dt As DataTable = dvICD.ToTable(True, "CLINICAL_DETL", "SMC_DESC", "PDC_DESC", "MRC_REPORT", "MRC_OPINION", "MRD_COLLDATE", "TIMEDATE", "MRC_PRELIMINARY", "MRC_DIAGNOSIS", "TESTGROUPNAME", "MRC_SITE", "TSC_CHECKED", "TSC_PRINTED")
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then

                    With dt

                        ' The suffix is chosen in this order: TSC_CHECKED "P" gives provisional,
                        ' "N" gives unverified, and otherwise TSC_PRINTED "Y" with PrintStat "D"
                        ' and ShowDuplicate set to 1 gives duplicate. For example, with checked
                        ' "Y", printed "Y", PrintStat "D" and ShowDuplicate "1", the token becomes
                        ' the group name followed by "(DUPLICATE)". A null group name clears the
                        ' token whatever the status.
                        If Not IsDBNull(.Rows(0)("TESTGROUPNAME")) Then

                            If .Rows(0)("TSC_CHECKED") = "P" Then
                                _FileData = _FileData.Replace("[TestGroup]", .Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)")
                            ElseIf .Rows(0)("TSC_CHECKED") = "N" Then
                                _FileData = _FileData.Replace("[TestGroup]", .Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)")
                            ElseIf .Rows(0)("TSC_PRINTED") = "Y" Then
                                If PrintStat = "D" Then
                                    Dim ShowDuplicate As Integer = 0
                                    ' The appSettings string is implicitly converted to Integer. A
                                    ' missing key converts to 0. A non-numeric value throws into
                                    ' the Catch, which leaves all later tokens unreplaced.
                                    ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                                    If IsNothing(ShowDuplicate) Then
                                        ShowDuplicate = 0
                                    End If
                                    If ShowDuplicate = 1 Then
                                        _FileData = _FileData.Replace("[TestGroup]", .Rows(0)("TESTGROUPNAME") & "(DUPLICATE)")
                                    Else
                                        _FileData = _FileData.Replace("[TestGroup]", .Rows(0)("TESTGROUPNAME"))
                                    End If
                                Else
                                    _FileData = _FileData.Replace("[TestGroup]", .Rows(0)("TESTGROUPNAME"))
                                End If
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", .Rows(0)("TESTGROUPNAME"))
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", "")
                        End If

                        'ClinicalDiagnosis
                        If Not IsDBNull(.Rows(0)("CLINICAL_DETL")) Then
                            ' Plain text fields are HTML-encoded, so characters such as < or & in
                            ' stored text print literally instead of being read as markup.
                            _FileData = _FileData.Replace("[ClinicalDiagnosis]", HttpUtility.HtmlEncode(.Rows(0)("CLINICAL_DETL").ToString))
                        Else
                            _FileData = _FileData.Replace("[ClinicalDiagnosis]", "")
                        End If

                        'ProvisionalDiagnosis
                        If Not IsDBNull(.Rows(0)("MRC_DIAGNOSIS")) Then
                            _FileData = _FileData.Replace("[ProvisionalDiagnosis]", HttpUtility.HtmlEncode(.Rows(0)("MRC_DIAGNOSIS").ToString))
                        Else
                            _FileData = _FileData.Replace("[ProvisionalDiagnosis]", "")
                        End If

                        'Specimen
                        If Not IsDBNull(.Rows(0)("SMC_DESC")) Then
                            _FileData = _FileData.Replace("[Specimen]", HttpUtility.HtmlEncode(.Rows(0)("SMC_DESC").ToString))
                        Else
                            _FileData = _FileData.Replace("[Specimen]", "")
                        End If

                        'CollectionDate
                        If Not IsDBNull(.Rows(0)("MRD_COLLDATE")) Then
                            ' Dates go through _genFun.GetDateString with a 12-hour format, such
                            ' as 05/03/2024 02:30 PM.
                            _FileData = _FileData.Replace("[CollectionDate]", _genFun.GetDateString(.Rows(0)("MRD_COLLDATE"), "dd/MM/yyyy hh:mm tt"))
                        Else
                            _FileData = _FileData.Replace("[CollectionDate]", "")
                        End If

                        'Site
                        If Not IsDBNull(.Rows(0)("MRC_SITE")) Then
                            _FileData = _FileData.Replace("[Site]", HttpUtility.HtmlEncode(.Rows(0)("MRC_SITE").ToString))
                        Else
                            _FileData = _FileData.Replace("[Site]", "")
                        End If

                        'Test
                        If Not IsDBNull(.Rows(0)("PDC_DESC")) Then
                            _FileData = _FileData.Replace("[Test]", HttpUtility.HtmlEncode(.Rows(0)("PDC_DESC").ToString))
                        Else
                            _FileData = _FileData.Replace("[Test]", "")
                        End If

                        'PreliminaryReport
                        If Not IsDBNull(.Rows(0)("MRC_PRELIMINARY")) Then
                            ' The preliminary, final and opinion fields are inserted without
                            ' encoding, so any markup stored in them is rendered as HTML in the
                            ' report.
                            _FileData = _FileData.Replace("[PreliminaryReport]", .Rows(0)("MRC_PRELIMINARY"))
                        Else
                            _FileData = _FileData.Replace("[PreliminaryReport]", "")
                        End If


                        'DateTime
                        If Not IsDBNull(.Rows(0)("TIMEDATE")) Then
                            _FileData = _FileData.Replace("[DateTime]", _genFun.GetDateString(.Rows(0)("TIMEDATE"), "dd/MM/yyyy hh:mm tt"))
                        Else
                            _FileData = _FileData.Replace("[DateTime]", "")
                        End If

                        'FinalReport
                        If Not IsDBNull(.Rows(0)("MRC_REPORT")) Then
                            _FileData = _FileData.Replace("[FinalReport]", .Rows(0)("MRC_REPORT"))
                        Else
                            _FileData = _FileData.Replace("[FinalReport]", "")
                        End If

                        'Opinion
                        If Not IsDBNull(.Rows(0)("MRC_OPINION")) Then
                            _FileData = _FileData.Replace("[Opinion]", .Rows(0)("MRC_OPINION"))
                        Else
                            _FileData = _FileData.Replace("[Opinion]", "")
                        End If

                    End With

                    ' Each result row, not each distinct one, adds a three-cell table row of
                    ' description, dose and duration, inserted without encoding.
                    For i = 0 To GetAntiBioticData.Rows.Count - 1
                        vQuery = vQuery & "<tr>"
                        vQuery = vQuery & "<td>" & GetAntiBioticData.Rows(i)("ANC_DESC") & "</td>"
                        vQuery = vQuery & "<td>" & GetAntiBioticData.Rows(i)("DOZE") & "</td>"
                        vQuery = vQuery & "<td>" & GetAntiBioticData.Rows(i)("DURATION") & "</td>"
                        vQuery = vQuery & "</tr>"
                    Next
                End If


                ' This runs even when the header table is empty. In that case vQuery is still
                ' blank and [AntibioticsData] is cleared.
                _FileData = _FileData.Replace("[AntibioticsData]", vQuery.ToString)

                Dim dt1 As DataRow()
                Dim dtsig As DataTable
                Dim DoctorSign As DataTable
                Dim dtUserMenu As DataTable
                ' Signature images are matched by DO_CODE and technician details by LT_CODE, both
                ' using the same LT_CODE value. Both tables are fetched once per call, before the
                ' per-technician loop.
                dtsig = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("L"c)
                DoctorSign = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnician("", "")
                Dim imageUrl As String
                Dim LabTechSign As String = ""
                Dim LabTechQualification As String = ""
                Dim LabTechDesg As String = ""
                Dim LabTechnician As String = ""
                Dim LabTechNames As String = ""
                ' Each distinct technician appends an image and name to LabTechSign, a line break
                ' between one technician and the next, and the name to LabTechNames. Qualification
                ' and designation are overwritten on each pass, so with two technicians
                ' [LabTechQualification] and [LabTechDesig] show only the second one.
                For j = 0 To dtMicroscopyForAntiBiotic.Rows.Count - 1
                    If Not IsNothing(DoctorSign) Then
                        ' Picks the first technician row whose LT_CODE matches. A code with no
                        ' match adds nothing to the signature or name lists.
                        dt1 = DoctorSign.Select("[LT_CODE]='" & dtMicroscopyForAntiBiotic.Rows(j)("LT_CODE").ToString() & "'")
                        If Not IsNothing(dt1) AndAlso dt1.Count > 0 Then
                            LabTechnician = dt1(0)("LTC_DESC")
                            LabTechQualification = If(IsDBNull(dt1(0)("LTC_QUALIFICATION")), "", dt1(0)("LTC_QUALIFICATION").ToString())
                            LabTechDesg = If(IsDBNull(dt1(0)("LTC_DESG")), "", dt1(0)("LTC_DESG").ToString())
                            If LabTechNames <> "" Then
                                LabTechSign &= " <br/>"
                                LabTechNames &= " <br/>"
                            End If
                            If Not IsNothing(dtsig) AndAlso dtsig.Rows.Count > 0 Then
                                dt1 = dtsig.Select("[DO_CODE]='" & dtMicroscopyForAntiBiotic.Rows(j)("LT_CODE").ToString() & "'")
                                If Not IsNothing(dt1) AndAlso dt1.Count > 0 Then
                                    Dim imageBytes As Byte() = dt1(0)("SIG")
                                    Dim ms1 As New MemoryStream(imageBytes)
                                    ' A data URI embeds the image inside the HTML, so the rendered
                                    ' report does not depend on a separate image file.
                                    imageUrl = "data:image/png;base64," & Convert.ToBase64String(ms1.ToArray(), 0, ms1.ToArray().Length)
                                    LabTechSign = LabTechSign & "<img src='" & imageUrl & "' height='50' /> <br/>"
                                End If
                            End If
                            LabTechSign &= "" & LabTechnician & ""
                            LabTechNames &= LabTechnician
                        End If
                    End If
                Next
                ' Signature images appear only when the current user's menu data holds a SIGNATURE
                ' entry. Without it, or when the menu table is missing or empty, every technician's
                ' name is printed and all images are dropped.
                dtUserMenu = New Cylaza.Mediware.CAS.Domain.MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtUserMenu) Then
                    If dtUserMenu.Rows.Count > 0 Then
                        Dim intdataexists As Integer = 0
                        intdataexists = dtUserMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If intdataexists > 0 Then
                        Else
                            LabTechSign = LabTechNames
                        End If
                    Else
                        LabTechSign = LabTechNames
                    End If
                Else
                    LabTechSign = LabTechNames
                End If
                ' The three technician tokens are replaced even when blank, so no raw placeholder
                ' reaches the printed page.
                _FileData = _FileData.Replace("[LabTechnician]", LabTechSign.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", LabTechQualification.ToString())
                _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesg.ToString())
            End If


        Catch ex As Exception
            ' The log entry records the method name and the request's raw URL. The exception is
            ' not rethrown, so the caller carries on with whatever has already been substituted.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' DtData must have the columns FromDate, ToDate, BmNo, BillDate, Ptno and Name. The PDF is
    ''' written directly to the response and the request is ended, so nothing else should be written
    ''' to the response after this call.
    ''' </summary>
    Private Sub PrintIndex(DtData As DataTable)
        Try
            Dim Finalstring As String
            Dim ltDestPath As New Literal

            ' A4 page with 30-point side margins, a 10-point top margin and a 70-point bottom
            ' margin. The PDFFooter page event is attached to the writer next.
            Dim Doc As New Document(iTextSharp.text.PageSize.A4, 30.0F, 30.0F, 10.0F, 70.0F)
            ' The writer is bound to Response.OutputStream before parsing, so the document bytes
            ' go out on the response stream rather than into a file.
            Dim instance As pdf.PdfWriter = pdf.PdfWriter.GetInstance(Doc, Response.OutputStream)
            instance.PageEvent = New PDFFooter("T")

            Dim ModuleName As String
            Dim objStreamReader As StreamReader
            Finalstring = ""
            ModuleName = Server.MapPath("~") + "/LabResult/html/"
            Dim objFileTemplate As New FileInfo(ModuleName + "ResultIndex.html")
            objStreamReader = objFileTemplate.OpenText()
            ' The template text is HTML-decoded after reading, so entity-encoded markup in the
            ' file becomes real tags before it is parsed.
            Finalstring = Server.HtmlDecode(objStreamReader.ReadToEnd())
            objStreamReader.Close()

            Dim dv As DataView = New DataView(DtData)
            ' Only the first distinct date pair fills the header. With an empty DtData, [FromDate]
            ' and [ToDate] stay in the output.
            Dim dt As DataTable = dv.ToTable(True, "FromDate", "ToDate")

            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                Finalstring = Finalstring.Replace("[FromDate]", dt.Rows(0)("FromDate"))
                Finalstring = Finalstring.Replace("[ToDate]", dt.Rows(0)("ToDate"))
            End If


            Dim TestVarQuery = ""
            For i = 0 To DtData.Rows.Count - 1
                TestVarQuery = TestVarQuery & "<tr>"
                ' The serial column counts from 1, so the third input row shows 3.
                TestVarQuery = TestVarQuery + "<td>" & i + 1 & "</td>"
                TestVarQuery += "<td>" & DtData.Rows(i)("BmNo") & "</td>"
                TestVarQuery += "<td>" & _genFun.GetDateString(DtData.Rows(i)("BillDate"), "dd/MM/yyyy") & "</td>"
                TestVarQuery += "<td>" & DtData.Rows(i)("Ptno") & "</td>"
                TestVarQuery += "<td>" & DtData.Rows(i)("Name") & "</td>"
                ' The image source is the physical path from MapPath, not a site URL. Every row
                ' gets the same unchecked box image.
                Dim strFileName As String = HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/unchecked.png"
                TestVarQuery = TestVarQuery + "<td align='center'><img src='" & strFileName & "' /></td>"
                ' The last cell is left as a non-breaking space, so the column stays blank in the
                ' printed index.
                TestVarQuery += "<td>&nbsp;</td>"


                TestVarQuery += "</tr>"
            Next
            Finalstring = Finalstring.Replace("[IndexData]", TestVarQuery.ToString)

            ltDestPath.Text = Finalstring.ToString()

            Dim stringWrite = New StringWriter()
            Dim htmlWrite = New HtmlTextWriter(stringWrite)
            ' Rendering the Literal writes its text unchanged into stringWrite, and that string is
            ' what the parser reads below.
            ltDestPath.RenderControl(htmlWrite)

            Dim cssResolver = New StyleAttrCSSResolver()
            ' The styles from CommonStyles.css are registered with the resolver, so they are
            ' applied to the parsed tags.
            Dim css = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") + "/LabResult/css/CommonStyles.css", FileMode.Open))
            cssResolver.AddCss(css)

            ' The document must be open before parsing, because the pipeline writes its elements
            ' into it as each tag is processed.
            Doc.Open()
            Dim htmlcontext = New iTextSharp.tool.xml.pipeline.html.HtmlPipelineContext(Nothing)
            htmlcontext.SetTagFactory(Tags.GetHtmlTagProcessorFactory())

            ' Parsed tags pass through CSS resolution first, then HTML tag processing, and finally
            ' the PDF writer that targets Doc.
            Dim pipeline = New CssResolverPipeline(cssResolver, New HtmlPipeline(htmlcontext, New PdfWriterPipeline(Doc, instance)))

            Dim worker = New XMLWorker(pipeline, True)

            Dim parser = New iTextSharp.tool.xml.parser.XMLParser(True, worker)
            parser.Parse(New StringReader(stringWrite.ToString()))
            ' Flush pushes out any buffered content, and Doc.Close afterwards completes the PDF on
            ' the response stream.
            parser.Flush()

            Doc.Close()

            ' The file name carries a timestamp down to the second, for example
            ' LabResultIndex_05_03_24_14_30_15.pdf.
            Dim strFileName1 As String = "LabResultIndex_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" + strFileName1)
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            ' Ending the response stops the page, so no page markup follows the PDF bytes.
            Response.End()

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Sub

#Region "FreeForm Result"

    ''' <summary>
    ''' Reads a free-form result through a FreeFormDTO built from the trimmed keys with Fprint set
    ''' to 'P'. Only the first returned row is used for the group status, result text, test name and
    ''' technician.
    ''' </summary>
    Private Sub DrawFreeFormResult(ByVal Bmc_Slno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim labbll As New Cylaza.Mediware.CAS.Domain.LabResultBLL()
        Dim dtResult As DataTable
        Dim freeFormRequest As New Cylaza.Mediware.CAS.Core.FreeFormDTO

        Try

            freeFormRequest.BMC_CNT = bmccnt.Trim
            freeFormRequest.BMC_SLNO = Bmc_Slno.Trim
            freeFormRequest.PD_CODE = pdcode.Trim
            freeFormRequest.Fprint = "P"c
            dtResult = labbll.GetFreeFormResult(freeFormRequest)

            If dtResult.Rows.Count > 0 Then
                Dim testGroupName = ""
                If IsDBNull(dtResult.Rows(0)("TESTGROUPNAME")) Then
                    testGroupName = ""
                Else
                    testGroupName = dtResult.Rows(0)("TESTGROUPNAME")
                End If

                Dim testGroupstatus As String = ""
                ' Uses the same status order as the microscopy report: provisional, then
                ' unverified, then duplicate when printed with PrintStat "D" and ShowDuplicate 1.
                ' Any other case uses the plain group name.
                If dtResult.Rows(0)("TSC_CHECKED") = "P" Then
                    testGroupstatus = dtResult.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf dtResult.Rows(0)("TSC_CHECKED") = "N" Then
                    testGroupstatus = dtResult.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)"
                ElseIf dtResult.Rows(0)("TSC_PRINTED") = "Y" Then
                    If PrintStat = "D" Then
                        Dim ShowDuplicate As Integer = 0
                        ' As above, the setting is implicitly converted to Integer. A non-numeric
                        ' value is caught, and the remaining tokens are left unreplaced.
                        ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(ShowDuplicate) Then
                            ShowDuplicate = 0
                        End If
                        If ShowDuplicate = 1 Then
                            testGroupstatus = dtResult.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            testGroupstatus = dtResult.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        testGroupstatus = dtResult.Rows(0)("TESTGROUPNAME")
                    End If

                Else
                    testGroupstatus = dtResult.Rows(0)("TESTGROUPNAME")

                End If


                _FileData = _FileData.Replace("[TestGroup]", testGroupstatus)

                Dim Result = ""
                If IsDBNull(dtResult.Rows(0)("RPC_DETAILS1")) Then
                    Result = ""
                Else
                    ' Spaces become &nbsp; so the report keeps its spacing, and double-escaped
                    ' &amp;lt;/&amp;gt; go back to &lt;/&gt;. For example "a  b<br />" becomes
                    ' "a&nbsp;&nbsp;b<br&nbsp;/>", so the next line must run after this one to
                    ' restore the line break tag.
                    Result = dtResult.Rows(0)("RPC_DETAILS1").ToString().Replace(" ", "&nbsp;").Replace("&amp;lt;", "&lt;").Replace("&amp;gt;", "&gt;")
                    Result = Result.Replace("<br&nbsp;/>", "<br />")
                End If

                _FileData = _FileData.Replace("[Result]", Result)


                ' PDC_DESC is inserted without encoding, and the replacement happens even when
                ' [TestName] is absent from the template.
                _FileData = _FileData.Replace("[TestName]", dtResult.Rows(0)("PDC_DESC"))

                Dim dt1 As DataRow()
                Dim dtsig As DataTable
                Dim DoctorSign As DataTable
                Dim dtUserMenu As DataTable
                dtsig = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("L"c)
                DoctorSign = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnician("", "")
                Dim imageUrl As String
                Dim LabTechSign As String = ""
                Dim LabTechDesg As String = ""
                Dim LabTechQualification As String = ""
                Dim LabTechnician As String = ""
                ' Only one technician is used here, taken from row 0's LT_CODE. Qualification,
                ' designation and signature all come from that one match.
                If Not IsNothing(dtsig) Then

                    dt1 = DoctorSign.Select("[LT_CODE]='" & dtResult.Rows(0)("LT_CODE").ToString() & "'")
                    If Not IsNothing(dt1) AndAlso dt1.Count > 0 Then
                        LabTechnician = dt1(0)("LTC_DESC")
                        LabTechQualification = If(IsDBNull(dt1(0)("LTC_QUALIFICATION")), "", dt1(0)("LTC_QUALIFICATION").ToString())
                        LabTechDesg = If(IsDBNull(dt1(0)("LTC_DESG")), "", dt1(0)("LTC_DESG").ToString())

                        If Not IsNothing(dtsig) AndAlso dtsig.Rows.Count > 0 Then
                            dt1 = dtsig.Select("[DO_CODE]='" & dtResult.Rows(0)("LT_CODE").ToString() & "'")
                            If Not IsNothing(dt1) AndAlso dt1.Count > 0 Then
                                Dim imageBytes As Byte() = dt1(0)("SIG")
                                Dim ms1 As New MemoryStream(imageBytes)
                                imageUrl = "data:image/png;base64," & Convert.ToBase64String(ms1.ToArray(), 0, ms1.ToArray().Length)
                                ' The signature image is placed above the technician's name. Both
                                ' are kept only if the SIGNATURE menu check below passes.
                                LabTechSign = LabTechSign & "<img src='" & imageUrl & "'  height='50' /> <br/>"
                            End If
                        End If
                        LabTechSign &= "" & LabTechnician & ""
                    End If
                End If
                ' The same SIGNATURE menu check as the microscopy report applies. Without it, or
                ' when the menu table is missing or empty, only the technician's name is printed.
                dtUserMenu = New Cylaza.Mediware.CAS.Domain.MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtUserMenu) Then
                    If dtUserMenu.Rows.Count > 0 Then
                        Dim intdataexists As Integer = 0
                        intdataexists = dtUserMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If intdataexists > 0 Then
                        Else
                            LabTechSign = LabTechnician
                        End If
                    Else
                        LabTechSign = LabTechnician
                    End If
                Else
                    LabTechSign = LabTechnician
                End If
                _FileData = _FileData.Replace("[LabTechnician]", LabTechSign.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", LabTechQualification.ToString())
                _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesg.ToString())
            Else
                ' With no result rows, only these four tokens are cleared. [LabTechQualification]
                ' and [LabTechDesig] remain in the template.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[Result]", "")
                _FileData = _FileData.Replace("[TestName]", "")
                _FileData = _FileData.Replace("[LabTechnician]", "")
            End If

        Catch ex As Exception
            ' Logged with the method name and raw URL and not rethrown, so the caller receives
            ' _FileData as far as it was filled.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub


#End Region

End Class
