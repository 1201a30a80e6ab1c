Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Out-patient consultations; the print only creates it.</summary>
    Public Class OpConsultBLL
    End Class

End Namespace
