Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Request of LabResultBLL.GetFreeFormResult: the bill, its count list and its sub-test list.</summary>
    Public Class FreeFormDTO
        Public Property BMC_SLNO As String
        Public Property BMC_CNT As String
        Public Property PD_CODE As String
        Public Property Fprint As String
    End Class

End Namespace
