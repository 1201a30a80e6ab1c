' Stands in for XMLWorker (iTextSharp.tool.xml), which no package registry serves: only the members the page calls.
' The three stages only hold what XMLParser.Parse needs: the style sheets, the HTML context and the document.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.html

Namespace iTextSharp.tool.xml.pipeline.css

    Public Class CssResolverPipeline
        Implements IPipeline

        Friend ReadOnly Resolver As StyleAttrCSSResolver
        Friend ReadOnly NextPipeline As IPipeline

        Public Sub New(ByVal cssResolver As StyleAttrCSSResolver, ByVal [next] As IPipeline)
            Resolver = cssResolver
            NextPipeline = [next]
        End Sub

    End Class

End Namespace

Namespace iTextSharp.tool.xml.pipeline.html

    ''' <summary>The tag factory and CSS appliers of a pipeline; it is also the context the tag processors get.</summary>
    Public Class HtmlPipelineContext
        Implements IWorkerContext

        Friend ReadOnly Appliers As CssAppliers
        Friend Factory As DefaultTagProcessorFactory

        Public Sub New(ByVal cssAppliers As CssAppliers)
            ' The pipelines that pass Nothing get appliers too, as the img processors call them.
            Appliers = If(cssAppliers, New CssAppliersImpl(New XMLWorkerFontProvider()))
        End Sub

        Public Function SetTagFactory(ByVal tagFactory As DefaultTagProcessorFactory) As HtmlPipelineContext
            Factory = tagFactory
            Return Me
        End Function

        ''' <summary>HtmlWorker skips the tags it does not know and keeps their text, which is what True asks for.</summary>
        Public Function SetAcceptUnknown(ByVal acceptUnknown As Boolean) As HtmlPipelineContext
            Return Me
        End Function

        ''' <summary>HtmlWorker makes no bookmarks, so the setting has no effect.</summary>
        Public Function AutoBookmark(ByVal bookmark As Boolean) As HtmlPipelineContext
            Return Me
        End Function

    End Class

    Public Class HtmlPipeline
        Implements IPipeline

        Friend ReadOnly Context As HtmlPipelineContext
        Friend ReadOnly NextPipeline As IPipeline

        Public Sub New(ByVal hpc As HtmlPipelineContext, ByVal [next] As IPipeline)
            Context = hpc
            NextPipeline = [next]
        End Sub

    End Class

End Namespace

Namespace iTextSharp.tool.xml.pipeline.end

    Public Class PdfWriterPipeline
        Implements IPipeline

        Friend ReadOnly Document As Document

        Public Sub New(ByVal doc As Document, ByVal writer As PdfWriter)
            Document = doc
        End Sub

    End Class

End Namespace
