' Stands in for XMLWorker (iTextSharp.tool.xml), which no package registry serves: only the members the page calls.
' iTextSharp.LGPLv2.Core's HtmlWorker turns the HTML into elements.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.util
Imports iTextSharp.text
Imports iTextSharp.text.html
Imports iTextSharp.text.html.simpleparser
Imports iTextSharp.text.pdf
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.pipeline.end
Imports iTextSharp.tool.xml.pipeline.html

Namespace iTextSharp.tool.xml.parser

    Public Class XMLParser

        Private ReadOnly worker As XMLWorker

        Public Sub New(ByVal isHtml As Boolean, ByVal worker As XMLWorker)
            Me.worker = worker
        End Sub

        ''' <summary>
        ''' Turns the HTML into elements and adds them to the Document of the PdfWriterPipeline. The rules of the
        ''' resolver's style sheets and of the page's own style blocks apply.
        ''' </summary>
        Public Sub Parse(ByVal reader As TextReader)
            Dim cssPipeline As CssResolverPipeline = DirectCast(worker.Chain, CssResolverPipeline)
            Dim htmlPipeline As HtmlPipeline = DirectCast(cssPipeline.NextPipeline, HtmlPipeline)
            Dim pdfPipeline As PdfWriterPipeline = DirectCast(htmlPipeline.NextPipeline, PdfWriterPipeline)
            Dim html As String = reader.ReadToEnd()
            Dim sheets As New List(Of CssFile)(cssPipeline.Resolver.Files)
            For Each m As Match In Regex.Matches(html, "<style\b[^>]*>(.*?)</style\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                sheets.Add(New CssFile(m.Groups(1).Value))
            Next
            ' HtmlWorker would print the text of these.
            html = Regex.Replace(html, "<(style|script|title)\b[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' A < that starts no tag, end tag, comment or declaration is text; HtmlWorker would take it for a tag.
            html = Regex.Replace(html, "<(?!/?[A-Za-z]|!)", "&lt;")
            Dim htmlWorker As New PageHtmlWorker(sheets, htmlPipeline.Context)
            htmlWorker.Write(html, pdfPipeline.Document)
        End Sub

        ''' <summary>Nothing is held back: Parse has already added everything to the document.</summary>
        Public Sub Flush()
        End Sub

    End Class

    ''' <summary>
    ''' HtmlWorker with the rules of the style sheets, and with every img handed to the processor that the pipeline's tag
    ''' factory has for "img": the image of the element it returns is the one HtmlWorker places, with that element's
    ''' attributes.
    ''' </summary>
    Friend Class PageHtmlWorker
        Inherits HtmlWorker
        Implements IImageProvider

        Private ReadOnly sheets As List(Of CssFile)
        Private ReadOnly context As HtmlPipelineContext
        ' The image of the img tag being handed on, and the Chunk of each image as its processor made it.
        Private image As iTextSharp.text.Image
        Private ReadOnly chunks As New Dictionary(Of iTextSharp.text.Image, Chunk)

        Friend Sub New(ByVal sheets As List(Of CssFile), ByVal context As HtmlPipelineContext)
            MyBase.New(Nothing)
            Me.sheets = sheets
            Me.context = context
            ' As in HtmlWorker.ParseToList, the elements are collected in ObjectList.
            Document = Me
            ObjectList = New List(Of IElement)()
            Dim props As New NullValueDictionary(Of String, Object)
            props("img_provider") = Me
            InterfaceProps = props
        End Sub

        ''' <summary>Turns the HTML into elements and adds them to the document.</summary>
        Friend Sub Write(ByVal html As String, ByVal pdf As iTextSharp.text.Document)
            Parse(New StringReader(html))
            For Each element As IElement In ObjectList
                Mend(element)
                pdf.Add(element)
            Next
        End Sub

        Public Overrides Sub StartElement(ByVal tag As String, ByVal h As INullValueDictionary(Of String, String))
            ' Tag rules, class rules, tag.class rules, then the style attribute: HtmlWorker reads the style attribute,
            ' where a later declaration wins.
            Dim style As New StringBuilder()
            Dim classes As String() = If(h("class"), "").ToLowerInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            AddRules(style, tag)
            For Each name As String In classes
                AddRules(style, "." & name)
            Next
            For Each name As String In classes
                AddRules(style, tag & "." & name)
            Next
            style.Append(h("style"))
            If style.Length > 0 Then h("style") = style.ToString()
            ' A cell's colspan is its own: HtmlWorker's IncCell reads it through the chain, from the cell around it if need be.
            If (tag = "td" OrElse tag = "th") AndAlso h("colspan") Is Nothing Then h("colspan") = "1"

            If tag = "img" AndAlso h("src") IsNot Nothing Then
                ' HtmlWorker sizes an image by the width and height attributes only.
                Dim css As Properties = Markup.ParseAttributes(style.ToString())
                If h("width") Is Nothing AndAlso css("width") IsNot Nothing Then h("width") = css("width")
                If h("height") Is Nothing AndAlso css("height") IsNot Nothing Then h("height") = css("height")
                Dim processor As iTextSharp.tool.xml.html.Image = context.Factory.Processors(tag)
                processor.Appliers = context.Appliers
                image = Nothing
                For Each element As IElement In processor.End(context, New Tag(New Dictionary(Of String, String)(h)), New List(Of IElement)())
                    If TypeOf element Is Chunk AndAlso DirectCast(element, Chunk).GetImage() IsNot Nothing Then
                        image = DirectCast(element, Chunk).GetImage()
                        chunks(image) = DirectCast(element, Chunk)
                        Exit For
                    End If
                    If TypeOf element Is iTextSharp.text.Image Then
                        image = DirectCast(element, iTextSharp.text.Image)
                        Exit For
                    End If
                Next
                ' No image: the tag adds nothing.
                If image Is Nothing Then Return
            End If
            MyBase.StartElement(tag, h)
        End Sub

        Private Sub AddRules(ByVal style As StringBuilder, ByVal selector As String)
            Dim declarations As String = Nothing
            For Each sheet As CssFile In sheets
                If sheet.Rules.TryGetValue(selector, declarations) Then style.Append(declarations)
            Next
        End Sub

        ''' <summary>HtmlWorker asks here for the image of the img tag that StartElement has just handed on.</summary>
        Public Function GetImage(ByVal src As String, ByVal h As INullValueDictionary(Of String, String), ByVal cprops As ChainedProperties, ByVal doc As IDocListener) As iTextSharp.text.Image Implements IImageProvider.GetImage
            Return image
        End Function

        ''' <summary>
        ''' HtmlWorker wraps an image in a Chunk of its own, which keeps the leading of the line, so the image would reach
        ''' over the lines above. Such a Chunk takes the attributes of the processor's Chunk, whose leading follows the image.
        ''' </summary>
        Private Sub Mend(ByVal element As IElement)
            If TypeOf element Is Chunk Then
                Dim made As Chunk = Nothing
                Dim img As iTextSharp.text.Image = DirectCast(element, Chunk).GetImage()
                If img IsNot Nothing AndAlso chunks.TryGetValue(img, made) Then DirectCast(element, Chunk).Attributes = made.Attributes
            ElseIf TypeOf element Is Phrase Then
                For Each item As IElement In DirectCast(element, Phrase)
                    Mend(item)
                Next
            ElseIf TypeOf element Is List Then
                For Each item As IElement In DirectCast(element, List).Items
                    Mend(item)
                Next
            ElseIf TypeOf element Is PdfPTable Then
                For Each row As PdfPRow In DirectCast(element, PdfPTable).Rows
                    For Each cell As PdfPCell In row.GetCells()
                        If cell IsNot Nothing AndAlso cell.CompositeElements IsNot Nothing Then
                            For Each item As IElement In cell.CompositeElements
                                Mend(item)
                            Next
                        End If
                    Next
                Next
            End If
        End Sub

    End Class

End Namespace
