Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>In-patient stays.</summary>
    Public Class InPatientBLL

        ''' <summary>IP_NO, BDC_NO and Nursing_Station of the stay. Callers pass "" as second argument.</summary>
        Public Function GetPatientBedInfoById(ByVal ipNo As String, ByVal arg2 As String) As DataTable
            Return GetTable("SELECT ip_no, bdc_no, nsc_desc AS nursing_station FROM inpatient WHERE ip_no = @p0", ipNo)
        End Function

    End Class

End Namespace
