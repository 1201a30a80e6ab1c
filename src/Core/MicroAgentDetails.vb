Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Resistance details of one organism (Organism holds its code).</summary>
    Public Class MicroAgentDetails
        ''' <summary>
        ''' Set from or_code; GetExistingMicrobiologyResult fills each property with ToString, so a
        ''' NULL column arrives as "".
        ''' </summary>
        Public Property Organism As String
        Public Property BetaLactamaseDesc As String
        Public Property ESBLDesc As String
        Public Property ProbableContaminantDesc As String
        Public Property VREDesc As String
        Public Property CarbapenemaseDesc As String
        Public Property AMPCDesc As String
        Public Property MethicillinResistanceDesc As String
        Public Property MetallobetalactamaseDesc As String
        ''' <summary>
        ''' One object per micro_organism row, added in mro_slot order.
        ''' </summary>
        Public Property InducibleClindamycinResistanceDesc As String
    End Class

End Namespace
