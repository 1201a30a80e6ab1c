Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Bills.</summary>
    Public Class BillingBLL

        ''' <summary>PRD_date, the lab request date of the patient's bill as text (dd/MM/yyyy hh:mm AM); no row without one.</summary>
        Public Function GetLabRequestDetails(ByVal bmcslno As String, ByVal ptNo As String) As DataTable
            Return GetTable("SELECT to_char(prd_date, 'DD/MM/YYYY HH12:MI AM') AS prd_date FROM bill " &
                            "WHERE bmc_slno = @p0 AND pt_no = @p1 AND prd_date IS NOT NULL", bmcslno, ptNo)
        End Function

    End Class

End Namespace
