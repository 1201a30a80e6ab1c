Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Result queries of the departments other than normal values (their tables are in db/schema.sql). Each takes the bill, count and
    ''' sub-test lists quoted ('1','2') or bare (1,2); the bill may be a list too. The mode arguments do not change the
    ''' rows: the result line queries all return SMC_SLNO, so the combined ("C") callers can split by sample.
    ''' </summary>
    Partial Public Class LabResultBLL

        ' A result line (tr) with its master procedure (m), its sub-test (s) and the master's page group (g).
        Private Const LineFrom As String = "FROM test_result tr JOIN procedure m ON m.pd_code = tr.pd_code JOIN procedure s ON s.pd_code = tr.tsc_pdcodesub " &
                                           "LEFT JOIN proc_group g ON g.pg_code = m.pg_code "
        ' The lines of the bills, counts and sub-tests in @p0, @p1 and @p2.
        Private Const LineWhere As String = "WHERE tr.bmc_slno = ANY(@p0) AND tr.bmc_cnt = ANY(@p1) AND tr.tsc_pdcodesub = ANY(@p2) "

        ''' <summary>Joins a department table (keyed by bill, count and sub-test) to its result line.</summary>
        Private Shared Function LineJoin(ByVal table As String, ByVal name As String) As String
            Return "JOIN " & table & " " & name & " ON " & name & ".bmc_slno = tr.bmc_slno AND " & name & ".bmc_cnt = tr.bmc_cnt AND " & name & ".pd_code = tr.tsc_pdcodesub "
        End Function

#Region "Microbiology (M)"

        ''' <summary>
        ''' One row per microbiology line of the lists, also when its entry is missing (MRC_SLNO is then ""). micType (the
        ''' layout) does not change the rows. ESBL to InducibleClindamycinResistance are those of the first organism.
        ''' </summary>
        Public Function GetMasterDataForMicrobiologyPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal micType As String) As DataTable
            Return GetTable("SELECT m.pdc_desc AS testname, COALESCE(mr.mic_desc, '') AS mic_desc, COALESCE(sm.smc_desc, '') AS smc_desc, " &
                            "mr.mrc_labno, mr.mrc_smear, mr.mrc_fluidtype, mr.mrc_remarks, mr.mrc_culturereport, tr.tsc_checked, tr.tsc_printed, " &
                            "COALESCE(g.pgc_desc, '') AS testgroupname, tr.lt_code, tr.smc_slno, COALESCE(mr.mrc_slno, '') AS mrc_slno, mr.mrc_checkdocode, " &
                            "doc.doc_name, doc.docqul AS doc_qual, doc.spc_desc AS dtc_desc, tr.bmc_cnt, tr.tsc_pdcodesub AS pd_code, " &
                            "mr.mrd_receipt, mr.stype, mr.mrn_samplevol, mr.anotomicalsite, mr.statusstr, mr.mrd_resulttime, mr.microscopy, " &
                            "mr.puscells, mr.epithelialcells, mr.gramstain, mr.ziehlneelsen, mr.grading, o.esbl, o.betalactamase, o.probablecontaminant, " &
                            "o.vre, o.carbapenemase, o.ampc, o.methicillinresistance, o.metallobetalactamase, o.inducibleclindamycinresistance, " &
                            "mr.fluorescentstain, mr.specialstain " &
                            "FROM test_result tr JOIN procedure m ON m.pd_code = tr.pd_code LEFT JOIN proc_group g ON g.pg_code = m.pg_code " &
                            "LEFT JOIN sample sm ON sm.smc_slno = tr.smc_slno " &
                            "LEFT JOIN micro_result mr ON mr.bmc_slno = tr.bmc_slno AND mr.bmc_cnt = tr.bmc_cnt AND mr.pd_code = tr.tsc_pdcodesub " &
                            "LEFT JOIN micro_organism o ON o.mrc_slno = mr.mrc_slno AND o.mro_slot = 1 LEFT JOIN doctor doc ON doc.do_code = mr.mrc_checkdocode " &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>ORC_DESC, ORGCODE ("NGRO" = no growth), GROWTH, GROWTH_REMARKS of the organisms, in slot order.</summary>
        Public Function GetOrganismDataForPrint(ByVal mrcSlno As String) As DataTable
            Return GetTable("SELECT org.orc_desc, o.or_code AS orgcode, o.growth, o.growth_remarks FROM micro_organism o " &
                            "JOIN organism org ON org.or_code = o.or_code WHERE o.mrc_slno = @p0 ORDER BY o.mro_slot", mrcSlno)
        End Function

        ''' <summary>
        ''' One row per antibiotic (hidden ones left out): MRC_SEN1..4 ("" when not tested), MRC_MIC1..4, MRN_ZONE1..4 of the
        ''' organisms 1..4, ANC_MINIMUM.
        ''' </summary>
        Public Function GetAntibioticsPrint(ByVal mrcSlno As String) As DataTable
            Return GetTable("SELECT a.anc_desc, " &
                            "COALESCE(max(CASE WHEN x.mro_slot = 1 THEN x.mrc_sen END), '') AS mrc_sen1, COALESCE(max(CASE WHEN x.mro_slot = 2 THEN x.mrc_sen END), '') AS mrc_sen2, " &
                            "COALESCE(max(CASE WHEN x.mro_slot = 3 THEN x.mrc_sen END), '') AS mrc_sen3, COALESCE(max(CASE WHEN x.mro_slot = 4 THEN x.mrc_sen END), '') AS mrc_sen4, " &
                            "max(CASE WHEN x.mro_slot = 1 THEN x.mrc_mic END) AS mrc_mic1, max(CASE WHEN x.mro_slot = 2 THEN x.mrc_mic END) AS mrc_mic2, " &
                            "max(CASE WHEN x.mro_slot = 3 THEN x.mrc_mic END) AS mrc_mic3, max(CASE WHEN x.mro_slot = 4 THEN x.mrc_mic END) AS mrc_mic4, " &
                            "max(CASE WHEN x.mro_slot = 1 THEN x.mrn_zone END) AS mrn_zone1, max(CASE WHEN x.mro_slot = 2 THEN x.mrn_zone END) AS mrn_zone2, " &
                            "max(CASE WHEN x.mro_slot = 3 THEN x.mrn_zone END) AS mrn_zone3, max(CASE WHEN x.mro_slot = 4 THEN x.mrn_zone END) AS mrn_zone4, " &
                            "a.anc_minimum FROM micro_sensitivity x JOIN antibiotic a ON a.an_code = x.an_code " &
                            "WHERE x.mrc_slno = @p0 AND a.anc_hidden = 'N' GROUP BY a.an_code, a.anc_desc, a.anc_minimum ORDER BY a.anc_desc", mrcSlno)
        End Function

        ''' <summary>
        ''' One row per organism and antibiotic: ANC_DESC, ORC_DESC, OR_CODE, MRC_SEN1, MRC_MIC1, MRN_ZONE1, ANC_MINIMUM and the
        ''' zone ranges. Hidden antibiotics only when flag is "Y".
        ''' </summary>
        Public Function GetAntiBioticsPrintModified(ByVal mrcSlno As String, ByVal flag As String) As DataTable
            Return GetTable("SELECT a.anc_desc, org.orc_desc, o.or_code, x.mrc_sen AS mrc_sen1, x.mrc_mic AS mrc_mic1, x.mrn_zone AS mrn_zone1, " &
                            "a.anc_minimum, a.aoc_sensrange, a.aoc_moderange, a.aoc_resirange FROM micro_sensitivity x " &
                            "JOIN antibiotic a ON a.an_code = x.an_code JOIN micro_organism o ON o.mrc_slno = x.mrc_slno AND o.mro_slot = x.mro_slot " &
                            "JOIN organism org ON org.or_code = o.or_code " &
                            "WHERE x.mrc_slno = @p0 AND (a.anc_hidden = 'N' OR @p1 = 'Y') ORDER BY o.mro_slot, a.anc_desc", mrcSlno, flag)
        End Function

        ''' <summary>The stain details of the line and the resistance details of each organism; Nothing without an entry.</summary>
        Public Function GetExistingMicrobiologyResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As MicrobiologyResultMaster
            Dim dt As DataTable = GetTable("SELECT * FROM micro_result WHERE bmc_slno = ANY(@p0) AND bmc_cnt = ANY(@p1) AND pd_code = ANY(@p2)",
                                           CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
            If dt.Rows.Count = 0 Then Return Nothing
            Dim row As DataRow = dt.Rows(0)
            Dim result As New MicrobiologyResultMaster
            result.FlouresantStainDesc = row("fluorescentstain").ToString
            result.SpecialStainDesc = row("specialstain").ToString
            result.MicroscopyDesc = row("microscopy").ToString
            result.PusCellsDesc = row("puscells").ToString
            result.EpithelialCellsDesc = row("epithelialcells").ToString
            result.GramStainDesc = row("gramstain").ToString
            result.ZiehlNeelsenDesc = row("ziehlneelsen").ToString
            result.GradingDesc = row("grading").ToString
            For Each org As DataRow In GetTable("SELECT * FROM micro_organism WHERE mrc_slno = @p0 ORDER BY mro_slot", row("mrc_slno")).Rows
                Dim agent As New MicroAgentDetails
                agent.Organism = org("or_code").ToString
                agent.BetaLactamaseDesc = org("betalactamase").ToString
                agent.ESBLDesc = org("esbl").ToString
                agent.ProbableContaminantDesc = org("probablecontaminant").ToString
                agent.VREDesc = org("vre").ToString
                agent.CarbapenemaseDesc = org("carbapenemase").ToString
                agent.AMPCDesc = org("ampc").ToString
                agent.MethicillinResistanceDesc = org("methicillinresistance").ToString
                agent.MetallobetalactamaseDesc = org("metallobetalactamase").ToString
                agent.InducibleClindamycinResistanceDesc = org("inducibleclindamycinresistance").ToString
                result.MicroAgentList.Add(agent)
            Next
            Return result
        End Function

#End Region

#Region "Culture and sensitivity (L), serology (C), microscopy (P)"

        ''' <summary>One row per culture line: status, clinical and sample details, Organism1..4 and Growth1..4.</summary>
        Public Function GetCultureAndSencitivityGenInfoLoad(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS testgroupname, tr.smc_slno, " &
                            "mr.clinical_detl, mr.mrc_diagnosis, sm.smc_desc, mr.mrc_smear, mr.mrc_labno, mr.mrd_colldate, mr.mrc_site, s.pdc_desc, " &
                            "mr.centralline, mr.nosocomial, org.organism1, org.organism2, org.organism3, org.organism4, " &
                            "org.growth1, org.growth2, org.growth3, org.growth4, mr.mrc_opinion " &
                            LineFrom & "LEFT JOIN sample sm ON sm.smc_slno = tr.smc_slno " &
                            LineJoin("micro_result", "mr") &
                            "LEFT JOIN LATERAL (SELECT max(CASE WHEN o.mro_slot = 1 THEN n.orc_desc END) AS organism1, max(CASE WHEN o.mro_slot = 2 THEN n.orc_desc END) AS organism2, " &
                            "max(CASE WHEN o.mro_slot = 3 THEN n.orc_desc END) AS organism3, max(CASE WHEN o.mro_slot = 4 THEN n.orc_desc END) AS organism4, " &
                            "max(CASE WHEN o.mro_slot = 1 THEN o.growth END) AS growth1, max(CASE WHEN o.mro_slot = 2 THEN o.growth END) AS growth2, " &
                            "max(CASE WHEN o.mro_slot = 3 THEN o.growth END) AS growth3, max(CASE WHEN o.mro_slot = 4 THEN o.growth END) AS growth4 " &
                            "FROM micro_organism o JOIN organism n ON n.or_code = o.or_code WHERE o.mrc_slno = mr.mrc_slno) org ON true " &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per antibiotic of the culture: ANC_DESC, MRC_SEN1..4 ("0" when not tested), ANC_MINIMUM.</summary>
        Public Function GetAntiBioticResultInCultrureSesitivity(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
            Return GetTable("SELECT a.anc_desc, " &
                            "COALESCE(max(CASE WHEN x.mro_slot = 1 THEN x.mrc_sen END), '0') AS mrc_sen1, COALESCE(max(CASE WHEN x.mro_slot = 2 THEN x.mrc_sen END), '0') AS mrc_sen2, " &
                            "COALESCE(max(CASE WHEN x.mro_slot = 3 THEN x.mrc_sen END), '0') AS mrc_sen3, COALESCE(max(CASE WHEN x.mro_slot = 4 THEN x.mrc_sen END), '0') AS mrc_sen4, " &
                            "a.anc_minimum FROM micro_result mr JOIN micro_sensitivity x ON x.mrc_slno = mr.mrc_slno JOIN antibiotic a ON a.an_code = x.an_code " &
                            "WHERE mr.bmc_slno = ANY(@p0) AND mr.bmc_cnt = ANY(@p1) AND mr.pd_code = ANY(@p2) AND a.anc_hidden = 'N' " &
                            "GROUP BY a.an_code, a.anc_desc, a.anc_minimum ORDER BY a.anc_desc",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per serology line: status, clinical and sample details, reports and opinion.</summary>
        Public Function GetMicroscopyMaster(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS testgroupname, tr.smc_slno, " &
                            "mr.clinical_detl, mr.mrc_diagnosis, sm.smc_desc, mr.mrc_site, s.pdc_desc, mr.mrc_preliminary, mr.mrc_report, mr.mrc_opinion, mr.mrd_colldate " &
                            LineFrom & "LEFT JOIN sample sm ON sm.smc_slno = tr.smc_slno " &
                            LineJoin("micro_result", "mr") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>The antibiotics the patient is on: AntbioticsName, Doze, Duration.</summary>
        Public Function GetAntibioticsForResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT a.anc_desc AS antbioticsname, x.doze, x.duration FROM micro_result mr " &
                            "JOIN micro_patient_antibiotic x ON x.mrc_slno = mr.mrc_slno JOIN antibiotic a ON a.an_code = x.an_code " &
                            "WHERE mr.bmc_slno = ANY(@p0) AND mr.bmc_cnt = ANY(@p1) AND mr.pd_code = ANY(@p2) ORDER BY mr.bmc_slno, mr.bmc_cnt, x.mpa_order",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>
        ''' One row per antibiotic the patient is on (ANC_DESC, DOZE, DURATION), each with the microscopy details of its line;
        ''' one row with NULL antibiotic columns when there are none.
        ''' </summary>
        Public Function GetMicroscopyResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS testgroupname, tr.smc_slno, " &
                            "mr.clinical_detl, sm.smc_desc, s.pdc_desc, mr.mrc_report, mr.mrc_opinion, mr.mrd_colldate, mr.mrd_reporttime AS timedate, " &
                            "mr.mrc_preliminary, mr.mrc_diagnosis, mr.mrc_site, a.anc_desc, x.doze, x.duration " &
                            LineFrom & "LEFT JOIN sample sm ON sm.smc_slno = tr.smc_slno " &
                            LineJoin("micro_result", "mr") &
                            "LEFT JOIN micro_patient_antibiotic x ON x.mrc_slno = mr.mrc_slno LEFT JOIN antibiotic a ON a.an_code = x.an_code " &
                            "WHERE tr.bmc_slno = ANY(@p0) AND tr.bmc_cnt = ANY(@p1) AND tr.pd_code = ANY(@p2) AND tr.tsc_pdcodesub = ANY(@p3) " &
                            "ORDER BY tr.bmc_slno, tr.bmc_cnt, x.mpa_order",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(mastpdcode), CodeList(pdcode))
        End Function

#End Region

#Region "Histopathology (H, J, K)"

        ''' <summary>One row per histopathology line with its verifying doctor (FCHECKDOCTOR, DOC_QUAL, DTC_DESC).</summary>
        Public Function GetHistoPathologyResult(ByVal bmcslno As String, ByVal pdcode As String, ByVal bmccnt As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.tsc_addendumentered, tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS testgroupname, " &
                            "tr.smc_slno, s.pdc_desc, h.hpd_collect, h.hpd_recvd, h.hpd_reporton, h.lab_no, h.hdc_hosp, h.hpc_doctor, h.hdc_additional, " &
                            "h.hpc_specimen, h.hpc_sitetaken, h.hpc_history, h.hpc_clinical, h.hpc_macroscopic, h.hpc_microscopic, h.hpc_diagnosis, " &
                            "h.hdc_comment, h.hdc_commentdetl, h.hpc_addendum, h.hpd_addendumdate, h.hpc_fcheckdocode, doc.doc_name AS fcheckdoctor, doc.docqul AS doc_qual, " &
                            "doc.spc_desc AS dtc_desc, NULL::text AS aliasname " &
                            LineFrom &
                            LineJoin("histo_result", "h") &
                            "LEFT JOIN doctor doc ON doc.do_code = h.hpc_fcheckdocode " &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>HPC_STATUS, HPC_DISPNAME of the 8 report sections, in their fixed order (callers read them by position).</summary>
        Public Function GetHistopathologySettings() As DataTable
            Return GetTable("SELECT hpc_status, hpc_dispname FROM histo_setting ORDER BY hpc_order")
        End Function

#End Region

#Region "Formatted form (R)"

        ''' <summary>
        ''' One row per formatted-form line. SCANDATA is the stored RTF or HTML; a scanned page (PNG) comes as an RTF picture.
        ''' ApproveDoctor and DTC_DESC are those of SRC_RADDOCODE. hoCode and lbCode are not needed.
        ''' </summary>
        Public Function GetScanResultResultEntry(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByVal hoCode As String, ByVal lbCode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_addendumentered, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS testgroupname, " &
                            "tr.smc_slno, sr.src_nabl AS nabl, s.pdc_desc, sr.src_htmldata, " &
                            "COALESCE(sr.src_scandata, '{\rtf1{\pict\pngblip ' || encode(sr.src_scanimage, 'hex') || '}}') AS scandata, " &
                            "sr.src_impression AS impression, sr.src_raddocode, COALESCE(doc.doc_name, '') AS approvedoctor, doc.spc_desc AS dtc_desc " &
                            LineFrom &
                            LineJoin("scan_result", "sr") &
                            "LEFT JOIN doctor doc ON doc.do_code = sr.src_raddocode " &
                            "WHERE tr.bmc_slno = ANY(@p0) AND tr.bmc_cnt = ANY(@p1) AND tr.pd_code = ANY(@p2) AND tr.tsc_pdcodesub = ANY(@p3) " &
                            "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(mastpdcode), CodeList(pdcode))
        End Function

        ''' <summary>
        ''' The approving doctor (do_code, doc_name, docqul, spc_desc) and first checker (FCHKDOC, FCHKNAME, FCHKQUAL, FCHKSPEC)
        ''' of the lines whose procedure or sub-test is in the list.
        ''' </summary>
        Public Function getApprovedDocuser(ByVal bmcslno As String, ByVal pdcode As String) As DataTable
            Return GetTable("SELECT ra.do_code, doc.doc_name, doc.docqul, doc.spc_desc, ra.fchk_docode AS fchkdoc, fc.doc_name AS fchkname, " &
                            "fc.docqul AS fchkqual, fc.spc_desc AS fchkspec FROM result_approval ra " &
                            "JOIN test_result tr ON tr.bmc_slno = ra.bmc_slno AND tr.bmc_cnt = ra.bmc_cnt AND tr.tsc_pdcodesub = ra.pd_code " &
                            "LEFT JOIN doctor doc ON doc.do_code = ra.do_code LEFT JOIN doctor fc ON fc.do_code = ra.fchk_docode " &
                            "WHERE ra.bmc_slno = ANY(@p0) AND (tr.pd_code = ANY(@p1) OR tr.tsc_pdcodesub = ANY(@p1)) ORDER BY ra.bmc_slno, ra.bmc_cnt",
                            CodeList(bmcslno), CodeList(pdcode))
        End Function

#End Region

#Region "Other departments"

        ''' <summary>One row per Pap smear line: status, PGC_DESC (heading), PDC_DESC and the CYC_* texts and Y/N findings.</summary>
        Public Function GetCytologyResultPrintingDetails(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS pgc_desc, COALESCE(g.pgc_desc, '') AS testgroupname, " &
                            "tr.smc_slno, s.pdc_desc, cy.* " &
                            LineFrom &
                            LineJoin("cytology_result", "cy") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per semen analysis line: status, PGC_DESC (heading), PDC_DESC and the findings (texts never NULL).</summary>
        Public Function GetSemenAnalysisResultPrintingDetails(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS pgc_desc, COALESCE(g.pgc_desc, '') AS testgroupname, " &
                            "tr.smc_slno, s.pdc_desc, se.* " &
                            LineFrom &
                            LineJoin("semen_result", "se") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per stool line: status, TESTGROUPNAME, SMC_SLNO and the SRC_* findings.</summary>
        Public Function GetStoolResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT COALESCE(g.pgc_desc, '') AS testgroupname, tr.tsc_checked, tr.tsc_printed, tr.lt_code, tr.smc_slno, s.pdc_desc, " &
                            "st.src_pus, st.src_rbc, st.src_ova, st.src_cyst, st.src_trupo, st.src_others, st.src_occult " &
                            LineFrom &
                            LineJoin("stool_result", "st") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.smc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per GTT reading: status, VerifyStat (1 when checked), TESTGROUPNAME, SMC_SLNO and the GTC_* values.</summary>
        Public Function GetGttResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, CASE WHEN tr.tsc_checked = 'Y' THEN 1 ELSE 0 END AS verifystat, tr.tsc_checked, tr.tsc_printed, " &
                            "COALESCE(g.pgc_desc, '') AS testgroupname, tr.smc_slno, s.pdc_desc, " &
                            "gt.gtc_desc, gt.gtc_fast, gt.gtc_unit, gt.gtc_normal, gt.gtc_urine, gt.gtc_urunit " &
                            LineFrom &
                            LineJoin("gtt_result", "gt") &
                            LineWhere &
                            "ORDER BY tr.bmc_slno, tr.smc_slno, tr.bmc_cnt, gt.gtn_order",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per blood group line: status, TESTGROUPNAME, SMC_SLNO, PDC_DESC, grpname, BGC_RHTYPE ("P" positive), bgc_remarks.</summary>
        Public Function GetBloodGrpDetermEntry(ByVal bmcslno As String, ByVal pdcode As String, ByVal bmccnt As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS testgroupname, tr.smc_slno, s.pdc_desc, " &
                            "bg.bgc_grpname AS grpname, bg.bgc_rhtype, bg.bgc_remarks " &
                            LineFrom &
                            LineJoin("blood_group_result", "bg") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.smc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per differential count line of the bills and sub-tests: ResultGroup, status, VerifyStat, SMC_SLNO, DCC_*.</summary>
        Public Function GetDCResultPrint(ByVal bmcslno As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT COALESCE(g.pgc_desc, '') AS resultgroup, tr.lt_code, CASE WHEN tr.tsc_checked = 'Y' THEN 1 ELSE 0 END AS verifystat, " &
                            "tr.tsc_checked, tr.tsc_printed, tr.smc_slno, s.pdc_desc, dc.dcc_neutro, dc.dcc_lymph, dc.dcc_eosin, dc.dcc_baso, dc.dcc_mono, " &
                            "dc.dcc_blast, dc.dcc_pmyelo, dc.dcc_myelo, dc.dcc_mmyelo, dc.dcc_stab, dc.dcc_others " &
                            LineFrom &
                            LineJoin("dc_result", "dc") &
                            "WHERE tr.bmc_slno = ANY(@p0) AND tr.tsc_pdcodesub = ANY(@p1) ORDER BY tr.bmc_slno, tr.smc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(pdcode))
        End Function

        ''' <summary>One row per free-form line: TESTGROUPNAME, status, RPC_DETAILS1 (HTML), PDC_DESC, LT_CODE.</summary>
        Public Function GetFreeFormResult(ByVal request As FreeFormDTO) As DataTable
            Return GetTable("SELECT COALESCE(g.pgc_desc, '') AS testgroupname, tr.tsc_checked, tr.tsc_printed, ff.rpc_details1, s.pdc_desc, tr.lt_code, tr.smc_slno " &
                            LineFrom &
                            LineJoin("freeform_result", "ff") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(request.BMC_SLNO), CodeList(request.BMC_CNT), CodeList(request.PD_CODE))
        End Function

        ''' <summary>One row per urine microscopy line: status, PGC_DESC (heading), PDC_DESC, URC_* findings, REMARKS.</summary>
        Public Function GetUrineMicroscopyPrintingDetails(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS pgc_desc, tr.smc_slno, s.pdc_desc, " &
                            "ur.urc_pus, ur.urc_rbc, ur.urc_epith, ur.urc_crystal, ur.urc_cast, ur.urc_parasite, ur.remarks " &
                            LineFrom &
                            LineJoin("urine_micro_result", "ur") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

        ''' <summary>One row per Rh type line: status, SMC_SLNO, PGC_DESC (heading), PDC_DESC, RHdesc, BGC_REMARKS_TYPE.</summary>
        Public Function GetRHTypeResultPrintingDetails(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal mode As String) As DataTable
            Return GetTable("SELECT tr.lt_code, tr.smc_slno, tr.tsc_checked, tr.tsc_printed, COALESCE(g.pgc_desc, '') AS pgc_desc, s.pdc_desc, " &
                            "CASE WHEN bg.bgc_rhtype = 'P' THEN 'Positive' ELSE 'Negative' END AS rhdesc, bg.bgc_remarks_type " &
                            LineFrom &
                            LineJoin("blood_group_result", "bg") &
                            LineWhere & "ORDER BY tr.bmc_slno, tr.smc_slno, tr.bmc_cnt",
                            CodeList(bmcslno), CodeList(bmccnt), CodeList(pdcode))
        End Function

#End Region

    End Class

End Namespace
