Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Out-patient consultation.</summary>
    Public Class OpConsultDto
    End Class

End Namespace
