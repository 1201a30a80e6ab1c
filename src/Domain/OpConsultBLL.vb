Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Out-patient consultations.</summary>
    Public Class OpConsultBLL
    End Class

End Namespace
