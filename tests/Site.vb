Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports ZXing

' One test rewrites the site's web.config, which restarts the application: no test may run beside it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Requests the page as its host serves it (run.sh test sets LABRESULT_URL).</summary>
Public Module Site

    ' No cookies: every request starts its own session, as each job's first request does. A request that meets
    ' the application restarting never gets an answer, hence the timeout.
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.UseCookies = False}) With {.Timeout = TimeSpan.FromSeconds(20)}

    Public ReadOnly Property BaseUrl As String
        Get
            Return If(Environment.GetEnvironmentVariable("LABRESULT_URL"), "http://127.0.0.1:8080")
        End Get
    End Property

    ''' <summary>The served web root (src/ of the work tree that holds the tests).</summary>
    Public ReadOnly Property SiteFolder As String
        Get
            Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Do Until File.Exists(Path.Combine(folder.FullName, "src", "web.config"))
                folder = folder.Parent
            Loop
            Return Path.Combine(folder.FullName, "src")
        End Get
    End Property

    ''' <summary>The bytes the page answers for the query string (hospital H1 and user U1 unless it names a hospital).</summary>
    Public Function Fetch(query As String) As Byte()
        If Not query.Contains("HoCode=") Then query = "HoCode=H1&usercode=U1&" & query
        Return FetchUrl(BaseUrl & "/LabResult/ResultPrintPreview.aspx?" & query)
    End Function

    Public Function FetchUrl(url As String) As Byte()
        Return Client.GetByteArrayAsync(url).Result
    End Function

    Public Function AsText(data As Byte()) As String
        Return Text.Encoding.UTF8.GetString(data)
    End Function

    Public Function OpenPdf(data As Byte(), Optional password As String = Nothing) As PdfDocument
        Assert.True(AsText(data).StartsWith("%PDF-"), "not a PDF: " & Left(AsText(data), 300))
        Return PdfDocument.Open(data, New ParsingOptions With {.Password = password})
    End Function

    ''' <summary>The words of each page of the PDF, joined by single spaces.</summary>
    Public Function PageTexts(data As Byte(), Optional password As String = Nothing) As List(Of String)
        Using doc = OpenPdf(data, password)
            Return doc.GetPages().Select(Function(p) String.Join(" ", p.GetWords().Select(Function(w) w.Text))).ToList()
        End Using
    End Function

    Public Function PdfPages(query As String) As List(Of String)
        Return PageTexts(Fetch(query))
    End Function

    Public Function PdfText(query As String) As String
        Return String.Join(" ", PdfPages(query))
    End Function

    ''' <summary>The signature images (the 8-bit ones) of the PDF the page answers for the query.</summary>
    Public Function SignatureImages(query As String) As Integer
        Using doc = OpenPdf(Fetch(query))
            Return doc.GetPages().Sum(Function(page) page.GetImages().Count(Function(image) image.BitsPerComponent = 8))
        End Using
    End Function

    ''' <summary>Asserts that part stands in text exactly once.</summary>
    Public Sub AssertOnce(text As String, part As String)
        Assert.Single(Regex.Matches(text, Regex.Escape(part)).Cast(Of Object))
    End Sub

    ''' <summary>The texts of the QR codes (1-bit images) on the first page of the PDF.</summary>
    Public Function QrLinks(data As Byte()) As List(Of String)
        Dim links As New List(Of String)
        Dim hints As New Dictionary(Of DecodeHintType, Object) From {{DecodeHintType.PURE_BARCODE, True}}
        Using doc = OpenPdf(data)
            For Each image In doc.GetPage(1).GetImages()
                Dim packed As Memory(Of Byte) = Nothing
                If image.BitsPerComponent <> 1 OrElse Not image.TryGetBytesAsMemory(packed) Then Continue For
                Dim width = image.WidthInSamples, height = image.HeightInSamples, stride = (width + 7) \ 8
                Dim bits = packed.ToArray(), pixels(width * height - 1) As Byte
                For y = 0 To height - 1
                    For x = 0 To width - 1
                        pixels(y * width + x) = If((bits(y * stride + x \ 8) >> (7 - x Mod 8) And 1) = 1, 255, 0)
                    Next
                Next
                Dim bitmap As New BinaryBitmap(New Common.HybridBinarizer(New RGBLuminanceSource(pixels, width, height, RGBLuminanceSource.BitmapFormat.Gray8)))
                Dim result = New QrCode.QRCodeReader().decode(bitmap, hints)
                If result IsNot Nothing Then links.Add(result.Text)
            Next
        End Using
        Return links
    End Function

    ''' <summary>Asks the page to mail (query), which must answer S, and returns the PDF of the new mail to the address.</summary>
    Public Function MailedPdf(query As String, address As String) As Byte()
        Dim folder = Path.Combine(SiteFolder, "App_Data", "Mail")
        Dim before = If(Directory.Exists(folder), Directory.GetFiles(folder, "*.eml"), {})
        Assert.Equal("S", AsText(Fetch(query)))
        Return MailAttachment(Directory.GetFiles(folder, "*.eml").Except(before).Single(Function(f) File.ReadAllText(f).Contains("To: " & address)))
    End Function

    ''' <summary>The PDF attached to the .eml file.</summary>
    Public Function MailAttachment(eml As String) As Byte()
        Dim part = Regex.Match(File.ReadAllText(eml), "filename=Lab_Result\.pdf\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)")
        Assert.True(part.Success, "no Lab_Result.pdf in " & eml)
        Return Convert.FromBase64String(part.Groups(1).Value)
    End Function

    ''' <summary>Runs check until it passes, for a minute at most (the application restarts after web.config changes).</summary>
    Public Sub Eventually(check As Action)
        Dim deadline = Date.Now.AddSeconds(60)
        Do
            Try
                check()
                Return
            Catch ex As Exception When Date.Now < deadline
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>Runs check (see Eventually) while web.config sets the app setting key to value, then restores the file.</summary>
    Public Sub WithAppSetting(key As String, value As String, check As Action)
        Dim config = Path.Combine(SiteFolder, "web.config")
        Dim original = File.ReadAllText(config)
        Try
            File.WriteAllText(config, Regex.Replace(original, "(key=""" & key & """ value="")[^""]*", "${1}" & value))
            ' A request that comes while the application unloads gets no answer: let it unload first.
            Threading.Thread.Sleep(3000)
            Eventually(check)
        Finally
            File.WriteAllText(config, original)
            Threading.Thread.Sleep(3000)
        End Try
    End Sub

End Module
