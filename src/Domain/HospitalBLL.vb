Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Hospitals.</summary>
    Public Class HospitalBLL

        ''' <summary>
        ''' HospitalName, HospitalAddress1..4, HospitalPhone, HospitalEmail of every hospital, that of Session("HoCode")
        ''' first (callers read row 0).
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Dim hoCode As Object = Nothing
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then hoCode = HttpContext.Current.Session("HoCode")
            Return GetTable("SELECT ho_code, hospitalname, hospitaladdress1, hospitaladdress2, hospitaladdress3, hospitaladdress4, " &
                            "hospitalphone, hospitalemail FROM hospital ORDER BY ho_code = @p0 DESC, ho_code", If(hoCode, "").ToString)
        End Function

    End Class

End Namespace
