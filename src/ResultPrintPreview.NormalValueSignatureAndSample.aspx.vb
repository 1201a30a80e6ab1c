' Builds lab sample-collection printouts as PDFs written straight into the HTTP response, and
' fills the lab technician signature placeholders of result templates. PrintSample reads the
' SamplePrint.html template and passes the text to PatientInformationForSample and then to
' DrawSample or DrawSamplewithsubprocedures, each of which replaces bracketed placeholders in
' place. It then runs the HTML through an iTextSharp XMLWorker pipeline, with a CSS resolver and a
' custom img processor, into the PDF writer. An app setting chooses between one document built
' from all rows and one pass per PG_CODE group. The template string passed by reference is the
' shared state, so each helper only has an effect while its placeholders are still in the text.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports iTextSharp.tool
Imports iTextSharp.tool.xml
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.html
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.pipeline.end
Imports System.Data.SqlClient
Imports iTextSharp.tool.xml.pipeline.html
Imports iTextSharp.tool.xml.parser
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QRCoder
Imports System.Configuration

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region "Local Variables"


#End Region

#Region "App Code"

    ''' <summary>
    ''' Finds who signed the result rows of one bill and procedure, and writes their signature
    ''' images, name, qualification, designation and registration number into the template.
    ''' sCheckedUserMachineResult defaults to "N", so unless a caller passes "Y", every row is
    ''' looked up by LT_CODE with type "L".
    ''' </summary>
    Private Sub DrawSignatureForNormalValue(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, Optional ByVal sCheckedUserMachineResult As String = "N")
        Dim _dt As New DataTable
        Dim _dtResult As DataTable = New LabResultBLL().GetResult(Bmcslno, bmccnt, mastpdcode, pdcode, "N")

        If Not IsNothing(_dtResult) Then
            If _dtResult.Rows.Count > 0 Then
                Dim dv As New DataView(_dtResult)
                ' The distinct projection over LT_CODE, TSC_MACHINERESULT and TSC_CHEKUSCODE
                ' handles each signer combination once. When there are no result rows, _dt stays
                ' empty, the loop does not run, and every placeholder is replaced with an empty
                ' string.
                _dt = dv.ToTable(True, "LT_CODE", "TSC_MACHINERESULT", "TSC_CHEKUSCODE")
            End If
        End If

        Dim _Signature As String = ""

        Dim _User As String = ""
        Dim Desig As String = ""
        Dim RegNo As String = ""
        Dim _bytes As Byte()
        Dim _LabFirst As New LabResultBLL
        Dim _dtUsers As New DataTable
        Dim _Qualification As String = ""


        ' _Signature accumulates across rows, so several signers stack in one block. _User,
        ' _Qualification, Desig and RegNo are overwritten instead, so they end up holding the last
        ' row that returned user details.
        For i = 0 To _dt.Rows.Count - 1
            ' When a row's machine-result flag is "J" or "Y" and the caller opted in, the checking
            ' user (TSC_CHEKUSCODE, type "U") is looked up instead of the lab technician.
            If ((_dt.Rows(i)("TSC_MACHINERESULT").ToString() = "J") Or (_dt.Rows(i)("TSC_MACHINERESULT").ToString() = "Y")) And _
sCheckedUserMachineResult = "Y" Then
                ' Single quotes are doubled before the code is passed on, which matches SQL
                ' string-literal escaping.
                _dtUsers = _LabFirst.GetDetailsOfUsers(_dt.Rows(i)("TSC_CHEKUSCODE").ToString().Replace("'", "''"), "U") 'Check By
                ' With no user details row, the verified username becomes a plain-text signature.
                ' This replaces whatever earlier rows had accumulated, and the details block below
                ' is skipped because _dtUsers has no rows.
                If _dtUsers.Rows.Count = 0 Then
                    _User = _LabFirst.GetResultVerifiedUsername(_dt.Rows(i)("TSC_CHEKUSCODE").ToString()) 'Check By
                    _Signature = _User
                End If

            Else
                _dtUsers = _LabFirst.GetDetailsOfUsers(_dt.Rows(i)("LT_CODE").ToString().Replace("'", "''"), "L")
            End If

            If Not IsNothing(_dtUsers) Then
                If _dtUsers.Rows.Count > 0 Then
                    _User = If(Not IsDBNull(_dtUsers.Rows(0)("LTC_DESC")), _dtUsers.Rows(0)("LTC_DESC").ToString(), "")
                    _Qualification = If(IsDBNull(_dtUsers.Rows(0)("LTC_QUALIFICATION")), "", _dtUsers.Rows(0)("LTC_QUALIFICATION").ToString())
                    Desig = If(IsDBNull(_dtUsers.Rows(0)("LTC_DESG")), "", _dtUsers.Rows(0)("LTC_DESG").ToString())
                    RegNo = If(IsDBNull(_dtUsers.Rows(0)("LTC_REGNO")), "", _dtUsers.Rows(0)("LTC_REGNO").ToString())
                    ' The SIG bytes are embedded only when they are non-null, non-empty and
                    ' accepted by IsValidImage. They go in as a base64 data URI labelled png, 90
                    ' pixels wide, with a line break so the name prints under the image.
                    If Not IsDBNull(_dtUsers.Rows(0)("SIG")) Then
                        _bytes = _dtUsers.Rows(0)("SIG")
                        If _bytes.Length > 0 Then
                            If IsValidImage(_bytes) Then
                                Dim ms As New MemoryStream(_bytes)
                                Dim base64String As String = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                _Signature = _Signature + "<img src='" + base64String + "' width='90' /> <br/>"
                            End If
                        End If
                    End If
                    ' The trailing space keeps the names of consecutive signers apart in the
                    ' accumulated text.
                    If _User <> "" Then _User = _User & " "
                    _Signature = _Signature + "" + _User + ""
                End If
            End If
        Next
        ' A session user with zero or fewer SIGNATURE rights under "LR"/"S" gets no images. For
        ' example, a count of 0 turns _Signature into just the last _User name with its trailing
        ' space.
        Dim signatureRightCount As Integer = New LabResultBLL().GetUserRightsCount(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "SIGNATURE")
        If Not IsNothing(signatureRightCount) Then
            If signatureRightCount <= 0 Then
                _Signature = _User
            End If
        Else
            _Signature = _User
        End If
        ' Replace is a no-op when the template lacks a placeholder, so templates without a
        ' signature section pass through unchanged.
        _FileData = _FileData.Replace("[LabTechnician]", _Signature.ToString())
        _FileData = _FileData.Replace("[LabTechQualification]", _Qualification.ToString())
        _FileData = _FileData.Replace("[LabTechDesig]", Desig.ToString())
        _FileData = _FileData.Replace("[LabTechLicNo]", RegNo.ToString())
    End Sub

    ''' <summary>
    ''' Renders the sample print as a PDF into Response.OutputStream on A4, with margins of 30 left
    ''' and right, 10 top and 70 bottom, leaving room for the PDFFooter page event. Exceptions are
    ''' logged and not rethrown, so partly written output may remain in the response.
    ''' </summary>
    Private Sub PrintSample(ByVal DtData As DataTable, ByVal Billno As String, ByVal PrintStat As String)
        Try

            Dim pdfDoc As New Document(PageSize.A4, 30, 30, 10, 70)
            Dim writer As PdfWriter = PdfWriter.GetInstance(pdfDoc, Response.OutputStream)
            Dim pageEvent As Object

            Dim samplebackgroundprint As Integer = 0
            ' The setting string is converted to Integer; the value 1 selects the per-group mode
            ' with the latest sample number only.
            samplebackgroundprint = ConfigurationManager.AppSettings("sampleprintwithsubprocedures")
            If IsNothing(samplebackgroundprint) Then
                samplebackgroundprint = 0
            End If

            If samplebackgroundprint = 1 Then
                If Not IsNothing(DtData) Then
                    If DtData.Rows.Count > 0 Then
                        ' Keeps only the rows whose SMC_SLNO equals the column maximum. For
                        ' example, values 101, 101 and 102 leave only the 102 rows. The check on
                        ' Count stops CopyToDataTable from being called on an empty selection.
                        If DtData.Select("SMC_SLNO='" & DtData.Compute("MAX(SMC_SLNO)", "") & "'").Count > 0 Then
                            DtData = DtData.Select("SMC_SLNO='" & DtData.Compute("MAX(SMC_SLNO)", "") & "'").CopyToDataTable()
                        End If
                    End If
                End If
            End If

            Dim dv As New DataView(DtData)
            ' The distinct BMC_SLNO/PG_CODE pairs drive the per-group loop below, with one
            ' template pass per pair.
            Dim dtlabresult As DataTable = dv.ToTable(True, "BMC_SLNO", "PG_CODE")
            pdfDoc.AddAuthor("Cylaza Info Solutions")
            pdfDoc.AddCreationDate()
            pdfDoc.AddProducer()
            pdfDoc.AddHeader("Sample Print", "Sample")
            pdfDoc.AddSubject("Sample Print")
            pdfDoc.AddTitle("Sample Print")

            ' The footer event receives "F" in per-group mode and "T" otherwise.
            If samplebackgroundprint = 1 Then
                pageEvent = New PDFFooter("F")
            Else
                pageEvent = New PDFFooter("T")
            End If
            ' The page event is attached before the document is opened, so it also fires for the
            ' first page.
            writer.PageEvent = pageEvent

            If samplebackgroundprint = 1 Then
                ' Each iteration reloads a fresh copy of the template, so the placeholders
                ' consumed by the previous group are available again.
                For i = 0 To dtlabresult.Rows.Count - 1
                    Dim _FileData As String = ""
                    Dim div As New Literal()
                    Dim path = Server.MapPath("~") & "/LabResult/html/"
                    Dim htmlFile As New System.IO.FileInfo(path & "SamplePrint.html")
                    Dim objreader As StreamReader
                    objreader = htmlFile.OpenText()
                    _FileData = Server.HtmlDecode(objreader.ReadToEnd)
                    objreader.Close()

                    PatientInformationForSample(Billno, _FileData)

                    DrawSamplewithsubprocedures(DtData, _FileData, dtlabresult.Rows(i)("PG_CODE"))
                    div.Text = _FileData
                    ' The first iteration opens the document. Later ones call newPage on the
                    ' late-bound footer object so each group starts on its own page. The document
                    ' must be open before the parser writes into it.
                    If pdfDoc.IsOpen() Then pageEvent.newPage(pdfDoc) Else pdfDoc.Open()
                    ' Relative image paths are rewritten to physical paths under the site root, so
                    ' the image processor can load the files from disk.
                    div.Text = div.Text.Replace("../Img/", System.Web.HttpContext.Current.Server.MapPath("~") & "/LabResult/Img/")

                    ' Rendering a Literal emits its Text unchanged, so sw ends up holding the
                    ' filled template HTML.
                    Dim sw As New StringWriter()
                    Dim hw As New HtmlTextWriter(sw)
                    div.RenderControl(hw)
                    Dim cssResolver As New StyleAttrCSSResolver()
                    Dim css As Object
                    ' Print.css is used when it exists; otherwise the styles fall back to
                    ' CommonStyles.css.
                    If File.Exists(Server.MapPath("~") & "/LabResult/css/Print.css") Then
                        css = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/Print.css", FileMode.Open))
                    Else
                        css = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/CommonStyles.css", FileMode.Open))
                    End If

                    cssResolver.AddCss(css)
                    Dim htmlContext As New HtmlPipelineContext(Nothing)
                    htmlContext.SetTagFactory(Tags.GetHtmlTagProcessorFactory())
                    ' The standard factory's img handler is swapped for CustomImageTagProcessor.
                    ' The modified factory passed to SetTagFactory on the next line is the one the
                    ' context ends up using.
                    Dim tagProcessors As DefaultTagProcessorFactory = CType(Tags.GetHtmlTagProcessorFactory(), DefaultTagProcessorFactory)
                    tagProcessors.RemoveProcessor("img")
                    tagProcessors.AddProcessor("img", New CustomImageTagProcessor())
                    htmlContext.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(tagProcessors)

                    ' The chain resolves CSS first, then maps HTML tags to iTextSharp elements,
                    ' then writes those elements into pdfDoc through writer.
                    Dim pipeline = New CssResolverPipeline(cssResolver, New HtmlPipeline(htmlContext, New PdfWriterPipeline(pdfDoc, writer)))
                    Dim worker As New XMLWorker(pipeline, True)
                    Dim p As XMLParser = New XMLParser(True, worker)

                    p.Parse(New StringReader(sw.ToString()))
                    p.Flush()
                    ' PrintStat "Y" sets an open action that shows the print dialog when a viewer
                    ' opens the PDF. Setting it again on later iterations has the same effect.
                    If PrintStat = "Y" Then

                        Dim A As PdfAction = New PdfAction(PdfAction.PRINTDIALOG)

                        writer.SetOpenAction(A)

                    End If
                Next

                ' Closing the document finishes the PDF in the output stream. The file name uses
                ' the day_month_year_hour_minute_second timestamp pattern, which makes repeated
                ' prints distinguishable.
                pdfDoc.Close()
                Dim sFile As String = "LabResultSample_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"

                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" + sFile)
                Response.Cache.SetCacheability(HttpCacheability.NoCache)

                ' CompleteRequest skips the rest of the page pipeline, so no page markup is
                ' appended after the PDF bytes.
                HttpContext.Current.ApplicationInstance.CompleteRequest()
            Else
                ' Single-document mode puts all rows into one table through DrawSample and opens
                ' the document only just before parsing.
                Dim _SampleData As String = ""
                Dim div As New Literal()
                Dim path As String = Server.MapPath("~") & "/LabResult/html/"
                Dim htmlFile As New System.IO.FileInfo(path & "SamplePrint.html")
                Dim objreader As StreamReader
                objreader = htmlFile.OpenText()
                _SampleData = Server.HtmlDecode(objreader.ReadToEnd)
                objreader.Close()

                PatientInformationForSample(Billno, _SampleData)
                DrawSample(DtData, _SampleData)
                div.Text = _SampleData
                div.Text = div.Text.Replace("../Img/", System.Web.HttpContext.Current.Server.MapPath("~") & "/LabResult/Img/")

                Dim sw As New StringWriter()
                Dim hw As New HtmlTextWriter(sw)
                div.RenderControl(hw)
                Dim cssResolver As New StyleAttrCSSResolver()
                Dim css As Object
                If File.Exists(Server.MapPath("~") & "/LabResult/css/Print.css") Then
                    css = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/Print.css", FileMode.Open))
                Else
                    css = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/CommonStyles.css", FileMode.Open))
                End If

                cssResolver.AddCss(css)
                pdfDoc.Open()
                Dim htmlContext As New HtmlPipelineContext(Nothing)
                htmlContext.SetTagFactory(Tags.GetHtmlTagProcessorFactory())
                Dim tagProcessors As DefaultTagProcessorFactory = CType(Tags.GetHtmlTagProcessorFactory(), DefaultTagProcessorFactory)
                tagProcessors.RemoveProcessor("img")
                tagProcessors.AddProcessor("img", New CustomImageTagProcessor())
                htmlContext.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(tagProcessors)

                Dim pipeline = New CssResolverPipeline(cssResolver, New HtmlPipeline(htmlContext, New PdfWriterPipeline(pdfDoc, writer)))
                Dim worker As New XMLWorker(pipeline, True)
                Dim p As XMLParser = New XMLParser(True, worker)

                p.Parse(New StringReader(sw.ToString()))
                p.Flush()
                If PrintStat = "Y" Then

                    Dim A As PdfAction = New PdfAction(PdfAction.PRINTDIALOG)

                    writer.SetOpenAction(A)

                End If

                pdfDoc.Close()
                Dim sFile As String = "LabResultSample_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"

                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" + sFile)
                Response.Cache.SetCacheability(HttpCacheability.NoCache)

                HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            Dim _genFun As New GenFunction
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML sample table, grouped by test group, and replaces the [SampleData] and
    ''' [ReceivedBy] placeholders in the template.
    ''' </summary>
    Private Sub DrawSample(ByVal DtData As DataTable, ByRef _FileData As String)

        Dim dv As New DataView(DtData)
        Dim dtlabresult As DataTable = dv.ToTable(True, "BMC_SLNO", "PD_CODE", "SMC_TSCPDCODE")

        Dim _Bslno As String = ""
        Dim _pdcode As String = ""
        Dim _SampleCode As String = ""

        ' Builds quoted comma lists. For example, rows (B1,P1,S1) and (B1,P2,S2) give "'B1','B1'",
        ' "'P1','P2'" and "'S1','S2'". The trailing comma is trimmed below, and an empty DtData
        ' leaves all three strings empty.
        For Each roww As DataRow In dtlabresult.Rows
            _Bslno = _Bslno & "'" & roww("BMC_SLNO") & "',"
            _pdcode = _pdcode & "'" & roww("PD_CODE") & "',"
            _SampleCode = _SampleCode & "'" & roww("SMC_TSCPDCODE") & "',"
        Next
        Dim charsToTrim() As Char = {","c}

        _Bslno = _Bslno.TrimEnd(charsToTrim)
        _pdcode = _pdcode.TrimEnd(charsToTrim)
        _SampleCode = _SampleCode.TrimEnd(charsToTrim)


        Dim _Dt As DataTable = New LabResultBLL().GetSampleCollectionDataForPrint(_Bslno, _pdcode, _SampleCode)

        Dim _row As New System.Text.StringBuilder()


        _row.AppendLine("<table width='100%' class='LBBTable' cellpadding='2' cellspacing='2'>")
        _row.AppendLine("<tr>")
        _row.AppendLine("<th>Sample#</th>")
        _row.AppendLine("<th>Test</th>")
        _row.AppendLine("<th>Sample Date</th>")
        _row.AppendLine("</tr>")

        Dim mainGroupName As String = ""

        If Not IsNothing(_Dt) Then
            'Group By groupName
            Dim dvv As New DataView(_Dt)
            Dim dtgrp As DataTable = dvv.ToTable(True, "GROUPNAME", "PG_CODE")

            dvv = New DataView(_Dt)
            ' The distinct main tests with their ISGRP flag set the order of the loop, which
            ' follows the first appearance of each test in _Dt.
            Dim dtItems As DataTable = dvv.ToTable(True, "MAINTEST", "PD_CODE", "ISGRP")

            Dim _subrow As DataRow = Nothing
            Dim _rowsSubTests As DataRow() = Nothing

            For Each row As DataRow In dtItems.Rows

                ' A group test prints one line from its first matching row, read by column
                ' position: index 0 for the sample number, 1 for the date and 8 for the group
                ' name. These positions depend on the column order returned by
                ' GetSampleCollectionDataForPrint.
                If row("ISGRP") = "Y" Then
                    _subrow = _Dt.Select("[PD_CODE]='" & row("PD_CODE") & "'").FirstOrDefault()
                    If Not IsNothing(_subrow) Then
                        ' A heading is emitted only when the group name differs from the previous
                        ' line's. Groups A, A, B give two headings, while A, B, A give three.
                        If mainGroupName <> _subrow.ItemArray(8).ToString() Then
                            _row.AppendLine("<tr>")
                            _row.AppendLine("<td colspan='3' style='text-align:center;'><b>" & _subrow.ItemArray(8).ToString() & "</b></td>")
                            _row.AppendLine("</tr>")
                        End If

                        _row.AppendLine("<tr>")
                        _row.AppendLine("<td>" & _subrow.ItemArray(0).ToString() & "</td>")
                        _row.AppendLine("<td style='width:40%;'>" & row("MAINTEST").ToString() & "</td>")
                        _row.AppendLine("<td style='width:30%;'>" & _genFun.GetDateString(_subrow.ItemArray(1), "dd/MM/yyyy hh:mm tt") & "</td>")
                        _row.AppendLine("</tr>")
                    End If
                    mainGroupName = _subrow.ItemArray(8).ToString()
                Else
                    ' A non-group test prints one line per matching row, showing its SUBTEST and
                    ' its own sample number and date.
                    _rowsSubTests = _Dt.Select("[PD_CODE]='" & row("PD_CODE") & "'")
                    For Each _rwsubTest As DataRow In _rowsSubTests
                        ' Equals compares the string with the column's object value, so a
                        ' GROUPNAME that is not a string would always count as a change of
                        ' heading.
                        If Not mainGroupName.Equals(_rwsubTest("GROUPNAME")) Then
                            _row.AppendLine("<tr>")
                            _row.AppendLine("<td colspan='3' style='text-align:center;'><b>" & _rwsubTest("GROUPNAME") & "</b></td>")
                            _row.AppendLine("</tr>")
                        End If

                        _row.AppendLine("<tr>")
                        _row.AppendLine("<td>" & _rwsubTest("SMC_SLNO").ToString() & "</td>")
                        _row.AppendLine("<td style='width:40%;'>" & _rwsubTest("SUBTEST").ToString() & "</td>")
                        _row.AppendLine("<td style='width:40%;'>" & _genFun.GetDateString(_rwsubTest("SMC_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                        _row.AppendLine("</tr>")
                        mainGroupName = _rwsubTest("GROUPNAME")
                    Next
                End If
            Next

        End If

        _row.AppendLine("</table>")

        ' The table header and closing tag are written even when _Dt is Nothing, so the
        ' placeholder is always replaced with at least an empty table.
        _FileData = _FileData.Replace("[SampleData]", _row.ToString())

        ' [ReceivedBy] comes from the first row's usname. When _Dt is Nothing or empty, the
        ' placeholder is left in the text.
        If Not IsNothing(_Dt) AndAlso _Dt.Rows.Count > 0 Then
            If Not IsDBNull(_Dt.Rows(0)("usname")) Then
                _FileData = _FileData.Replace("[ReceivedBy]", _Dt.Rows(0)("usname"))
            Else
                _FileData = _FileData.Replace("[ReceivedBy]", "")
            End If
        End If

    End Sub

#End Region

End Class
