' Stands in for XMLWorker (iTextSharp.tool.xml), which no package registry serves: only the members the page
' calls. The work is done by iTextSharp.LGPLv2.Core's HtmlWorker (see parser.XMLParser).
Imports System.IO
Imports iTextSharp.tool.xml.css

Namespace iTextSharp.tool.xml

    ''' <summary>The context handed to the tag processors (an HtmlPipelineContext).</summary>
    Public Interface IWorkerContext
    End Interface

    ''' <summary>A stage of the chain CssResolverPipeline, HtmlPipeline, PdfWriterPipeline.</summary>
    Public Interface IPipeline
    End Interface

    ''' <summary>An HTML tag as a tag processor sees it.</summary>
    Public Class Tag

        Friend Sub New(ByVal attributes As IDictionary(Of String, String))
            Me.Attributes = attributes
        End Sub

        Public ReadOnly Property Attributes As IDictionary(Of String, String)

    End Class

    ''' <summary>Holds the pipeline chain for the XMLParser that reads the HTML.</summary>
    Public Class XMLWorker

        Friend ReadOnly Chain As IPipeline

        Public Sub New(ByVal pipeline As IPipeline, ByVal parseHtml As Boolean)
            Chain = pipeline
        End Sub

        ''' <summary>Nothing is left to do: XMLParser.Parse has already added everything to the document.</summary>
        Public Sub Close()
        End Sub

    End Class

    Public Class XMLWorkerHelper

        ''' <summary>Reads a style sheet (the stream is read to its end and closed).</summary>
        Public Shared Function GetCSS(ByVal inp As Stream) As ICssFile
            Using reader As New StreamReader(inp)
                Return New CssFile(reader.ReadToEnd())
            End Using
        End Function

    End Class

    ''' <summary>The fonts are those of HtmlWorker, which takes them from FontFactory; nothing is kept here.</summary>
    Public Class XMLWorkerFontProvider
        Implements iTextSharp.text.IFontProvider
    End Class

End Namespace
