Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Menu rights of the users.</summary>
    Public Class MenuBLL

        ''' <summary>
        ''' CMENU_UNIQUEID and CMENU_DESC of every right the user holds in the hospital for the module and menu type
        ''' (e.g. "LR", "S"). The user is found by code; userName and extra are not needed.
        ''' </summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleCode As String, ByVal menuType As String, ByVal extra As String) As DataTable
            Return GetTable("SELECT r.cmenu_uniqueid, m.cmenu_desc FROM user_rights r JOIN menu m ON m.cmenu_uniqueid = r.cmenu_uniqueid " &
                            "WHERE r.ho_code = @p0 AND r.us_code = @p1 AND m.cmenu_module = @p2 AND m.cmenu_type = @p3 ORDER BY r.cmenu_uniqueid",
                            hoCode, userCode, moduleCode, menuType)
        End Function

    End Class

End Namespace
