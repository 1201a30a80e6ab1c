Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Lab result data of the print: settings, technicians, patient header, generic results, print status.
    ''' Code lists are taken quoted ('1','2') or bare (1,2). The department result queries are in
    ''' LabResultBLL.Departments.vb.
    ''' </summary>
    Partial Public Class LabResultBLL

#Region "Print input"

        ''' <summary>
        ''' One row per result line of the bills in bmcSlnos (one bill or a comma list), a bill's lines grouped by sample:
        ''' BmcSlno, BmNo, REPTYPE, SMC_SLNO, PDCODE, PdSubCode, BmcCnt, PGCODE, PTNO, InterPrint. All text.
        ''' </summary>
        Public Function GetPrintData(ByVal bmcSlnos As String) As DataTable
            Return GetTable("SELECT tr.bmc_slno AS ""BmcSlno"", b.bm_no AS ""BmNo"", m.reptype AS ""REPTYPE"", tr.smc_slno AS ""SMC_SLNO"", " &
                            "tr.pd_code AS ""PDCODE"", tr.tsc_pdcodesub AS ""PdSubCode"", tr.bmc_cnt AS ""BmcCnt"", COALESCE(m.pg_code, '') AS ""PGCODE"", " &
                            "b.pt_no AS ""PTNO"", tr.interprint AS ""InterPrint"" " &
                            "FROM test_result tr JOIN bill b ON b.bmc_slno = tr.bmc_slno " &
                            "JOIN procedure m ON m.pd_code = tr.pd_code JOIN procedure s ON s.pd_code = tr.tsc_pdcodesub " &
                            "WHERE tr.bmc_slno = ANY(@p0) ORDER BY tr.bmc_slno, tr.smc_slno, tr.bmc_cnt, s.tgn_no, tr.tsc_pdcodesub", CObj(CodeList(bmcSlnos)))
        End Function

        ''' <summary>
        ''' One row per sampled result line of the bills in bmcSlnos: BMC_SLNO, PD_CODE, SMC_TSCPDCODE (the sub-test),
        ''' SMC_SLNO, PG_CODE, BMC_CNT. All text.
        ''' </summary>
        Public Function GetSampleData(ByVal bmcSlnos As String) As DataTable
            Return GetTable("SELECT tr.bmc_slno AS ""BMC_SLNO"", tr.pd_code AS ""PD_CODE"", tr.tsc_pdcodesub AS ""SMC_TSCPDCODE"", " &
                            "tr.smc_slno AS ""SMC_SLNO"", COALESCE(m.pg_code, '') AS ""PG_CODE"", tr.bmc_cnt AS ""BMC_CNT"" " &
                            "FROM test_result tr JOIN procedure m ON m.pd_code = tr.pd_code JOIN procedure s ON s.pd_code = tr.tsc_pdcodesub " &
                            "WHERE tr.bmc_slno = ANY(@p0) AND tr.smc_slno IS NOT NULL ORDER BY tr.bmc_slno, tr.bmc_cnt, s.tgn_no, tr.tsc_pdcodesub", CObj(CodeList(bmcSlnos)))
        End Function

        ''' <summary>
        ''' One row per bill dated fromDate to toDate (whole days): FromDate, ToDate (text dd/MM/yyyy), BmNo,
        ''' BillDate (timestamp), Ptno, Name.
        ''' </summary>
        Public Function GetResultIndex(ByVal fromDate As Date, ByVal toDate As Date) As DataTable
            Return GetTable("SELECT @p2 AS ""FromDate"", @p3 AS ""ToDate"", b.bm_no AS ""BmNo"", b.bmd_date AS ""BillDate"", " &
                            "b.pt_no AS ""Ptno"", p.ptc_name AS ""Name"" FROM bill b LEFT JOIN patient p ON p.pt_no = b.pt_no " &
                            "WHERE b.bmd_date >= @p0 AND b.bmd_date < @p1 ORDER BY b.bmd_date, b.bm_no",
                            fromDate.Date, toDate.Date.AddDays(1),
                            fromDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture),
                            toDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
        End Function

#End Region

#Region "Settings"

        ''' <summary>The first lab outlet of the hospital, "" if it has none.</summary>
        Public Function GetLabOutLet(ByVal hoCode As String) As String
            Return ScalarText("SELECT lb_code FROM lab_outlet WHERE ho_code = @p0 ORDER BY lb_code LIMIT 1", hoCode)
        End Function

        ''' <summary>The parameters of the lab outlet; an unknown outlet gives "" in every property.</summary>
        Public Function GetLabParameter(ByVal hoCode As String, ByVal labCode As String) As LABParameterSettingDTO
            Dim dto As New LABParameterSettingDTO
            Dim dt As DataTable = GetTable("SELECT * FROM lab_outlet WHERE ho_code = @p0 AND lb_code = @p1", hoCode, labCode)
            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                dto.EnableSrvceNosearch = row("enablesrvcenosearch").ToString
                dto.PrintPageBreak = row("printpagebreak").ToString
                dto.PanicResultAfterDRview = row("panicresultafterdrview").ToString
                dto.ShowInterpretation = row("showinterpretation").ToString
                dto.CheckedUserForMacineResultPrint = row("checkeduserformacineresultprint").ToString
                dto.ReceiveddateInsteadofEntryDate = row("receiveddateinsteadofentrydate").ToString
            End If
            Return dto
        End Function

        ''' <summary>"Y" when the hospital's mail and combined prints break pages by page group.</summary>
        Public Function GetPageBreakParam(ByVal hoCode As String) As String
            Return ScalarText("SELECT mhc_printpagebreak FROM hospital WHERE ho_code = @p0", hoCode)
        End Function

        ''' <summary>MHC_LABRLTSHOWPAGENO ("Y" shows page numbers) of the hospital.</summary>
        Public Function GetPageNoParamater(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT mhc_labrltshowpageno FROM hospital WHERE ho_code = @p0", hoCode)
        End Function

        ''' <summary>The print order of a page group, Nothing when the group or its order is unknown.</summary>
        Public Function GetPgnorder(ByVal pgCode As String) As String
            Dim dt As DataTable = GetTable("SELECT pgn_order FROM proc_group WHERE pg_code = @p0", pgCode)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return Nothing
            Return dt.Rows(0)(0).ToString
        End Function

        ''' <summary>The microbiology layout code "0".."9" of the hospital.</summary>
        Public Function GetMicTypeFormat(ByVal hoCode As String) As String
            Return ScalarText("SELECT mhc_mictypeformat FROM hospital WHERE ho_code = @p0", hoCode)
        End Function

        ''' <summary>MHC_RESDELIVERYREMARK and MHC_LABRESULTFOOTER of the hospital.</summary>
        Public Function GetDeliveryRemarksFooterNotes(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT mhc_resdeliveryremark, mhc_labresultfooter FROM hospital WHERE ho_code = @p0", hoCode)
        End Function

#End Region

#Region "Technicians and users"

        ''' <summary>LT_CODE, LTC_DESC, LTC_QUALIFICATION, LTC_DESG, LTC_REGNO of every technician. Callers pass "", "".</summary>
        Public Function GetLabTechnician(ByVal arg1 As String, ByVal arg2 As String) As DataTable
            Return GetTable("SELECT lt_code, ltc_desc, ltc_qualification, ltc_desg, ltc_regno FROM lab_technician ORDER BY lt_code")
        End Function

        ''' <summary>
        ''' DO_CODE and SIG (PNG bytes) of everyone with a signature: doctors for "D", else lab technicians, whose
        ''' LT_CODE is returned as DO_CODE.
        ''' </summary>
        Public Function GetLabTechnicianSignatures(ByVal signType As String) As DataTable
            If signType = "D" Then
                Return GetTable("SELECT do_code, sig FROM doctor WHERE sig IS NOT NULL ORDER BY do_code")
            End If
            Return GetTable("SELECT lt_code AS do_code, sig FROM lab_technician WHERE sig IS NOT NULL ORDER BY lt_code")
        End Function

        ''' <summary>
        ''' LTC_DESC, LTC_QUALIFICATION, LTC_DESG, LTC_REGNO, SIG of a technician ("L") or of a user's technician
        ''' profile ("U"; no row for a user without one). Callers double quotes in the code; that is undone here.
        ''' </summary>
        Public Function GetDetailsOfUsers(ByVal userCode As String, ByVal userType As String) As DataTable
            Dim code As String = userCode.Replace("''", "'")
            If userType = "U" Then
                Return GetTable("SELECT t.ltc_desc, t.ltc_qualification, t.ltc_desg, t.ltc_regno, t.sig FROM app_user u " &
                                "JOIN lab_technician t ON t.lt_code = u.lt_code WHERE u.us_code = @p0", code)
            End If
            Return GetTable("SELECT ltc_desc, ltc_qualification, ltc_desg, ltc_regno, sig FROM lab_technician WHERE lt_code = @p0", code)
        End Function

        ''' <summary>The name of a user, "" if unknown.</summary>
        Public Function GetResultVerifiedUsername(ByVal userCode As String) As String
            Return ScalarText("SELECT usc_name FROM app_user WHERE us_code = @p0", userCode)
        End Function

        ''' <summary>How many of the user's rights in the hospital are rightName of the module and menu type (0 or 1).</summary>
        Public Function GetUserRightsCount(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleCode As String, ByVal menuType As String, ByVal rightName As String) As Integer
            Return CInt(GetTable("SELECT count(*) FROM user_rights r JOIN menu m ON m.cmenu_uniqueid = r.cmenu_uniqueid " &
                                 "WHERE r.ho_code = @p0 AND r.us_code = @p1 AND m.cmenu_module = @p2 AND m.cmenu_type = @p3 AND r.cmenu_uniqueid = @p4",
                                 hoCode, userCode, moduleCode, menuType, rightName).Rows(0)(0))
        End Function

#End Region

#Region "Panic, print status, interpretation"

        ''' <summary>
        ''' TSC_PANIC, TDC_DOCTORVIEW, TSC_CHECKED of the lines; a panic line not yet viewed by a doctor comes first,
        ''' as callers read row 0 only.
        ''' </summary>
        Public Function ConfirmPanicResultDoctorViewed(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String) As DataTable
            Return GetTable("SELECT bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_panic, tdc_doctorview, tsc_checked FROM test_result " &
                            "WHERE bmc_slno = ANY(@p0) AND bmc_cnt = ANY(@p1) AND pd_code = ANY(@p2) AND tsc_pdcodesub = ANY(@p3) " &
                            "ORDER BY (tsc_panic = 'Y' AND tdc_doctorview = 'N') DESC, bmc_cnt, tsc_pdcodesub",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode), CodeList(pdcodesub))
        End Function

        ''' <summary>
        ''' Sets TSC_PRINTED to status on the lines of each row of dt (BmcSlno, BmcCnt, PdCode, PdSubCode; lists
        ''' with or without quotes). True when a line was changed.
        ''' </summary>
        Public Function UpdatePrintStatus(ByVal dt As DataTable, ByVal status As String) As Boolean
            Dim count As Integer = 0
            For Each row As DataRow In dt.Rows
                count += Execute("UPDATE test_result SET tsc_printed = @p0 WHERE bmc_slno = ANY(@p1) AND bmc_cnt = ANY(@p2) " &
                                 "AND pd_code = ANY(@p3) AND tsc_pdcodesub = ANY(@p4)",
                                 status, CodeList(row("BmcSlno")), CodeList(row("BmcCnt")), CodeList(row("PdCode")), CodeList(row("PdSubCode")))
            Next
            Return count > 0
        End Function

        ''' <summary>"Y" when the procedure prints a group interpretation, else "N".</summary>
        Public Function LoadInterpretationStatus(ByVal pdcode As String, ByVal hoCode As String) As String
            Dim status As String = ScalarText("SELECT pdc_interpretationstatus FROM procedure WHERE pd_code = @p0", pdcode)
            Return If(status = "", "N", status)
        End Function

        ''' <summary>
        ''' Column interepretation (sic) of the lines. flag1 "Y" gives the group interpretation (stored with the
        ''' procedure code as sub-test), "N" the one of each test. flag2 and mode do not change the result.
        ''' </summary>
        Public Function GetInterPretation(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, ByVal flag1 As String, ByVal flag2 As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, interepretation FROM interpretation " &
                            "WHERE bmc_slno = ANY(@p0) AND bmc_cnt = ANY(@p1) AND pd_code = ANY(@p2) AND tsc_pdcodesub = ANY(@p3) AND itc_group = @p4 " &
                            "ORDER BY bmc_cnt, tsc_pdcodesub",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode), CodeList(pdcodesub), flag1)
        End Function

#End Region

#Region "Results"

        ''' <summary>
        ''' The normal-value / numeric / immunology lines (one row per line, in page-group, test and bill order) with their
        ''' procedure, group and status columns. mode is "N" at every caller.
        ''' </summary>
        Public Function GetResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.bmc_slno, tr.bmc_cnt, tr.pd_code, tr.tsc_pdcodesub, COALESCE(tr.tsc_main_pdcodesub, tr.pd_code) AS tsc_main_pdcodesub, " &
                            "COALESCE(m.pg_code, '') AS pg_code, COALESCE(g.pgc_desc, '') AS pgc_desc, m.reptype, tr.smc_slno, " &
                            "m.pdc_desc AS testgroupresult, COALESCE(ms.pdc_desc, m.pdc_desc) AS testsubgroupresult, " &
                            "s.pdc_desc, s.pdc_print, s.tgn_no, tr.tsc_remarks AS testremarks, tr.tsc_normtype, tr.tsc_result, tr.tsn_result, tr.tsc_units, " &
                            "s.pdc_resultround, s.pdn_resultround, s.pdc_interpretationstatus, m.pdc_resultremark, " &
                            "tr.tsc_checked, tr.tsc_printed, tr.tsc_panic, tr.interprint, tr.lt_code, tr.tsc_machineresult, tr.tsc_chekuscode " &
                            "FROM test_result tr JOIN procedure m ON m.pd_code = tr.pd_code JOIN procedure s ON s.pd_code = tr.tsc_pdcodesub " &
                            "LEFT JOIN procedure ms ON ms.pd_code = tr.tsc_main_pdcodesub LEFT JOIN proc_group g ON g.pg_code = m.pg_code " &
                            "WHERE tr.bmc_slno = ANY(@p0) AND tr.bmc_cnt = ANY(@p1) AND tr.pd_code = ANY(@p2) AND tr.tsc_pdcodesub = ANY(@p3) " &
                            "ORDER BY g.pgn_order, tr.bmc_cnt, s.tgn_no, tr.tsc_pdcodesub, tr.bmc_slno",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode), CodeList(pdcodesub))
        End Function

        ''' <summary>
        ''' NVL_DESC, NRC_VAL, NRN_VAL_FROM, NRN_VAL_TO (0 = no bound) of a sub-test, one row per range line, for the
        ''' sex of the bill's patient.
        ''' </summary>
        Public Function GetImmunologyNormalValue(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcodesub As String) As DataTable
            Return GetTable("SELECT nv.nvl_desc, nv.nrc_val, nv.nrn_val_from, nv.nrn_val_to FROM normal_value nv " &
                            "WHERE nv.pd_code = @p1 AND (nv.nvc_sex IS NULL OR nv.nvc_sex = " &
                            "(SELECT p.ptc_sex FROM bill b JOIN patient p ON p.pt_no = b.pt_no WHERE b.bmc_slno = @p0)) ORDER BY nv.nvn_slno",
                            bmcslno, pdcodesub)
        End Function

#End Region

#Region "Patient and sample header"

        ''' <summary>
        ''' Patient, bill, sample and result dates, one row per line of the bill matching the count and sub-test lists
        ''' (one row with NULL line columns when none match). bmno is not needed.
        ''' </summary>
        Public Function GetPatientInfoInPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal bmno As String, ByVal pdcodes As String) As DataTable
            Return GetTable("SELECT p.pt_no, b.bm_no, p.sac_alias, p.ptc_name, b.bmd_date, p.address, p.ptc_sex, " &
                            "NULLIF(date_part('year', age(b.bmd_date, p.ptd_dob)), 0)::int AS ptn_yearage, " &
                            "NULLIF(date_part('month', age(b.bmd_date, p.ptd_dob)), 0)::int AS ptn_monthage, " &
                            "NULLIF(date_part('day', age(b.bmd_date, p.ptd_dob)), 0)::int AS ptn_dayage, " &
                            "p.mobileno AS bmc_mobileno, s.smc_date AS sampledt, s.smc_date AS secsamdate, s.smd_acceptdate AS samacceptdate, " &
                            "COALESCE(d.doc_name, '') AS doc_name, tr.tsd_entrydate AS rsltedt, tr.tsd_checkdate AS rsltckt, " &
                            "b.ip_no, i.bdc_no, i.nsc_desc, p.ptc_desc, b.dpc_desc, tr.smc_slno, p.ptd_dob, p.ptc_servno, " &
                            "b.bmc_mlc, b.insured, b.opn_token, tr.bmc_cnt, tr.tsc_pdcodesub " &
                            "FROM bill b JOIN patient p ON p.pt_no = b.pt_no LEFT JOIN doctor d ON d.do_code = b.do_code " &
                            "LEFT JOIN inpatient i ON i.ip_no = b.ip_no " &
                            "LEFT JOIN test_result tr ON tr.bmc_slno = b.bmc_slno AND tr.bmc_cnt = ANY(@p1) AND tr.tsc_pdcodesub = ANY(@p2) " &
                            "LEFT JOIN sample s ON s.smc_slno = tr.smc_slno " &
                            "WHERE b.bmc_slno = @p0 ORDER BY tr.bmc_cnt, tr.tsc_pdcodesub",
                            bmcslno, CodeList(bmccnt), CodeList(pdcodes))
        End Function

        ''' <summary>
        ''' The sampled lines of the bills / procedures / sub-tests in the three lists. Column order matters to the callers:
        ''' 0 SMC_SLNO, 1 SMC_DATE, 2 PD_CODE, 3 MAINTEST, 4 SUBTEST, 5 ISGRP, 6 PG_CODE, 7 outside, 8 GROUPNAME, 9 usname.
        ''' </summary>
        Public Function GetSampleCollectionDataForPrint(ByVal bmcslno As String, ByVal pdcode As String, ByVal sampleCode As String) As DataTable
            Return GetTable("SELECT tr.smc_slno, s.smc_date, tr.pd_code, m.pdc_desc AS maintest, sub.pdc_desc AS subtest, m.pdc_isgrp AS isgrp, " &
                            "COALESCE(m.pg_code, '') AS pg_code, s.smc_outside AS outside, COALESCE(g.pgc_desc, '') AS groupname, u.usc_name AS usname " &
                            "FROM test_result tr JOIN sample s ON s.smc_slno = tr.smc_slno JOIN procedure m ON m.pd_code = tr.pd_code " &
                            "JOIN procedure sub ON sub.pd_code = tr.tsc_pdcodesub LEFT JOIN proc_group g ON g.pg_code = m.pg_code " &
                            "LEFT JOIN app_user u ON u.us_code = s.us_code " &
                            "WHERE tr.bmc_slno = ANY(@p0) AND tr.pd_code = ANY(@p1) AND tr.tsc_pdcodesub = ANY(@p2) " &
                            "ORDER BY g.pgn_order, tr.bmc_slno, tr.bmc_cnt, sub.tgn_no, tr.tsc_pdcodesub",
                            CodeList(bmcslno), CodeList(pdcode), CodeList(sampleCode))
        End Function

#End Region

        ''' <summary>The first value of the query as text, "" when there is no row or it is NULL.</summary>
        Private Function ScalarText(ByVal sql As String, ByVal ParamArray values() As Object) As String
            Dim dt As DataTable = GetTable(sql, values)
            If dt.Rows.Count = 0 Then Return ""
            Return dt.Rows(0)(0).ToString
        End Function

    End Class

End Namespace
