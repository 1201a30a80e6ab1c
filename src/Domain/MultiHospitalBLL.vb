Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Hospital settings of a multi-hospital site.</summary>
    Public Class MultiHospitalBLL

        ''' <summary>
        ''' MH_Code, HospitalName, MultiStaticIP (base URL of the QR links) of the hospitals matching the criteria,
        ''' whose field names are those columns (e.g. "MH_Code").
        ''' </summary>
        Public Function RetrieveAsDt(ByVal criteria As Criteria) As DataTable
            Dim values As New List(Of Object)
            Return GetTable("SELECT * FROM (SELECT ho_code AS mh_code, hospitalname, multistaticip FROM hospital) h" &
                            criteria.ToWhereClause(values) & " ORDER BY mh_code", values.ToArray)
        End Function

    End Class

End Namespace
