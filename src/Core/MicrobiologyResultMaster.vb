Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Stain and resistance details of one microbiology result. Nothing or "" means absent.</summary>
    Public Class MicrobiologyResultMaster
        ''' <summary>
        ''' Read from fluorescentstain of the first matching micro_result row; a NULL column becomes
        ''' "".
        ''' </summary>
        Public Property FlouresantStainDesc As String
        Public Property SpecialStainDesc As String
        Public Property MicroscopyDesc As String
        Public Property PusCellsDesc As String
        Public Property EpithelialCellsDesc As String
        Public Property GramStainDesc As String
        Public Property ZiehlNeelsenDesc As String
        Public Property GradingDesc As String
        ''' <summary>
        ''' Starts empty, so it is never Nothing; filled in mro_slot order.
        ''' </summary>
        Public Property MicroAgentList As New List(Of MicroAgentDetails)
    End Class

End Namespace
