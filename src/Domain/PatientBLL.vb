Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Patients.</summary>
    Public Class PatientBLL

        ''' <summary>PT_NO, PTC_TITLE, PTC_PTNAME, PTC_EMAIL of the patient. Callers pass "" for the other arguments.</summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal arg2 As String, ByVal arg3 As String, ByVal arg4 As String, ByVal arg5 As String) As DataTable
            Return GetTable("SELECT pt_no, sac_alias AS ptc_title, ptc_name AS ptc_ptname, ptc_email FROM patient WHERE pt_no = @p0", ptNo)
        End Function

    End Class

End Namespace
