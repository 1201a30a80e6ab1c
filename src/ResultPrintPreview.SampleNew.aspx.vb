' Builds a PDF of sample collection slips and writes it straight into the HTTP response.
' PrintSampleNew walks a comma-separated list of bill numbers. For each bill present in the data
' table, it loads an HTML template and lets PatientInformationForSample and DrawSampleNew fill the
' template's placeholders. It then renders the filled template onto its own page of one shared
' document through the iTextSharp XML worker pipeline. DrawSampleNew fetches sample data through
' LabResultBLL and builds the sample table. The document is opened on the first matching bill and
' closed only after every bill is rendered.
Imports System
Imports System.Data
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Text
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.html
Imports iTextSharp.tool.xml
Imports iTextSharp.tool.xml.parser
Imports iTextSharp.tool.xml.pipeline.end
Imports System.Web.Caching
Imports iTextSharp.text.html
Imports iTextSharp.tool.xml.pipeline.html


Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    Private Sub PrintSampleNew(ByVal DtData As DataTable, ByVal Billno As String, ByVal PrintStat As String)
        Dim _MastFun As New GenFunction
        Try
            ' A4 page with left and right margins of 30 points, a top margin of 10 and a bottom
            ' margin of 70.
            Dim MyDocument As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 30, 30, 10, 70)
            Dim writer As iTextSharp.text.pdf.PdfWriter
            ' The writer is bound to Response.OutputStream, so PDF bytes go to the client as the
            ' document is written, not to a file.
            writer = iTextSharp.text.pdf.PdfWriter.GetInstance(MyDocument, Response.OutputStream)
            MyDocument.AddAuthor("Cylaza Info Solutions")
            MyDocument.AddCreationDate()
            MyDocument.AddProducer()
            MyDocument.AddHeader("Sample Print", "Sample Print")
            MyDocument.AddSubject("Sample Print")
            MyDocument.AddTitle("Sample Print")
            ' The page event is attached before the document is opened, so it is in place for the
            ' first page.
            Dim Pageevent As New PDFFooter("T")
            writer.PageEvent = Pageevent
            Dim _Filedata As String = ""
            Dim _page As New Web.UI.WebControls.Literal
            ' StringSplitOptions.None keeps empty entries, so "B1,,B2" yields "B1", "", "B2". The
            ' empty entry only prints if some row has an empty BMC_SLNO.
            Dim bill() As String = Billno.Split(New String() {","}, StringSplitOptions.None)
            For Each _Bill In bill
                ' Bills with no matching row produce no page.
                If DtData.Select("[BMC_SLNO] = '" & _Bill & "'").Length > 0 Then
                    Dim _HTMLFolderPath As String = Server.MapPath("~") & "/LabResult/html/"
                    Dim MyFile As New FileInfo(_HTMLFolderPath & "SamplePrint.html")
                    Dim _Reader As StreamReader
                    _Reader = MyFile.OpenText()
                    ' The template is re-read for every bill because the placeholders are replaced
                    ' inside this string, so each bill needs a fresh, unfilled copy.
                    _Filedata = Server.HtmlDecode(_Reader.ReadToEnd())
                    _Reader.Close()

                    PatientInformationForSample(_Bill, _Filedata)
                    ' DrawSampleNew takes _Filedata ByRef and writes the filled text back into it.
                    DrawSampleNew(DtData, _Filedata, _Bill)
                    _page.Text = _Filedata
                    ' Relative image paths become physical paths under the application root, so
                    ' images are loaded from disk while the PDF is built.
                    _page.Text = _page.Text.Replace("../Img/", System.Web.HttpContext.Current.Server.MapPath("~") & "/LabResult/Img/")
                    Dim Sw As New System.IO.StringWriter
                    Dim Hw As New HtmlTextWriter(Sw)
                    ' Rendering the Literal writes its Text unchanged into Sw, which is the HTML
                    ' fed to the parser below.
                    _page.RenderControl(Hw)
                    Dim cssResolver As New iTextSharp.tool.xml.css.StyleAttrCSSResolver()
                    Dim cssFile As [Object]

                    ' Print.css is preferred, and CommonStyles.css is used only when Print.css
                    ' does not exist.
                    If System.IO.File.Exists(Server.MapPath("~") & "/LabResult/css/Print.css") Then
                        cssFile = iTextSharp.tool.xml.XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/Print.css", FileMode.Open))

                    Else
                        cssFile = iTextSharp.tool.xml.XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/CommonStyles.css", FileMode.Open))
                    End If
                    cssResolver.AddCss(cssFile)

                    ' The first matching bill opens the document. Each later bill goes through
                    ' Pageevent.newPage, so bills do not share a page.
                    If MyDocument.IsOpen() Then Pageevent.newPage(MyDocument) Else MyDocument.Open()

                    Dim htmlContext As New HtmlPipelineContext(Nothing)
                    htmlContext.SetTagFactory(Tags.GetHtmlTagProcessorFactory())

                    Dim tagFactory As DefaultTagProcessorFactory = CType(Tags.GetHtmlTagProcessorFactory(), DefaultTagProcessorFactory)
                    tagFactory.RemoveProcessor(HTML.Tag.IMG)
                    ' The factory's IMG processor is replaced with CustomImageTagProcessor, so
                    ' every img tag is handled by that class.
                    tagFactory.AddProcessor(HTML.Tag.IMG, New CustomImageTagProcessor())

                    htmlContext.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(tagFactory)
                    ' Data flows through CSS resolution, then HTML-to-element conversion, and is
                    ' finally written into MyDocument through writer.
                    Dim pipeln As IPipeline = New CssResolverPipeline(cssResolver, New HtmlPipeline(htmlContext, New PdfWriterPipeline(MyDocument, writer)))
                    Dim worker As New XMLWorker(pipeln, True)

                    Dim parser As XMLParser = New XMLParser(True, worker)
                    parser.Parse(New StringReader(Sw.ToString()))
                    parser.Flush()
                End If
            Next
            ' Only the exact value "Y" adds the print dialog open action. Any other value,
            ' including "y", opens the PDF without it.
            If PrintStat = "Y" Then
                Dim action As New iTextSharp.text.pdf.PdfAction((iTextSharp.text.pdf.PdfAction.PRINTDIALOG))
                writer.SetOpenAction(action)
            End If
            ' Closing finishes the PDF stream on the response, so it must come after every bill is
            ' parsed.
            MyDocument.Close()
            ' The timestamp uses a two-digit year and a 24-hour clock, separated by underscores.
            Dim filename As String = "LabResultSample_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"

            Response.ContentType = "application/pdf"

            ' "inline" asks the browser to display the PDF rather than save it.
            Response.AddHeader("content-disposition", "inline;filename=" & filename)
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        Catch ex As Exception
            ' Exceptions are logged with the method name and request URL and are not rethrown.
            _MastFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Fills the [SampleData] and [ReceivedBy] placeholders of _FileData for one bill, using sample
    ''' collection data fetched for that bill's test and sample codes.
    ''' </summary>
    Private Sub DrawSampleNew(ByVal DtData As DataTable, ByRef _FileData As String, ByVal bill As String)
        Dim dv As New DataView(DtData)
        Dim DistinctValueCols As Boolean = True
        ' Reduces the rows to distinct (BMC_SLNO, PD_CODE, SMC_TSCPDCODE) combinations, so
        ' repeated detail rows do not repeat codes in the lists.
        Dim DtDistinctColumns As DataTable = dv.ToTable(DistinctValueCols, "BMC_SLNO", "PD_CODE", "SMC_TSCPDCODE")
        ' CopyToDataTable throws on an empty sequence. The caller only reaches here after Select
        ' found a row for this bill.
        Dim DtSampleData As DataTable = DtDistinctColumns.AsEnumerable().Where(Function(r) r.Field(Of String)("BMC_SLNO") = bill).CopyToDataTable

        Dim _bill As String = ""
        Dim _pdcode As String = ""
        Dim _sampleCode As String = ""

        For Each _row As DataRow In DtSampleData.Rows
            ' Builds quoted, comma-separated lists. For example, rows (B1,T1,P1) and (B1,T2,P2)
            ' give _bill "'B1','B1'" and _pdcode "'T1','T2'".
            _bill += "'" & _row.Item("BMC_SLNO") & "',"
            _pdcode += "'" & _row.Item("PD_CODE") & "',"
            _sampleCode += "'" & _row.Item("SMC_TSCPDCODE") & "',"
        Next

        Dim pattern() As Char = {","}
        ' Drops the trailing comma left by the loop, so "'B1','B1'," becomes "'B1','B1'".
        _bill = _bill.TrimEnd(pattern)
        _pdcode = _pdcode.TrimEnd(pattern)
        _sampleCode = _sampleCode.TrimEnd(pattern)

        Dim labbll As New LabResultBLL()

        Dim tableresult As DataTable = labbll.GetSampleCollectionDataForPrint(_bill, _pdcode, _sampleCode)

        Dim _Samplehtml As New StringBuilder()
        _Samplehtml.AppendLine("<table width='100%' class='LBBTable' cellpadding='2' cellspacing='2'>")
        _Samplehtml.AppendLine("<tr>")

        _Samplehtml.AppendLine("<th>Sample#</th>")
        _Samplehtml.AppendLine("<th>Test</th>")
        _Samplehtml.AppendLine("<th>Sample Date</th>")
        _Samplehtml.AppendLine("</tr>")
        Dim _tempgroup As String = ""
        If Not IsNothing(tableresult) Then
            Dim dv1 As New DataView(tableresult)
            Dim DistinctValue As Boolean = True
            Dim DtDistinctParent As DataTable = dv1.ToTable(DistinctValue, "GROUPNAME", "PG_CODE")
            Dim dv2 As New DataView(tableresult)
            ' One row per distinct (MAINTEST, PD_CODE, ISGRP), in order of first appearance in
            ' tableresult.
            Dim DtDistinctChild As DataTable = dv2.ToTable(DistinctValue, "MAINTEST", "PD_CODE", "ISGRP")
            For Each _row As DataRow In DtDistinctChild.Rows
                ' For group tests ("Y"), only the first result row for the PD_CODE is printed. Its
                ' values are read by position: sample number from column 0, date from column 1 and
                ' group name from column 8.
                If _row("ISGRP") = "Y" Then
                    Dim rowvalue As DataRow = tableresult.Select("[PD_CODE]='" & _row("PD_CODE") & "'").FirstOrDefault

                    If Not IsNothing(rowvalue) Then
                        ' A group header row is written only when the group name differs from the
                        ' previous printed row. For groups A, A, B this gives header A, two rows,
                        ' then header B and one row.
                        If _tempgroup <> rowvalue.ItemArray(8).ToString() Then
                            _Samplehtml.AppendLine("<tr>")
                            _Samplehtml.AppendLine("<td colspan='3' style='text-align:center;'><b>" & rowvalue.ItemArray(8).ToString() & "</b></td>")
                            _Samplehtml.AppendLine("</tr>")
                        End If


                        _Samplehtml.AppendLine("<tr>")
                        _Samplehtml.AppendLine("<td>" & rowvalue.ItemArray(0).ToString() & "</td>")
                        _Samplehtml.AppendLine("<td style='width:40%;'>" & _row("MAINTEST").ToString() & "</td>")
                        _Samplehtml.AppendLine("<td style='width:30%;'>" & _genFun.GetDateString(rowvalue.ItemArray(1), "dd/MM/yyyy hh:mm tt") & "</td>")
                        _Samplehtml.AppendLine("</tr>")
                    End If
                    _tempgroup = rowvalue.ItemArray(8).ToString()
                Else

                    ' For other tests, every result row with this PD_CODE is printed, showing its
                    ' SUBTEST rather than the main test name.
                    For Each rowvalue As DataRow In tableresult.Select("[PD_CODE]='" & _row("PD_CODE") & "'")
                        If Not _tempgroup.Equals(rowvalue("GROUPNAME")) Then
                            _Samplehtml.AppendLine("<tr>")
                            _Samplehtml.AppendLine("<td colspan='3' style='text-align:center;'><b>" & rowvalue("GROUPNAME") & "</b></td>")
                            _Samplehtml.AppendLine("</tr>")
                        End If


                        _Samplehtml.AppendLine("<tr>")
                        _Samplehtml.AppendLine("<td>" & rowvalue("SMC_SLNO").ToString() & "</td>")
                        _Samplehtml.AppendLine("<td style='width:40%;'>" & rowvalue("SUBTEST").ToString() & "</td>")
                        _Samplehtml.AppendLine("<td style='width:40%;'>" & _genFun.GetDateString(rowvalue("SMC_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                        _Samplehtml.AppendLine("</tr>")
                        ' Tracks the last group printed, so the header check above works across
                        ' both branches.
                        _tempgroup = rowvalue("GROUPNAME")
                    Next
                End If
            Next

        End If
        _Samplehtml.AppendLine("</table>")
        _FileData = _FileData.Replace("[SampleData]", _Samplehtml.ToString())
        ' [ReceivedBy] takes usname from the first result row, or becomes empty when that value is
        ' DBNull. With no result rows, the placeholder text is left in place.
        If Not IsNothing(tableresult) AndAlso tableresult.Rows.Count > 0 Then
            If Not IsDBNull(tableresult.Rows(0)("usname")) Then
                _FileData = _FileData.Replace("[ReceivedBy]", tableresult.Rows(0)("usname"))
            Else
                _FileData = _FileData.Replace("[ReceivedBy]", "")
            End If

        End If
    End Sub

End Class
