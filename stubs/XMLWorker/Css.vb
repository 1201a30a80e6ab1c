' Stands in for XMLWorker (iTextSharp.tool.xml), which no package registry serves: only the members the page calls.
Imports System.Text.RegularExpressions

Namespace iTextSharp.tool.xml.css

    ''' <summary>A style sheet, as XMLWorkerHelper.GetCSS reads it.</summary>
    Public Interface ICssFile
    End Interface

    ''' <summary>
    ''' The rules of a style sheet whose selector is a tag, a class or tag.class, as HtmlWorker's StyleSheet can carry them.
    ''' Rules with other selectors (descendants, ids, pseudo-classes, @page ...) are left out; rules inside @media count.
    ''' </summary>
    Friend Class CssFile
        Implements ICssFile

        ''' <summary>Selector in lower case ("td", ".name", "td.name") and its declarations, in the order of the file.</summary>
        Friend ReadOnly Rules As New Dictionary(Of String, String)

        Friend Sub New(ByVal text As String)
            text = Regex.Replace(text, "/\*.*?\*/", "", RegexOptions.Singleline)
            For Each block As String In text.Split("}"c)
                Dim open As Integer = block.LastIndexOf("{"c)
                If open < 0 Then Continue For
                Dim selectors As String = block.Substring(0, open)
                selectors = selectors.Substring(selectors.LastIndexOf("{"c) + 1)
                For Each selector As String In selectors.Split(","c)
                    selector = selector.Trim().ToLowerInvariant()
                    If Regex.IsMatch(selector, "^([a-z][a-z0-9]*|[a-z0-9]*\.[a-z0-9_-]+)$") Then
                        Dim declarations As String = Nothing
                        Rules.TryGetValue(selector, declarations)
                        Rules(selector) = declarations & block.Substring(open + 1) & ";"
                    End If
                Next
            Next
        End Sub

    End Class

    ''' <summary>The style sheets a pipeline applies.</summary>
    Public Class StyleAttrCSSResolver

        Friend ReadOnly Files As New List(Of CssFile)

        Public Sub AddCss(ByVal file As ICssFile)
            Files.Add(DirectCast(file, CssFile))
        End Sub

        Public Sub Clear()
            Files.Clear()
        End Sub

    End Class

End Namespace
