Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Doctors.</summary>
    Public Class DoctorBLL

        ''' <summary>DoCode, DocName, DocQualification, DocSpeciality (never NULL) of every doctor.</summary>
        Public Function RetrieveAsDt() As DataTable
            Return GetTable("SELECT do_code AS ""DoCode"", doc_name AS ""DocName"", docqul AS ""DocQualification"", " &
                            "COALESCE(spc_desc, '') AS ""DocSpeciality"" FROM doctor ORDER BY do_code")
        End Function

        ''' <summary>SIG (PNG bytes) of the doctor; no row when there is no signature.</summary>
        Public Function GetDoctorSignature(ByVal doCode As String) As DataTable
            Return GetTable("SELECT sig FROM doctor WHERE do_code = @p0 AND sig IS NOT NULL", doCode)
        End Function

    End Class

End Namespace
