' Stands in for XMLWorker (iTextSharp.tool.xml), which no package registry serves. iTextSharp 5 declares this
' interface in its core; iTextSharp.LGPLv2.Core has none, so it is declared here for CssAppliersImpl's constructor.

Namespace iTextSharp.text

    ''' <summary>What CssAppliersImpl is made with: an XMLWorkerFontProvider.</summary>
    Public Interface IFontProvider
    End Interface

End Namespace
