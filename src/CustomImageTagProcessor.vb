' Turns HTML img tags whose src is an inline data:image URI into PDF image elements by decoding
' the Base64 payload and applying CSS, while any other src goes to the inherited image handling. A
' missing or empty src yields an empty element list.
Imports iTextSharp.text
Imports iTextSharp.tool.xml
Imports iTextSharp.tool.xml.html
Imports iTextSharp.tool.xml.pipeline.html
Imports System.Collections.Concurrent

Public Class CustomImageTagProcessor
    Inherits iTextSharp.tool.xml.html.Image

    Public Overrides Function [End](ctx As IWorkerContext, ByVal tag As iTextSharp.tool.xml.Tag, ByVal currentContent As System.Collections.Generic.IList(Of iTextSharp.text.IElement)) As System.Collections.Generic.IList(Of iTextSharp.text.IElement)
        Dim attributes As IDictionary(Of String, String) = tag.Attributes
        Dim src As String = Nothing
        Dim found = attributes.TryGetValue(HTML.Attribute.SRC, src)

        If Not found Then
            ' A missing src attribute produces no elements rather than an error.
            Return New List(Of IElement)(1)
        End If
        If String.IsNullOrEmpty(src) Then
            Return New List(Of IElement)(1)
        End If
        If InStr(src, "/") = 0 Then
            src = src & "/"
        End If
        If src.StartsWith("data:image/", StringComparison.InvariantCultureIgnoreCase) Then 'data:image/gif;base64,R0lGODlhAQABAPABAP///wAAACH5BAEKAAAALAAAAAABAAEAAAICRAEAOw==
            ' Everything after the first comma is decoded, so "data:image/png;base64,AAAA" yields
            ' "AAAA"; malformed Base64 makes FromBase64String throw.
            Dim base64Data As String = src.Substring(src.IndexOf(",") + 1)
            Dim imagedata As Byte() = Convert.FromBase64String(base64Data)
            Dim pdfImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(imagedata)
            Dim list As List(Of IElement) = New List(Of IElement)()
            Dim htmlPipelineContext As HtmlPipelineContext = GetHtmlPipelineContext(ctx)
            ' CSS is applied twice: first to the image, then to a Chunk wrapping it with zero
            ' offsets and leading adjustment enabled, so the image flows inline.
            list.Add(GetCssAppliers().Apply(New Chunk(DirectCast(GetCssAppliers().Apply(pdfImage, tag, htmlPipelineContext), iTextSharp.text.Image), 0, 0, True), tag, htmlPipelineContext))
            Return list
        Else
            Return MyBase.End(ctx, tag, currentContent)
        End If
    End Function

End Class
