' Stands in for XMLWorker (iTextSharp.tool.xml), which no package registry serves: only the members the page calls.
Imports iTextSharp.text
Imports iTextSharp.tool.xml.pipeline.html

Namespace iTextSharp.tool.xml.html

    Public Class HTML

        Public Class Tag
            Public Const IMG As String = "img"
        End Class

        Public Class Attribute
            Public Const SRC As String = "src"
        End Class

    End Class

    ''' <summary>Turns an element into its styled form; CssAppliersImpl is the one kind.</summary>
    Public Interface CssAppliers
        Function Apply(ByVal e As IElement, ByVal t As Tag, ByVal ctx As HtmlPipelineContext) As IElement
    End Interface

    Public Class CssAppliersImpl
        Implements CssAppliers

        ''' <summary>The fonts are HtmlWorker's own, so the provider is not kept.</summary>
        Public Sub New(ByVal fontProvider As IFontProvider)
        End Sub

        ''' <summary>
        ''' Returns the element as it is. The tag's CSS goes to HtmlWorker with the tag (its style attribute, and width and
        ''' height for an img), and HtmlWorker applies it when it places the element.
        ''' </summary>
        Public Function Apply(ByVal e As IElement, ByVal t As Tag, ByVal ctx As HtmlPipelineContext) As IElement Implements CssAppliers.Apply
            Return e
        End Function

    End Class

    ''' <summary>The tag processors of a pipeline. Only img has one; HtmlWorker handles every other tag itself.</summary>
    Public Class DefaultTagProcessorFactory

        Friend ReadOnly Processors As New Dictionary(Of String, Image)

        Public Sub AddProcessor(ByVal tag As String, ByVal processor As Image)
            Processors(tag) = processor
        End Sub

        Public Sub RemoveProcessor(ByVal tag As String)
            Processors.Remove(tag)
        End Sub

    End Class

    Public Class Tags

        ''' <summary>A new factory on every call, with an Image processor for img.</summary>
        Public Shared Function GetHtmlTagProcessorFactory() As DefaultTagProcessorFactory
            Dim factory As New DefaultTagProcessorFactory()
            factory.AddProcessor(HTML.Tag.IMG, New Image())
            Return factory
        End Function

    End Class

    ''' <summary>The processor of img tags: End makes the elements of a tag whose src is a file path or URL.</summary>
    Public Class Image

        ''' <summary>Set from the pipeline's context before End is called.</summary>
        Friend Appliers As CssAppliers

        Public Overridable Function [End](ByVal ctx As IWorkerContext, ByVal tag As Tag, ByVal currentContent As IList(Of IElement)) As IList(Of IElement)
            Dim htmlPipelineContext As HtmlPipelineContext = GetHtmlPipelineContext(ctx)
            Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(tag.Attributes(HTML.Attribute.SRC))
            Dim list As New List(Of IElement)
            list.Add(GetCssAppliers().Apply(New Chunk(DirectCast(GetCssAppliers().Apply(img, tag, htmlPipelineContext), iTextSharp.text.Image), 0, 0, True), tag, htmlPipelineContext))
            Return list
        End Function

        Public Function GetHtmlPipelineContext(ByVal ctx As IWorkerContext) As HtmlPipelineContext
            Return DirectCast(ctx, HtmlPipelineContext)
        End Function

        Public Function GetCssAppliers() As CssAppliers
            Return Appliers
        End Function

    End Class

End Namespace
