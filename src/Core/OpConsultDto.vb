Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Out-patient consultation; the print only creates it.</summary>
    Public Class OpConsultDto
    End Class

End Namespace
