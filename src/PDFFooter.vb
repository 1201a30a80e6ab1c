' Draws a header and a footer on each page of a PDF built with iTextSharp, using HTML template
' files under LabResult/html whose bracketed placeholders are filled from session and database
' values. OnStartPage reads one of two header kinds, fills it through HospitalInformationIncReport
' and PatientInformationIncReport, and parses the result into the document as ordinary flowing
' content. OnEndPage fills Footer.html and writes it at a fixed spot above the bottom margin,
' together with a "Page n of" label and a shared template that shows the page total.
' OnCloseDocument writes that total when Index is "F". newPage sets myNewPage so the next
' OnStartPage uses the continuation header, and OnEndPage clears it. The current bill serial comes
' from the session key CurBmcSlno, and the per-test rows come from PrintData.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Web.HttpContext
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports iTextSharp.text.html
Imports iTextSharp.text.html.simpleparser
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports QRCoder

''' <summary>
''' One instance handles the events of one PdfWriter, and its counters and flags carry state from
''' page to page across a whole document, so an instance is not meant to be reused for a second
''' document.
''' </summary>
Public Class PDFFooter
    Inherits PdfPageEventHelper

    ' we will put the final number of pages in a template
    Dim pagecount As Integer = 0
    ''' <summary>
    ''' npagecount receives a copy of pagecount in OnEndPage. pagecount is the 1-based number of
    ''' pages ended so far and is printed as [Page] and in the "Page n of" label.
    ''' </summary>
    Dim npagecount As Integer = 0
    ''' <summary>
    ''' Counts OnStartPage calls. It is compared with pagecount at close, and each header uses it to
    ''' decide which pages get a QR code.
    ''' </summary>
    Dim TotPagno As Integer = 0
    ''' <summary>
    ''' The font, the direct content and the 50 by 50 template are created once in OnOpenDocument.
    ''' Every OnEndPage depends on them, so that event must have run first.
    ''' </summary>
    Dim bf As BaseFont
    Dim fnt As iTextSharp.text.Font
    ''' <summary>
    ''' A single template object is placed on every page. Whatever is written into it, either at
    ''' close or on each page when Index is "T", shows on all pages that reference it.
    ''' </summary>
    Dim template As PdfTemplate
    Dim cb As PdfContentByte
    Dim Headertemplate As PdfTemplate
    Dim Headercb As PdfContentByte

    ''' <summary>
    ''' True after a newPage call. While it is True, OnStartPage draws the continuation header
    ''' (Header.html) rather than the first-page header. OnEndPage sets it back to False.
    ''' </summary>
    Protected myNewPage As Boolean = False
    ''' <summary>
    ''' The bill serial whose patient details fill the header. A constructor sets it, and so does
    ''' each page event from the session value CurBmcSlno.
    ''' </summary>
    Dim pbmcslno As String = ""
    ''' <summary>
    ''' Quote-stripped value of the session key Previouspdcodesub, read in the continuation-header
    ''' branch. When it is not empty, PatientInformationIncReport uses it to restrict the patient
    ''' rows to that sub code.
    ''' </summary>
    Protected pdcodesub As String = ""
    ''' <summary>
    ''' Bill serial saved from the session at the end of each continuation header.
    ''' PatientInformationIncReport uses it as a fallback when the filtered rows are missing from
    ''' the current data.
    ''' </summary>
    Protected prevSlno As String = ""
    ''' <summary>
    ''' Replaces [TechnicianName] in every footer. It is only set by the (bmcslno, ltcode)
    ''' constructor, so with any other constructor the placeholder becomes an empty string.
    ''' </summary>
    Dim pltcode As String = ""
    ''' <summary>
    ''' "F" (the default) fills delivery remarks and footer notes and writes the page total once at
    ''' close. "T" blanks those notes and rewrites the template with the writer's page number on
    ''' every page.
    ''' </summary>
    Dim Index As String = "F"
    ''' <summary>
    ''' Bill serials already resolved through dtBill. A serial seen a second time is taken straight
    ''' from the session without another lookup.
    ''' </summary>
    Dim Bmcslnos As New ArrayList
    Dim PdcodeSubs As New ArrayList
    Dim PageNoData As DataTable = New DataTable()
    ''' <summary>
    ''' Rows of the bills being printed. When it is empty, the session serial is never looked up
    ''' here and pbmcslno keeps its earlier value.
    ''' </summary>
    Dim dtBill As DataTable = New DataTable
    ''' <summary>
    ''' Selects the SingleHeaderCombined templates instead of SingleHeader for the first-page
    ''' header.
    ''' </summary>
    Dim IsCombined As Boolean = False
    Dim DrPgeNo As DataRow
    ''' <summary>
    ''' "Y" makes the headers try the Mail* template variant first and fall back to the plain file
    ''' if opening it throws.
    ''' </summary>
    Dim fromMail As String = ""

    ''' <summary>
    ''' Leaves every setting at its default: Index "F", not combined, not from mail, no bill serial
    ''' and no technician name.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets the bill serial and the technician name printed in the footer. The bill serial may
    ''' still be replaced from the session on each page.
    ''' </summary>
    Public Sub New(ByVal bmcslno As String, ByVal ltcode As String)
        pltcode = ltcode
        pbmcslno = bmcslno
    End Sub

    ''' <summary>
    ''' Sets IsCombined to True whatever value is passed for the flag, so an instance built this way
    ''' always uses the combined first-page header.
    ''' </summary>
    Public Sub New(ByVal dtbmcslno As DataTable, ByVal IsCombinedVal As Boolean)
        Me.dtBill = dtbmcslno
        Me.IsCombined = True
    End Sub

    ''' <summary>
    ''' The optional Mail argument defaults to "N". Only "Y" turns on the mail header templates.
    ''' </summary>
    Public Sub New(ByVal dtbmcslno As DataTable, Optional ByVal Mail As String = "N")
        Me.dtBill = dtbmcslno
        fromMail = Mail
    End Sub


    ''' <summary>
    ''' Builds the two columns of PageNoData only while it has none, so the columns cannot be added
    ''' twice.
    ''' </summary>
    Public Sub New(ByVal ind As String)
        Index = ind
        If PageNoData.Columns.Count = 0 Then
            PageNoData.Columns.Add("BmcSlno")
            PageNoData.Columns.Add("PageCount")
        End If
    End Sub


    ''' <summary>
    ''' Overwrites the current bill serial. The next page event may replace it again from the
    ''' session.
    ''' </summary>
    Public Sub AddBmcSlnos(ByVal bmcslno As String)
        pbmcslno = bmcslno

    End Sub

    ''' <summary>
    ''' Runs once before any page event and sets up the font and drawing objects that OnEndPage and
    ''' OnCloseDocument depend on.
    ''' </summary>
    Public Overrides Sub OnOpenDocument(ByVal writer As PdfWriter, ByVal document As Document)

        MyBase.OnOpenDocument(writer, document)

        Try
            ' Helvetica with the CP1252 encoding is one of the standard PDF fonts, so the font is
            ' not embedded in the file. The same font is used later to measure and draw the page
            ' label.
            bf = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
            fnt = New iTextSharp.text.Font(bf, 10)
            cb = writer.DirectContent
            ' Reserves a 50 by 50 point area whose content can be filled in after the pages that
            ' show it are already written.
            template = cb.CreateTemplate(50, 50)


        Catch de As DocumentException

        Catch ioe As System.IO.IOException

        End Try
    End Sub
    ''' <summary>
    ''' Builds the page header. An exception anywhere in it is logged, and that page then has no
    ''' header content. Because the parsed HTML enters the document flow, the header takes up space
    ''' at the top of the page body.
    ''' </summary>
    Public Overrides Sub OnStartPage(ByVal writer As PdfWriter, ByVal document As Document)
        Dim objGen As New GenFunction
        MyBase.OnStartPage(writer, document)
        Try
            ' Incremented before any other step, so on the first page TotPagno is 1 when the QR
            ' rule below compares it with NoPages.
            TotPagno = TotPagno + 1
            Dim firstTablefinal As String = ""
            Dim fi = New Object()
            Dim fs As StreamReader
            ' myNewPage is False unless newPage was called since the last OnEndPage. In that case
            ' this branch draws the first-page header, which includes patient details.
            If myNewPage = False Then
                Dim toPath As String = HttpContext.Current.Server.MapPath("~") + "/LabResult/html/"
                If Me.IsCombined = False Then
                    If fromMail = "Y" Then
                        fi = New System.IO.FileInfo(toPath + "MailSingleHeader.html")
                        ' The mail template is optional. If opening it throws, for example because
                        ' the file is missing, the plain template is read instead. If the plain
                        ' file is also missing, the outer handler logs the error.
                        Try
                            fs = fi.OpenText()
                        Catch ex As Exception
                            fi = New System.IO.FileInfo(toPath + "SingleHeader.html")
                            fs = fi.OpenText()
                        End Try
                    Else
                        fi = New System.IO.FileInfo(toPath + "SingleHeader.html")
                        fs = fi.OpenText()
                    End If

                Else
                    If fromMail = "Y" Then
                        fi = New System.IO.FileInfo(toPath + "MailSingleHeaderCombined.html")
                        Try
                            fs = fi.OpenText()
                        Catch ex As Exception
                            fi = New System.IO.FileInfo(toPath + "SingleHeaderCombined.html")
                            fs = fi.OpenText()
                        End Try
                    Else
                        fi = New System.IO.FileInfo(toPath + "SingleHeaderCombined.html")
                        fs = fi.OpenText()
                    End If

                End If

                ' The template text is HTML-decoded before the placeholders are replaced, so
                ' encoded markup in the file becomes real tags that HTMLWorker can parse.
                firstTablefinal = HttpContext.Current.Server.HtmlDecode(fs.ReadToEnd())
                fs.Close()
                ' Works out which bill this page belongs to. If no row in dtBill matches the
                ' session serial, indexing (0) throws, the outer handler logs the error and the
                ' page gets no header.
                If Not IsNothing(HttpContext.Current.Session("CurBmcSlno")) Then
                    If Not Me.Bmcslnos.Contains(HttpContext.Current.Session("CurBmcSlno")) Then
                        If dtBill.Rows.Count > 0 Then
                            pbmcslno = dtBill.Select("[BMCSLNO]='" & HttpContext.Current.Session("CurBmcSlno") & "'", "")(0)("BMCSLNO")
                            Me.Bmcslnos.Add(pbmcslno)
                        End If
                    Else
                        pbmcslno = HttpContext.Current.Session("CurBmcSlno")
                    End If
                End If
                ' A request value of "1" swaps [NABL] for a logo image given by its physical path.
                ' Any other value, or none, removes the placeholder.
                If HttpContext.Current.Request("NABL") = "1" Then
                    firstTablefinal = firstTablefinal.Replace("[NABL]", "<img src='" + HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/Lab-NABL.jpg' />")
                Else
                    firstTablefinal = firstTablefinal.Replace("[NABL]", "")
                End If

                ' HTMLWorker loads images from the path in src, so relative ../Img/ links are
                ' turned into physical paths under the site root.
                firstTablefinal = firstTablefinal.Replace("../Img/", HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/")
                Dim QrCodeText As String = ""
                Dim HospitalIP As String = ""
                Dim dtHospitalMaster As DataTable
                Dim crtCAS As Criteria
                crtCAS = New Criteria
                ' The hospital master row for the session's HoCode supplies the address put at the
                ' start of the QR link. Without a row, or with an empty MultiStaticIP value, no QR
                ' code is drawn.
                crtCAS.Add("MH_Code", "=", HttpContext.Current.Session("HoCode"), " ")
                dtHospitalMaster = (New MultiHospitalBLL).RetrieveAsDt(crtCAS)

                If dtHospitalMaster.Rows.Count > 0 Then
                    HospitalIP = dtHospitalMaster.Rows(0).Item("MultiStaticIP").ToString()
                End If
                ' The QR code goes on the first page only (NoPages = 1), unless the template
                ' contains the QRAllPage marker after its first character. Then NoPages equals
                ' TotPagno and every page qualifies. For example, on page 3 without the marker, 3
                ' differs from 1 and [QRCODE] is blanked. A marker at index 0 is not counted.
                Dim NoPages As Integer = 1
                If firstTablefinal.IndexOf("<!--[QRAllPage=Y]-->") > 0 Then
                    NoPages = TotPagno
                End If
                ' The condition uses And rather than AndAlso, so all three tests are evaluated.
                ' [QRCODE] must also appear after the first character of the text.
                If HospitalIP <> "" And firstTablefinal.IndexOf("[QRCODE]") > 0 And TotPagno = NoPages Then
                    Dim PrintData As DataTable = New DataTable
                    ' When PrintData is missing from the session, the empty table leaves both
                    ' lists empty and the link still gets built.
                    If Not IsNothing(HttpContext.Current.Session("PrintData")) Then
                        PrintData = CType(HttpContext.Current.Session("PrintData"), Data.DataTable)
                    End If
                    Dim Pdsubcode As String
                    Dim bmslnoAPI As String
                    Pdsubcode = ""
                    bmslnoAPI = ""
                    ' Joins the pdcode and bmcslno columns of every PrintData row into comma lists
                    ' without spaces. For two rows with pdcodes P1 and P2, Pdsubcode becomes
                    ' "P1,P2".
                    If PrintData.Rows.Count > 0 Then
                        For Each rdr As Data.DataRow In PrintData.Rows
                            If Pdsubcode <> "" Then
                                Pdsubcode = Pdsubcode + ","
                            End If
                            Pdsubcode = Pdsubcode + rdr("pdcode").ToString
                            If bmslnoAPI <> "" Then
                                bmslnoAPI = bmslnoAPI + ","
                            End If
                            bmslnoAPI = bmslnoAPI + rdr("bmcslno").ToString
                        Next
                    End If
                    Dim genfunc As New GenFunction
                    ' The link carries both lists, the session's HoCode and usercode, and the NABL
                    ' request value.
                    QrCodeText = (HospitalIP & "/Labresult/ResultPrintPreview.aspx?Page=APIQRview&Pdcode=" & Pdsubcode & "&BmcSlno=" & bmslnoAPI & "&Mode=P&HoCode=" & HttpContext.Current.Session("HoCode") & "&uscode=" & HttpContext.Current.Session("usercode") & "&NABL=" & HttpContext.Current.Request("NABL"))
                    ' Adds a Session parameter computed by genfunc from the two lists joined with
                    ' no separator and the QRHmacKey application setting. Any change to how the
                    ' lists are built changes this value.
                    QrCodeText = QrCodeText & "&Session=" & genfunc.GetHMACSHA256(Pdsubcode & bmslnoAPI, ConfigurationManager.AppSettings("QRHmacKey"), True)

                    Dim qrGenerator As New QRCodeGenerator()
                    ' ECC level L is the lowest error correction QRCoder offers, which keeps the
                    ' symbol small for a long link.
                    Dim QRCodeAPI As QRCodeData = qrGenerator.CreateQrCode(QrCodeText, QRCodeGenerator.ECCLevel.L)
                    Dim qrcode As New Base64QRCode(QRCodeAPI)

                    ' GetGraphic(2) draws 2 pixels per module and returns the PNG as Base64, which
                    ' is decoded back to bytes before being written.
                    Dim QrcodeImg As String = qrcode.GetGraphic(2)
                    Dim ByteArr As Byte() = Convert.FromBase64String(QrcodeImg)
                    ' The file name is built from the client IP address and the session UserCode,
                    ' so a later request with the same pair writes the same file again.
                    Dim fileName As String = "QR_" & genfunc.GetClientIPAddress & "_" & HttpContext.Current.Session("UserCode")
                    ' An existing file is deleted first because FileMode.CreateNew throws if the
                    ' file is already there.
                    If System.IO.File.Exists(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png") Then
                        File.Delete(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png")
                    End If
                    Dim qrFileStream As FileStream
                    qrFileStream = New FileStream(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png", FileMode.CreateNew)
                    qrFileStream.Write(ByteArr, 0, ByteArr.Length)
                    qrFileStream.Close()
                    ' The image is sized to 110 through the width attribute, whatever the pixel
                    ' size of the PNG.
                    firstTablefinal = firstTablefinal.Replace("[QRCODE]", "<img class=clslabQrCode' width='110' src='" & HttpContext.Current.Server.MapPath("~") & "/Documents/Temp/" + fileName + ".png' />")

                Else
                    firstTablefinal = firstTablefinal.Replace("[QRCODE]", "")
                End If
                ' Hospital placeholders are filled before patient ones. Both methods change
                ' firstTablefinal in place through ByRef.
                HospitalInformationIncReport(firstTablefinal)
                ' If no PrintData row has this bill serial, the call throws and the outer handler
                ' logs it, so the page gets no header.
                PatientInformationIncReport(pbmcslno, firstTablefinal)

                ' The text goes through a Literal rendered by an HtmlTextWriter, and the resulting
                ' string is what HTMLWorker parses.
                Dim hw1 As New Literal
                hw1.Text = firstTablefinal
                Dim sb As New StringBuilder()
                Dim tw As New System.IO.StringWriter(sb)
                Dim hw2 As New HtmlTextWriter(tw)
                hw1.RenderControl(hw2)
                Dim sr As New System.IO.StringReader(sb.ToString())
                ' HTMLWorker adds the parsed elements directly to the document, at the current
                ' position on the new page.
                Dim hw_parser As New iTextSharp.text.html.simpleparser.HTMLWorker(document)
                hw_parser.Parse(sr)
            Else
                ' Continuation header, used after newPage. It comes from Header.html or
                ' MailHeader.html and never uses the combined template.
                Dim toPath As String = HttpContext.Current.Server.MapPath("~") + "/LabResult/html/"


                ' Same mail-first fallback as the first-page header, but this branch does not look
                ' at IsCombined.
                If fromMail = "Y" Then
                    fi = New System.IO.FileInfo(toPath + "MailHeader.html")
                    Try
                        fs = fi.OpenText()
                    Catch ex As Exception
                        fi = New System.IO.FileInfo(toPath + "Header.html")
                        fs = fi.OpenText()
                    End Try

                    firstTablefinal = HttpContext.Current.Server.HtmlDecode(fs.ReadToEnd())
                    fs.Close()
                Else
                    fi = New System.IO.FileInfo(toPath + "Header.html")
                    fs = fi.OpenText()

                    firstTablefinal = HttpContext.Current.Server.HtmlDecode(fs.ReadToEnd())
                    fs.Close()
                End If

                ' Resolves the bill serial in the same way as the first-page branch. An unmatched
                ' serial throws and ends the header for this page.
                If Not IsNothing(HttpContext.Current.Session("CurBmcSlno")) Then
                    If Not Me.Bmcslnos.Contains(HttpContext.Current.Session("CurBmcSlno")) Then
                        If dtBill.Rows.Count > 0 Then
                            pbmcslno = dtBill.Select("[BMCSLNO]='" & HttpContext.Current.Session("CurBmcSlno") & "'", "")(0)("BMCSLNO")
                            Me.Bmcslnos.Add(pbmcslno)
                        End If
                    Else
                        pbmcslno = HttpContext.Current.Session("CurBmcSlno")
                    End If
                End If
                firstTablefinal = firstTablefinal.Replace("../Img/", HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/")
                HospitalInformationIncReport(firstTablefinal)
                ' Only hospital placeholders are filled in this branch. The sub code stored here
                ' is used when PatientInformationIncReport runs for a later first-page header.
                If Not IsNothing(HttpContext.Current.Session("Previouspdcodesub")) Then
                    pdcodesub = HttpContext.Current.Session("Previouspdcodesub").ToString.Replace("'", "").Trim
                End If

                ' NABL and QR placeholders follow the same rules as the first-page header, with
                ' TotPagno counting every started page.
                If HttpContext.Current.Request("NABL") = "1" Then
                    firstTablefinal = firstTablefinal.Replace("[NABL]", "<img src='" + HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/Lab-NABL.jpg' />")
                Else
                    firstTablefinal = firstTablefinal.Replace("[NABL]", "")
                End If

                Dim QrCodeText As String = ""
                Dim HospitalIP As String = ""
                Dim dtHospitalMaster As DataTable
                Dim crtCAS As Criteria
                crtCAS = New Criteria
                crtCAS.Add("MH_Code", "=", HttpContext.Current.Session("HoCode"), " ")
                dtHospitalMaster = (New MultiHospitalBLL).RetrieveAsDt(crtCAS)

                If dtHospitalMaster.Rows.Count > 0 Then
                    HospitalIP = dtHospitalMaster.Rows(0).Item("MultiStaticIP").ToString()
                End If
                Dim NoPages As Integer = 1
                If firstTablefinal.IndexOf("<!--[QRAllPage=Y]-->") > 0 Then
                    NoPages = TotPagno
                End If
                ' Example: with the QRAllPage marker present, TotPagno is 4 and NoPages is set to
                ' 4, so the QR code is drawn on this continuation page too.
                If HospitalIP <> "" And firstTablefinal.IndexOf("[QRCODE]") > 0 And TotPagno = NoPages Then
                    Dim PrintData As DataTable = New DataTable
                    If Not IsNothing(HttpContext.Current.Session("PrintData")) Then
                        PrintData = CType(HttpContext.Current.Session("PrintData"), Data.DataTable)
                    End If
                    Dim Pdsubcode As String
                    Dim bmslnoAPI As String
                    Pdsubcode = ""
                    bmslnoAPI = ""
                    If PrintData.Rows.Count > 0 Then
                        For Each rdr As Data.DataRow In PrintData.Rows
                            If Pdsubcode <> "" Then
                                Pdsubcode = Pdsubcode + ","
                            End If
                            Pdsubcode = Pdsubcode + rdr("pdcode").ToString
                            If bmslnoAPI <> "" Then
                                bmslnoAPI = bmslnoAPI + ","
                            End If
                            bmslnoAPI = bmslnoAPI + rdr("bmcslno").ToString
                        Next
                    End If
                    Dim genfunc As New GenFunction
                    ' Builds the same link and Session value as the first-page header, from the
                    ' same session data.
                    QrCodeText = (HospitalIP & "/Labresult/ResultPrintPreview.aspx?Page=APIQRview&Pdcode=" & Pdsubcode & "&BmcSlno=" & bmslnoAPI & "&Mode=P&HoCode=" & HttpContext.Current.Session("HoCode") & "&uscode=" & HttpContext.Current.Session("usercode") & "&NABL=" & HttpContext.Current.Request("NABL"))
                    QrCodeText = QrCodeText & "&Session=" & genfunc.GetHMACSHA256(Pdsubcode & bmslnoAPI, ConfigurationManager.AppSettings("QRHmacKey"), True)

                    Dim qrGenerator As New QRCodeGenerator()
                    Dim QRCodeAPI As QRCodeData = qrGenerator.CreateQrCode(QrCodeText, QRCodeGenerator.ECCLevel.L)
                    Dim qrcode As New Base64QRCode(QRCodeAPI)

                    Dim QrcodeImg As String = qrcode.GetGraphic(2)
                    Dim ByteArr As Byte() = Convert.FromBase64String(QrcodeImg)
                    ' Uses the same file name as the first-page header, so the file written for a
                    ' later page replaces the earlier one.
                    Dim fileName As String = "QR_" & genfunc.GetClientIPAddress & "_" & HttpContext.Current.Session("UserCode")
                    If System.IO.File.Exists(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png") Then
                        File.Delete(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png")
                    End If
                    Dim qrFileStream As FileStream
                    qrFileStream = New FileStream(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png", FileMode.CreateNew)
                    qrFileStream.Write(ByteArr, 0, ByteArr.Length)
                    qrFileStream.Close()
                    firstTablefinal = firstTablefinal.Replace("[QRCODE]", "<img class=clslabQrCode' width='110' src='" & HttpContext.Current.Server.MapPath("~") & "/Documents/Temp/" + fileName + ".png' />")

                Else
                    firstTablefinal = firstTablefinal.Replace("[QRCODE]", "")
                End If

                ' Saved after this header is built so that PatientInformationIncReport can fall
                ' back to this bill when the sub code filter finds no rows.
                prevSlno = HttpContext.Current.Session("CurBmcSlno")

                ' Rendered and parsed into the document flow exactly like the first-page header.
                Dim hw1 As New Literal
                hw1.Text = firstTablefinal
                Dim sb As New StringBuilder()
                Dim tw As New System.IO.StringWriter(sb)
                Dim hw2 As New HtmlTextWriter(tw)
                hw1.RenderControl(hw2)
                Dim sr As New System.IO.StringReader(sb.ToString())
                Dim hw_parser As New iTextSharp.text.html.simpleparser.HTMLWorker(document)
                hw_parser.Parse(sr)
            End If
        Catch e As Exception
            objGen.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + e.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, e, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the footer and page label on every page, then clears myNewPage. Exceptions here are
    ''' not caught.
    ''' </summary>
    Public Overrides Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document)
        MyBase.OnEndPage(writer, document)
        ' ShowPageNo becomes 1 when the first row says "Y" and 0 for any other value. It is also 1
        ' when the table has no rows, and it stays 0 when the call returns Nothing.
        Dim resultpage As DataTable = New LabResultBLL().GetPageNoParamater(HttpContext.Current.Session("HoCode"))
        Dim ShowPageNo As Integer = 0
        If Not IsNothing(resultpage) Then
            If resultpage.Rows.Count > 0 Then
                If resultpage.Rows(0).Item("MHC_LABRLTSHOWPAGENO") = "Y" Then
                    ShowPageNo = 1
                Else
                    ShowPageNo = 0
                End If
            Else
                ShowPageNo = 1
            End If
        End If
        ' Resolves the bill serial again, because newPage may have been called or the session
        ' serial may have changed since OnStartPage.
        If Not IsNothing(HttpContext.Current.Session("CurBmcSlno")) Then
            If Not Me.Bmcslnos.Contains(HttpContext.Current.Session("CurBmcSlno")) Then
                If dtBill.Rows.Count > 0 Then
                    pbmcslno = dtBill.Select("[BMCSLNO]='" & HttpContext.Current.Session("CurBmcSlno") & "'", "")(0)("BMCSLNO")
                    Me.Bmcslnos.Add(pbmcslno)
                End If
            Else
                pbmcslno = HttpContext.Current.Session("CurBmcSlno")
            End If
        End If

        ' pagecount rises only here, so it counts ended pages. After the third page ends it is 3,
        ' and both [Page] and the label show 3.
        pagecount = pagecount + 1
        npagecount = pagecount
        Dim Footertablefinal As String = ""
        Dim toPath As String = HttpContext.Current.Server.MapPath("~") + "/LabResult/html/"

        ' Footer.html has no mail or combined variant and is read on every page.
        Dim fi As New System.IO.FileInfo(toPath + "Footer.html")
        Dim fs As StreamReader
        fs = fi.OpenText()

        Footertablefinal = HttpContext.Current.Server.HtmlDecode(fs.ReadToEnd())
        fs.Close()


        Footertablefinal = Footertablefinal.Replace("../Img/", HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/")
        ' pagecount is converted to text implicitly when it is passed to Replace.
        Footertablefinal = Footertablefinal.Replace("[Page]", pagecount)
        Footertablefinal = Footertablefinal.Replace("[MedicalTranscriptionist]", " ")
        Footertablefinal = Footertablefinal.Replace("[TechnicianName]", pltcode)
        If HttpContext.Current.Request("NABL") = "1" Then
            Footertablefinal = Footertablefinal.Replace("[NABL]", "<img  src='" + HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/Lab-NABL.jpg' />")
        Else
            Footertablefinal = Footertablefinal.Replace("[NABL]", "")
        End If
        Dim QrCodeText As String = ""
        Dim HospitalIP As String = ""
        Dim dtHospitalMaster As DataTable
        Dim crtCAS As Criteria
        crtCAS = New Criteria
        crtCAS.Add("MH_Code", "=", HttpContext.Current.Session("HoCode"), " ")
        dtHospitalMaster = (New MultiHospitalBLL).RetrieveAsDt(crtCAS)

        If dtHospitalMaster.Rows.Count > 0 Then
            HospitalIP = dtHospitalMaster.Rows(0).Item("MultiStaticIP").ToString()
        End If
        ' Same QR rule as the headers, but counted with pagecount. Without the marker, only the
        ' page where pagecount is 1 gets the footer QR code.
        Dim NoPages As Integer = 1
        If Footertablefinal.IndexOf("<!--[QRAllPage=Y]-->") > 0 Then
            NoPages = pagecount
        End If
        ' The footer writes its QR file under the same name as the headers, so a header and footer
        ' QR on the same page share one file.
        If HospitalIP <> "" And Footertablefinal.IndexOf("[QRCODE]") > 0 And pagecount = NoPages Then
            Dim PrintData As DataTable = New DataTable
            If Not IsNothing(HttpContext.Current.Session("PrintData")) Then
                PrintData = CType(HttpContext.Current.Session("PrintData"), Data.DataTable)
            End If
            Dim Pdsubcode As String
            Dim bmslnoAPI As String
            Pdsubcode = ""
            bmslnoAPI = ""
            If PrintData.Rows.Count > 0 Then
                For Each rdr As Data.DataRow In PrintData.Rows
                    If Pdsubcode <> "" Then
                        Pdsubcode = Pdsubcode + ","
                    End If
                    Pdsubcode = Pdsubcode + rdr("pdcode").ToString
                    If bmslnoAPI <> "" Then
                        bmslnoAPI = bmslnoAPI + ","
                    End If
                    bmslnoAPI = bmslnoAPI + rdr("bmcslno").ToString
                Next
            End If
            Dim genfunc As New GenFunction
            ' Builds the same link and Session value as the headers.
            QrCodeText = (HospitalIP & "/Labresult/ResultPrintPreview.aspx?Page=APIQRview&Pdcode=" & Pdsubcode & "&BmcSlno=" & bmslnoAPI & "&Mode=P&HoCode=" & HttpContext.Current.Session("HoCode") & "&uscode=" & HttpContext.Current.Session("usercode") & "&NABL=" & HttpContext.Current.Request("NABL"))
            QrCodeText = QrCodeText & "&Session=" & genfunc.GetHMACSHA256(Pdsubcode & bmslnoAPI, ConfigurationManager.AppSettings("QRHmacKey"), True)

            Dim qrGenerator As New QRCodeGenerator()
            Dim QRCodeAPI As QRCodeData = qrGenerator.CreateQrCode(QrCodeText, QRCodeGenerator.ECCLevel.L)
            Dim qrcode As New Base64QRCode(QRCodeAPI)

            Dim QrcodeImg As String = qrcode.GetGraphic(2)
            Dim ByteArr As Byte() = Convert.FromBase64String(QrcodeImg)
            Dim fileName As String = "QR_" & genfunc.GetClientIPAddress & "_" & HttpContext.Current.Session("UserCode")
            If System.IO.File.Exists(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png") Then
                File.Delete(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png")
            End If
            Dim qrFileStream As FileStream
            qrFileStream = New FileStream(HttpContext.Current.Server.MapPath("..") & "/Documents/Temp/" + fileName + ".png", FileMode.CreateNew)
            qrFileStream.Write(ByteArr, 0, ByteArr.Length)
            qrFileStream.Close()
            Footertablefinal = Footertablefinal.Replace("[QRCODE]", "<img width='110' class=clslabQrCode' src='" & HttpContext.Current.Server.MapPath("~") & "/Documents/Temp/" + fileName + ".png' />")

        Else
            Footertablefinal = Footertablefinal.Replace("[QRCODE]", "")
        End If
        ' [PrintedBy] takes the session UserName, and [PrintedTime] takes the current server time
        ' in day-first 12-hour format.
        Footertablefinal = Footertablefinal.Replace("[PrintedBy]", HttpContext.Current.Session("UserName"))
        Dim objGen As New GenFunction
        Footertablefinal = Footertablefinal.Replace("[PrintedTime]", objGen.GetDateString(Date.Now, "dd/MM/yyyy hh:mm tt"))

        ' With Index "F", the notes come from the first row for the session's HoCode, and DBNull
        ' values become a single space. If no row is found, the two placeholders stay in the text.
        If Index = "F" Then
            Dim objLabfactory As New LabResultBLL()
            Dim dtFooterNotes As DataTable = objLabfactory.GetDeliveryRemarksFooterNotes(HttpContext.Current.Session("HoCode"))
            If Not IsNothing(dtFooterNotes) AndAlso dtFooterNotes.Rows.Count > 0 Then
                ' IIf evaluates both of its branches, but each branch only reads the row, so
                ' neither one throws on DBNull.
                Footertablefinal = Footertablefinal.Replace("[DeliveryRemarks]", IIf(Not IsDBNull(dtFooterNotes.Rows(0).Item("MHC_RESDELIVERYREMARK")), dtFooterNotes.Rows(0).Item("MHC_RESDELIVERYREMARK"), " "))
                Footertablefinal = Footertablefinal.Replace("[FooterNotes]", IIf(Not IsDBNull(dtFooterNotes.Rows(0).Item("MHC_LABRESULTFOOTER")), dtFooterNotes.Rows(0).Item("MHC_LABRESULTFOOTER"), " "))
            End If
        Else
            Footertablefinal = Footertablefinal.Replace("[DeliveryRemarks]", " ")
            Footertablefinal = Footertablefinal.Replace("[FooterNotes]", " ")
        End If


        ' The footer HTML is parsed into a list of elements and placed in a one-cell table, so it
        ' can be drawn at a fixed position rather than in the document flow.
        Dim hw1 As New Literal
        hw1.Text = Footertablefinal
        Dim sw As New System.IO.StringWriter()
        Dim hw2 As New HtmlTextWriter(sw)
        hw1.RenderControl(hw2)
        Dim sr As New System.IO.StringReader(sw.ToString())
        Dim footerTable As New PdfPTable(1)
        Dim cell As New PdfPCell()
        cell.Border = Rectangle.TOP_BORDER
        ' The table must have a total width before WriteSelectedRows can lay it out. Here that
        ' width is the space between the left and right margins.
        footerTable.TotalWidth = document.Right - document.Left
        ' This replaces the TOP_BORDER assignment above, so the cell has no border.
        cell.Border = Rectangle.NO_BORDER
        ' Loop through all the parsed and formatted data
        Dim list As List(Of IElement) = HTMLWorker.ParseToList(sr, Nothing)

        For Each element As Object In list
            ' Add the HTML data to the PDF footer
            cell.AddElement(element)
        Next
        footerTable.AddCell(cell)
        ' Rows 0 to -1 means every row. The table's top edge is placed 10 points above the bottom
        ' margin, and the table extends downward from there.
        footerTable.WriteSelectedRows(0, -1, document.Left, document.Bottom + 10, writer.DirectContent)

        ' The trailing space leaves room for the total, which comes from the template drawn 35
        ' points in from the right edge.
        Dim pageT As String = "Page " & pagecount & " of  "
        ' len holds the measured width of the label at 10 points.
        Dim len As Single = bf.GetWidthPoint(pageT, 10)
        Dim pageSize As Rectangle = document.PageSize
        cb.SetRGBColorFill(0, 0, 0)
        cb.BeginText()
        cb.SetFontAndSize(bf, 9.5)
        ' ShowTextAligned sets its own position, so this text matrix does not decide where the
        ' label goes.
        cb.SetTextMatrix(pageSize.GetLeft(35), pageSize.GetBottom(10))
        If Not IsNothing(ShowPageNo) AndAlso ShowPageNo = 1 Then
            ' The label is centred 55 points from the right edge and 10 points above the bottom of
            ' the page, which is 20 points left of where the template starts.
            cb.ShowTextAligned(PdfContentByte.ALIGN_CENTER, pageT, pageSize.GetRight(55), pageSize.GetBottom(10), 0)
        End If

        cb.EndText()
        If Index = "T" Then
            ' With Index "T" the current writer page number replaces the content of the shared
            ' template on each page, so at close it holds the last page number, the total.
            template.Reset()
            template.BeginText()
            template.SetFontAndSize(bf, 9.5)
            template.SetTextMatrix(0, 0)
            template.ShowText("  " + System.Convert.ToString(writer.PageNumber))
            template.EndText()
        End If

        ' The template is added only when page numbers are shown. Whatever it holds when the
        ' document closes is what every page that references it displays.
        If Not IsNothing(ShowPageNo) AndAlso ShowPageNo = 1 Then
            cb.AddTemplate(template, pageSize.GetRight(35), pageSize.GetBottom(10))
        End If
        ' Cleared here so the next page gets the first-page header, unless newPage is called again
        ' before it starts.
        myNewPage = False
    End Sub
    ''' <summary>
    ''' Writes the page total into the shared template once. With Index "T" the last per-page write
    ''' stays in place instead. Errors are logged.
    ''' </summary>
    Public Overrides Sub OnCloseDocument(ByVal writer As PdfWriter, ByVal document As Document)

        MyBase.OnCloseDocument(writer, document)
        Try
            If Index = "F" Then
                template.BeginText()
                template.SetFontAndSize(bf, 9.5)
                template.SetTextMatrix(0, 0)
                ' TotPagno counts started pages and pagecount counts ended ones. When more pages
                ' started than ended, for example 4 against 3, the total shown is pagecount, here
                ' 3.
                If TotPagno > pagecount Then
                    template.ShowText(" " + System.Convert.ToString(pagecount))
                Else
                    ' Otherwise the writer's current page number minus pagecount is written into
                    ' the template.
                    template.ShowText(" " + System.Convert.ToString(writer.PageNumber - pagecount))
                End If
                template.EndText()
            End If

        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills [HospitalName] and [Address] from the first row of the hospital table and always
    ''' returns True. An empty table makes Rows(0) throw to the caller.
    ''' </summary>
    Public Shared Function HospitalInformationIncReport(ByRef _FileData As String) As Boolean

        Dim dtHospita As DataTable
        Dim objHospital As New HospitalBLL
        ' Loaded on every call, so each header page makes a new database read.
        dtHospita = objHospital.RetrieveAsDt()

        Dim HospitalAdd As String = ""


        ' CType on a DBNull name throws, so the name column must have a value.
        _FileData = _FileData.Replace("[HospitalName]", CType(dtHospita.Rows(0)("HospitalName"), String))

        If Not IsDBNull(dtHospita.Rows(0)("HospitalAddress1")) Then
            HospitalAdd = CType(dtHospita.Rows(0)("HospitalAddress1"), String)
        End If

        ' Each part that is not DBNull is added after a "<br/> " break. The break is skipped when
        ' nothing has been collected yet, and text made only of spaces counts as nothing
        ' collected. Example: Address1 "A", Address2 DBNull, Address3 "B" gives "A<br/> B".
        If Not IsDBNull(dtHospita.Rows(0)("HospitalAddress2")) Then
            If HospitalAdd.Trim.Length > 0 Then
                HospitalAdd = HospitalAdd & "<br/> " & dtHospita.Rows(0)("HospitalAddress2")
            Else
                HospitalAdd = CType(dtHospita.Rows(0)("HospitalAddress2"), String)

            End If
        End If

        If Not IsDBNull(dtHospita.Rows(0)("HospitalAddress3")) Then
            If HospitalAdd.Trim.Length > 0 Then
                HospitalAdd = HospitalAdd & "<br/> " & dtHospita.Rows(0)("HospitalAddress3")

            Else
                HospitalAdd = CType(dtHospita.Rows(0)("HospitalAddress3"), String)

            End If

        End If

        If Not IsDBNull(dtHospita.Rows(0)("HospitalAddress4")) Then
            If HospitalAdd.Trim.Length > 0 Then
                HospitalAdd = HospitalAdd & "<br/> " & dtHospita.Rows(0)("HospitalAddress4")

            Else
                HospitalAdd = CType(dtHospita.Rows(0)("HospitalAddress4"), String)

            End If

        End If
        ' A phone number after an address is added as "<br/>Phone : n". With no address, the text
        ' starts with a break and has no space before the colon.
        If Not IsDBNull(dtHospita.Rows(0)("HospitalPhone")) Then
            If HospitalAdd.Trim.Length > 0 Then
                HospitalAdd = HospitalAdd & "<br/>Phone : " & dtHospita.Rows(0)("HospitalPhone")

            Else
                ' This text starts with "<br/>". Since it is not blank, an email after it is added
                ' with another break.
                HospitalAdd = "<br/>Phone: " & dtHospita.Rows(0)("HospitalPhone")

            End If

        End If

        ' Email follows the same pattern. With nothing before it, the text is just "Email : "
        ' followed by the address.
        If Not IsDBNull(dtHospita.Rows(0)("HospitalEmail")) Then
            If HospitalAdd.Trim.Length > 0 Then
                HospitalAdd = HospitalAdd & "<br/> Email : " & dtHospita.Rows(0)("HospitalEmail")

            Else
                HospitalAdd = "Email : " & dtHospita.Rows(0)("HospitalEmail")

            End If

        End If


        ' Every [Address] occurrence in the template gets the same text.
        _FileData = _FileData.Replace("[Address]", HospitalAdd)
        Return True

    End Function

    ''' <summary>
    ''' Fills the patient placeholders in _FileData for one bill. The data comes from the PrintData
    ''' rows for that bill, a patient-info query or its cached copy in the session, and the lab
    ''' parameter settings. Errors inside the fill loop are swallowed, and any placeholders not yet
    ''' replaced stay in the text.
    ''' </summary>
    Public Sub PatientInformationIncReport(ByVal bmcslno As String, ByRef _FileData As String, Optional ByVal _parameterDto As LABParameterSettingDTO = Nothing)
        Dim objGen As New GenFunction
        Dim genderdisplay As String = ""
        Dim age As String = ""
        Dim dtpatinfo As New DataTable
        ' PrintData must be in the session. If no row matches bmcslno, CopyToDataTable throws, and
        ' that error goes to the caller because it is outside the Try below.
        Dim dt As DataTable = CType(HttpContext.Current.Session("PrintData"), Data.DataTable)
        Dim dtPrint = dt.Select("[Bmcslno] = '" + bmcslno + "'").CopyToDataTable()
        Dim PdSubCodes, BmcP_cnt As String
        Dim PdSubCodesFinal As String = ""
        Dim BmcP_cntFinal As String = ""
        Dim RepTypeFinal As String
        RepTypeFinal = ""
        Dim dtHistopathology As DataTable
        Dim HPDLABNO As String = ""
        Dim labcomments As String = ""
        Dim ReceivedDate As String = ""
        Dim ReportedDate As String = ""
        dtHistopathology = New DataTable()
        ' Builds quoted lists for the query, such as "'S1','S2',". RepTypeFinal gets no commas,
        ' for example "'L''H'", and is only ever tested with Contains("H").
        For i = 0 To dtPrint.Rows.Count - 1
            PdSubCodesFinal = PdSubCodesFinal + "'" + dtPrint.Rows(i).Item("PdSubCode").ToString + "',"
            BmcP_cntFinal = BmcP_cntFinal + "'" + dtPrint.Rows(i).Item("bmccnt").ToString + "',"
            RepTypeFinal = RepTypeFinal + "'" + dtPrint.Rows(i).Item("RepType").ToString + "'"
            ' Each histopathology row fetches its own result. Because each fetch overwrites the
            ' previous values, the last "H" row that returns data supplies the lab number,
            ' comments and dates.
            If dtPrint.Rows(i).Item("RepType").ToString = "H" Then
                dtHistopathology = New LabResultBLL().GetHistoPathologyResult(bmcslno.Trim, dtPrint.Rows(i).Item("PdSubCode").ToString.Trim, dtPrint.Rows(i).Item("bmccnt").ToString(), "N"c)
                If dtHistopathology IsNot Nothing AndAlso dtHistopathology.Rows.Count > 0 Then
                    HPDLABNO = dtHistopathology.Rows(0).Item("LAB_NO").ToString
                    labcomments = dtHistopathology.Rows(0).Item("HDC_ADDITIONAL").ToString
                    ReceivedDate = objGen.GetDateString(dtHistopathology.Rows(0).Item("HPD_RECVD"), "dd/MM/yyyy")
                    ReportedDate = objGen.GetDateString(dtHistopathology.Rows(0).Item("HPD_REPORTON"), "dd/MM/yyyy")
                End If
            End If
        Next
        ' Removes the trailing commas, turning "'S1','S2'," into "'S1','S2'".
        Dim charsec() As Char = {","c}
        PdSubCodes = PdSubCodesFinal.TrimEnd(charsec)
        BmcP_cnt = BmcP_cntFinal.TrimEnd(charsec)
        Dim labLoc As String = ""
        ' The lab location from the session wins. Without it, the outlet for the hospital is
        ' looked up. The location is used only to load the parameter settings.
        If Not IsNothing(HttpContext.Current.Session("LbCode")) Then
            labLoc = HttpContext.Current.Session("LbCode").ToString.Trim
        Else
            labLoc = New LabResultBLL().GetLabOutLet(HttpContext.Current.Session("HoCode").ToString.Trim).Trim
        End If

        ' The settings are loaded only when the caller passes none. Later steps read
        ' ReceiveddateInsteadofEntryDate and EnableSrvceNosearch from them.
        If IsNothing(_parameterDto) Then
            _parameterDto = New LabResultBLL().GetLabParameter(HttpContext.Current.Session("HoCode"), labLoc)
        End If

        ' Without a cache hit, the patient rows are queried with the bill serial, the count list,
        ' the first row's bmno and the sub code list.
        If Not IsNothing(HttpContext.Current.Session("PreviousBmcSlno")) Then
            ' The cached patient rows are used only for the very bill they were stored for.
            If HttpContext.Current.Session("PreviousBmcSlno").ToString = bmcslno Then
                If Not IsNothing(HttpContext.Current.Session("PreviousData")) Then
                    dtpatinfo = CType(HttpContext.Current.Session("PreviousData"), DataTable)
                Else
                    dtpatinfo = New LabResultBLL().GetPatientInfoInPrint(bmcslno, BmcP_cnt, dtPrint.Rows(0).Item("bmno"), PdSubCodes)
                End If

            Else
                dtpatinfo = New LabResultBLL().GetPatientInfoInPrint(bmcslno, BmcP_cnt, dtPrint.Rows(0).Item("bmno"), PdSubCodes)
            End If
        Else
            dtpatinfo = New LabResultBLL().GetPatientInfoInPrint(bmcslno, BmcP_cnt, dtPrint.Rows(0).Item("bmno"), PdSubCodes)
        End If

        Dim selectcnd As String = ""
        ' A sub code that already contains quotes is used as it stands, so "'X'" gives
        ' [TSC_PDCODESUB]='X'. Otherwise quotes are added. With no sub code, selectcnd stays empty
        ' and the Select below returns every row.
        If pdcodesub.Trim.Length > 0 Then
            If pdcodesub.Contains("'") Then
                selectcnd = "[TSC_PDCODESUB]=" + pdcodesub + ""
            Else
                selectcnd = "[TSC_PDCODESUB]='" + pdcodesub + "'"
            End If

            ' This check always adds quotes. If the sub code is missing from the fetched rows, the
            ' rows are fetched again for prevSlno, using the first PrintData row for that bill. If
            ' that bill has no PrintData row, CopyToDataTable throws to the caller.
            If dtpatinfo.Select("[TSC_PDCODESUB]='" + pdcodesub + "'", "").Count = 0 Then
                Dim dtt As DataTable = dt.Select("[Bmcslno] = '" + prevSlno + "'").CopyToDataTable()
                dtpatinfo = New LabResultBLL().GetPatientInfoInPrint(prevSlno, dtt.Rows(0).Item("bmccnt"), dtt.Rows(0).Item("bmno"), "'" + pdcodesub + "'")
            End If

        End If

        Try
            If Not IsNothing(dtpatinfo) AndAlso dtpatinfo.Rows.Count > 0 Then

                ' String.Replace changes every occurrence at once, so the first selected row fills
                ' each placeholder. Later rows only affect placeholders that earlier rows left in
                ' place.
                For Each Reader As DataRow In dtpatinfo.Select(selectcnd, "")

                    ' DBNull values are written as empty text rather than passed to Replace.
                    _FileData = _FileData.Replace("[PatientNo]", If(Not IsDBNull(Reader("PT_NO")), Reader("PT_NO"), ""))
                    _FileData = _FileData.Replace("[InvoiceNo]", CType(Reader("BM_NO"), String))
                    ' Any trailing dots are trimmed from the salutation and exactly one is added
                    ' back, so "Mr.." and "Mr" both give "Mr." before the name.
                    _FileData = _FileData.Replace("[Name]", CType(Reader("SAC_ALIAS").ToString.TrimEnd("."c) + "." & Reader("PTC_NAME"), String))
                    _FileData = _FileData.Replace("[InvoiceDate]", objGen.GetDateString(CType(Reader("BMD_DATE"), DateTime), "dd/MM/yyyy hh:mm:ss tt"))
                    _FileData = _FileData.Replace("[PatAddress]", Reader("Address").ToString.TrimEnd(","c))
                    ' Codes other than F, M and T, including DBNull, display as "Other".
                    Select Case Reader("PTC_SEX")
                        Case "F"
                            genderdisplay = "Female"
                        Case "M"
                            genderdisplay = "Male"
                        Case "T"
                            genderdisplay = "Transgender"
                        Case Else
                            genderdisplay = "Other"
                    End Select
                    ' Each age part is added after a hyphen, and a leading hyphen is trimmed at
                    ' the end. Years 34 with days 5 gives "34 Yrs-5 Days". Only months 3 gives "3
                    ' Mths".
                    If Not IsDBNull(Reader("PTN_YEARAGE")) Then
                        age = Reader("PTN_YEARAGE") & " Yrs"
                    End If
                    If Not IsDBNull(Reader("PTN_MONTHAGE")) Then
                        age = age & "-" & Reader("PTN_MONTHAGE") & " Mths"
                    End If
                    If Not IsDBNull(Reader("PTN_DAYAGE")) Then
                        age = age & "-" & Reader("PTN_DAYAGE") & " Days"
                    End If
                    ' age is declared outside the loop, so a second row would keep adding to it.
                    ' By then [GenderAge] has already been replaced, so the text does not change.
                    age = age.TrimStart("-"c)
                    _FileData = _FileData.Replace("[GenderAge]", genderdisplay & " / " & age)

                    _FileData = _FileData.Replace("[contactno]", Reader("BMC_MOBILENO").ToString())
                    'displaying fields for other than treeview bills
                    If Not HttpContext.Current.Request("TreeView") = "Y" Then
                        ' These placeholders are filled only when the request is not marked
                        ' TreeView "Y". Missing dates make them empty.
                        If Not IsDBNull(Reader("SECSAMDATE")) Then
                            _FileData = _FileData.Replace("[SampleDate]", objGen.GetDateString(CType(Reader("SECSAMDATE"), DateTime), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[SampleDate]", "")
                        End If
                        If Not IsDBNull(Reader("SAMACCEPTDATE")) Then
                            _FileData = _FileData.Replace("[AcceptDate]", objGen.GetDateString(CType(Reader("SAMACCEPTDATE"), DateTime), "dd/MM/yyyy hh:mm:ss tt"))
                            _FileData = _FileData.Replace("[AcceptDate:]", ":")
                        Else
                            _FileData = _FileData.Replace("[AcceptDate]", "")
                            _FileData = _FileData.Replace("[AcceptDate:]", "")
                        End If
                        _FileData = _FileData.Replace("[RefBy]", CType("Dr." & Reader("DOC_NAME"), String))

                        ' For histopathology with the received-date setting on, [ResultReady] and
                        ' [ResultVerified] get the received and reported dates first. The RSLTEDT
                        ' and RSLTCKT replacements below then find nothing left to replace.
                        If RepTypeFinal.Contains("H") And _parameterDto.ReceiveddateInsteadofEntryDate = "Y" Then
                            _FileData = _FileData.Replace("[ResultReady]", ReceivedDate)
                            _FileData = _FileData.Replace("[ResultVerified]", ReportedDate)
                        ElseIf RepTypeFinal.Contains("H") Then
                            _FileData = _FileData.Replace("[ReceivedDate]", ReceivedDate)
                            _FileData = _FileData.Replace("[ReportDate]", ReportedDate)
                        Else
                            _FileData = _FileData.Replace("[ReceivedDate]", "")
                            _FileData = _FileData.Replace("[ReportDate]", "")
                        End If

                        ' Result entry and check times fill the two placeholders only when the
                        ' histopathology branch above has not already filled them.
                        If Not IsDBNull(Reader("RSLTEDT")) Then
                            _FileData = _FileData.Replace("[ResultReady]", objGen.GetDateString(CType(Reader("RSLTEDT"), DateTime), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultReady]", "")
                        End If
                        If Not IsDBNull(Reader("RSLTCKT")) Then
                            _FileData = _FileData.Replace("[ResultVerified]", objGen.GetDateString(CType(Reader("RSLTCKT"), DateTime), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultVerified]", "")
                        End If
                        ' Every [:] in the text is replaced here, either with ":" or with nothing.
                        ' The later [:] replacements for bed, ward and token therefore have no
                        ' effect, and whether a row has an IP number decides every such colon.
                        If Not IsDBNull(Reader("IP_NO")) Then
                            _FileData = _FileData.Replace("[IP #]", "IP #")
                            _FileData = _FileData.Replace("[:]", ":")
                            _FileData = _FileData.Replace("[IpNo]", CType(Reader("IP_NO"), String))
                            _FileData = _FileData.Replace("[IPOPDIND]", "IPD")
                        Else
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                            _FileData = _FileData.Replace("[IPOPDIND]", "OPD")
                        End If
                        ' Bed and ward labels are filled only for rows with an IP number.
                        ' Otherwise [display] becomes display:none;, which the template can use to
                        ' hide those cells.
                        If Not IsDBNull(Reader("IP_NO")) Then
                            If Not IsDBNull(Reader("BDC_NO")) Then
                                _FileData = _FileData.Replace("[Bed #]", "Bed #")
                                _FileData = _FileData.Replace("[:]", ":")
                                _FileData = _FileData.Replace("[BedNo]", CType(Reader("BDC_NO"), String))
                            Else
                                _FileData = _FileData.Replace("[Bed #]", " ")
                                _FileData = _FileData.Replace("[:]", "")
                                _FileData = _FileData.Replace("[BedNo]", "")
                            End If
                            If Not IsDBNull(Reader("NSC_DESC")) Then
                                _FileData = _FileData.Replace("[Ward]", "Ward")
                                _FileData = _FileData.Replace("[:]", ":")
                                _FileData = _FileData.Replace("[WardName]", CType(Reader("NSC_DESC"), String))
                            Else
                                _FileData = _FileData.Replace("[Ward]", "")
                                _FileData = _FileData.Replace("[:]", "")
                                _FileData = _FileData.Replace("[WardName]", "")
                            End If
                        Else
                            ' [display] is set only on this path. On the IP path it stays in the
                            ' text.
                            _FileData = _FileData.Replace("[display]", "display:none;")
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                            _FileData = _FileData.Replace("[Bed #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[BedNo]", "")
                            _FileData = _FileData.Replace("[Ward]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[WardName]", "")
                        End If

                        ' The patient type is shown only when the row has a patient number. A
                        ' DBNull type becomes empty text through concatenation.
                        If Not IsDBNull(Reader("PT_NO")) Then
                            _FileData = _FileData.Replace("[PatientType]", CType(Reader("PTC_DESC") & "", String))
                        Else
                            _FileData = _FileData.Replace("[PatientType]", "")
                        End If
                        If Not IsDBNull(Reader("DPC_DESC")) Then
                            _FileData = _FileData.Replace("[Dept]", CType(Reader("DPC_DESC"), String))
                        Else
                            _FileData = _FileData.Replace("[Dept]", "")
                        End If
                        If Not IsDBNull(Reader("SMC_SLNO")) Then
                            _FileData = _FileData.Replace("[SampleNo]", CType(Reader("SMC_SLNO"), String))
                        Else
                            _FileData = _FileData.Replace("[SampleNo]", "")
                        End If
                        If Not IsDBNull(Reader("PTD_DOB")) Then
                            _FileData = _FileData.Replace("[DOB]", "DOB")
                            _FileData = _FileData.Replace("[dob:]", ":")
                            _FileData = _FileData.Replace("[dob]", objGen.GetDateString(CType(Reader("PTD_DOB"), DateTime), "dd/MM/yyyy"))
                        Else
                            _FileData = _FileData.Replace("[DOB]", "")
                            _FileData = _FileData.Replace("[dob:]", "")
                            _FileData = _FileData.Replace("[dob]", "")
                        End If
                        ' The service number label and value appear only when the lab setting is
                        ' "Y".
                        If _parameterDto.EnableSrvceNosearch = "Y" Then
                            _FileData = _FileData.Replace("[Service#]", "Service # ")
                            _FileData = _FileData.Replace("[Serv:]", ":")
                            _FileData = _FileData.Replace("[PatService#]", If(Not IsDBNull(Reader("PTC_SERVNO")), Reader("PTC_SERVNO"), ""))
                        Else
                            _FileData = _FileData.Replace("[Service#]", "")
                            _FileData = _FileData.Replace("[Serv:]", "")
                            _FileData = _FileData.Replace("[PatService#]", "")
                        End If
                        ' The lab number row appears only for histopathology with a lab number
                        ' found in the loop above.
                        If RepTypeFinal.Contains("H") And Not HPDLABNO = "" Then
                            _FileData = _FileData.Replace("[tdLabNo]", "Lab No")
                            _FileData = _FileData.Replace("[LabNo:]", ":")
                            _FileData = _FileData.Replace("[LabNo]", HPDLABNO)
                        Else
                            _FileData = _FileData.Replace("[tdLabNo]", "")
                            _FileData = _FileData.Replace("[LabNo:]", "")
                            _FileData = _FileData.Replace("[LabNo]", "")
                        End If
                        ' The comments are HTML-encoded because they come from stored text and are
                        ' inserted into markup that is parsed afterwards.
                        If RepTypeFinal.Contains("H") And Not labcomments = "" Then
                            _FileData = _FileData.Replace("[tdAddComments]", "Additional Comments")
                            _FileData = _FileData.Replace("[AddComments:]", ":")
                            _FileData = _FileData.Replace("[AddComments]", HttpUtility.HtmlEncode(labcomments))
                        Else
                            _FileData = _FileData.Replace("[tdAddComments]", "")
                            _FileData = _FileData.Replace("[AddComments:]", "")
                            _FileData = _FileData.Replace("[AddComments]", "")
                        End If
                        ' Remembers whether the MLC tag was printed, so the insured tag after it
                        ' can be prefixed with "- ".
                        Dim mlchere As Boolean = False
                        If Not IsDBNull(Reader("BMC_MLC")) Then
                            If Reader("BMC_MLC") = "Y" Then
                                _FileData = _FileData.Replace("[MLC]", "<span><b>MLC</b></span>")
                                mlchere = True
                            Else
                                _FileData = _FileData.Replace("[MLC]", "")
                            End If
                        Else
                            _FileData = _FileData.Replace("[MLC]", "")
                        End If
                        ' A DBNull flag reads as "" and prints no insured tag.
                        If Reader("insured").ToString = "Y" Then
                            If mlchere Then
                                _FileData = _FileData.Replace("[Insured]", "<span><b>- Insured</b></span>")
                            Else

                                _FileData = _FileData.Replace("[Insured]", "<span><b>Insured</b></span>")
                            End If
                        Else
                            _FileData = _FileData.Replace("[Insured]", "")
                        End If

                        ' [displayvalue] is always set to none on this path.
                        _FileData = _FileData.Replace("[displayvalue]", "none")

                        ' The token row fills the Patient SID label and value. Its colon was
                        ' already settled by the IP number check.
                        If Not IsDBNull(Reader("OPN_TOKEN")) Then
                            Dim Tokenno As String = CType(Reader("OPN_TOKEN"), String)
                            _FileData = _FileData.Replace("[PatientSid]", "Patient SID")
                            _FileData = _FileData.Replace("[:]", ":")
                            _FileData = _FileData.Replace("[TokenNo]", Tokenno)
                        Else
                            _FileData = _FileData.Replace("[PatientSid]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[TokenNo]", "")
                        End If

                    Else
                        ' Tree view bills blank the rest of the header's printed placeholders;
                        ' those filled earlier in the loop keep their values.
                        _FileData = _FileData.Replace("[SampleDate]", "")
                        ' Sets [IPOPDIND] to OPD, and blanks every other placeholder this branch
                        ' lists.
                        _FileData = _FileData.Replace("[AcceptDate]", "")
                        _FileData = _FileData.Replace("[AcceptDate:]", "")
                        _FileData = _FileData.Replace("[RefBy]", "")
                        _FileData = _FileData.Replace("[ResultReady]", "")
                        _FileData = _FileData.Replace("[ResultVerified]", "")
                        _FileData = _FileData.Replace("[IP #]", "")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[IpNo]", "")
                        _FileData = _FileData.Replace("[IPOPDIND]", "OPD")
                        _FileData = _FileData.Replace("[Bed #]", " ")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[BedNo]", "")
                        _FileData = _FileData.Replace("[Ward]", "")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[WardName]", "")
                        _FileData = _FileData.Replace("[PatientType]", "")
                        _FileData = _FileData.Replace("[Dept]", "")
                        _FileData = _FileData.Replace("[SampleNo]", "")
                        _FileData = _FileData.Replace("[MLC]", "")
                        _FileData = _FileData.Replace("[Insured]", "")

                        _FileData = _FileData.Replace("[Dept./Unit]", "")
                        _FileData = _FileData.Replace("[PatType]", "")
                        _FileData = _FileData.Replace("[DOB]", "")
                        _FileData = _FileData.Replace("[dob:]", "")
                        _FileData = _FileData.Replace("[dob]", "")
                        _FileData = _FileData.Replace("[Service#]", "")
                        _FileData = _FileData.Replace("[Serv:]", "")
                        _FileData = _FileData.Replace("[PatService#]", "")
                        _FileData = _FileData.Replace("[tdLabNo]", "")
                        _FileData = _FileData.Replace("[LabNo:]", "")
                        _FileData = _FileData.Replace("[LabNo]", "")
                        _FileData = _FileData.Replace("[tdAddComments]", "")
                        _FileData = _FileData.Replace("[AddComments:]", "")
                        _FileData = _FileData.Replace("[AddComments]", "")
                        _FileData = _FileData.Replace("[PatientSid]", "")
                        _FileData = _FileData.Replace("[TokenNo]", "")

                    End If
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starts a new page in the document and sets myNewPage, so the next OnStartPage uses the
    ''' continuation header. Errors are logged.
    ''' </summary>
    Public Sub newPage(ByVal document As Document)
        Dim objGen As New GenFunction
        Try
            document.NewPage()
            myNewPage = True
        Catch ex As Exception
            objGen.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the one-argument version and also sets IsCombined, which then stays True
    ''' for the rest of the document, whatever the value of combined.
    ''' </summary>
    Public Sub newPage(ByVal document As Document, ByVal combined As Boolean)
        Dim objGen As New GenFunction
        Try
            document.NewPage()
            myNewPage = True
            IsCombined = True
        Catch ex As Exception
            objGen.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


End Class
