-- Tables of the lab result print, in their plainest working form (PostgreSQL 15).
-- Codes and keys are text, dates timestamp, images bytea. Flags are 'Y'/'N' (test_result.tsc_checked also 'P').
-- Loading this file drops and recreates these tables; db/sample.sql fills them.

SET client_min_messages = warning;

DROP TABLE IF EXISTS hospital, lab_outlet, app_user, menu, user_rights, lab_technician, doctor, patient, inpatient,
    bill, proc_group, procedure, sample, test_result, normal_value, interpretation CASCADE;

-- Hospital with its print settings (mhc_*).
CREATE TABLE hospital (
    ho_code text PRIMARY KEY,
    hospitalname text NOT NULL,
    hospitaladdress1 text,
    hospitaladdress2 text,
    hospitaladdress3 text,
    hospitaladdress4 text,
    hospitalphone text,
    hospitalemail text,
    multistaticip text,                                 -- base URL of the QR links
    mhc_labrltshowpageno text NOT NULL DEFAULT 'Y',     -- 'Y' prints "Page N of M"
    mhc_resdeliveryremark text,
    mhc_labresultfooter text,
    mhc_printpagebreak text NOT NULL DEFAULT 'N',       -- GetPageBreakParam (mail and combined print)
    mhc_mictypeformat text NOT NULL DEFAULT '0'         -- microbiology layout '0'..'9'
);

-- Lab outlet of a hospital with its parameters (LABParameterSettingDTO).
CREATE TABLE lab_outlet (
    lb_code text PRIMARY KEY,
    ho_code text NOT NULL,
    lbc_desc text NOT NULL,
    enablesrvcenosearch text NOT NULL DEFAULT 'N',
    printpagebreak text NOT NULL DEFAULT 'N',
    panicresultafterdrview text NOT NULL DEFAULT 'N',
    showinterpretation text NOT NULL DEFAULT 'N',
    checkeduserformacineresultprint text NOT NULL DEFAULT 'N',
    receiveddateinsteadofentrydate text NOT NULL DEFAULT 'N'
);

-- Users; lt_code links a user to a technician profile (name, qualification, signature).
CREATE TABLE app_user (
    us_code text PRIMARY KEY,
    usc_name text NOT NULL,
    ho_code text,
    lt_code text
);

-- Menu rights (module 'LR', type 'S'), e.g. SIGNATURE.
CREATE TABLE menu (
    cmenu_uniqueid text PRIMARY KEY,
    cmenu_desc text NOT NULL,
    cmenu_module text NOT NULL,
    cmenu_type text NOT NULL
);

CREATE TABLE user_rights (
    ho_code text NOT NULL,
    us_code text NOT NULL,
    cmenu_uniqueid text NOT NULL,
    PRIMARY KEY (ho_code, us_code, cmenu_uniqueid)
);

CREATE TABLE lab_technician (
    lt_code text PRIMARY KEY,
    ltc_desc text NOT NULL,
    ltc_qualification text,
    ltc_desg text,
    ltc_regno text,
    sig bytea                                           -- PNG
);

CREATE TABLE doctor (
    do_code text PRIMARY KEY,
    doc_name text NOT NULL,
    docqul text,
    spc_desc text,                                      -- speciality
    sig bytea                                           -- PNG
);

CREATE TABLE patient (
    pt_no text PRIMARY KEY,
    sac_alias text,                                     -- title, e.g. 'Mr'
    ptc_name text NOT NULL,
    ptc_sex text NOT NULL,                              -- 'M','F','T','O'
    ptd_dob timestamp,
    address text,
    mobileno text,
    ptc_email text,
    ptc_desc text,                                      -- patient type
    ptc_servno text                                     -- service number
);

CREATE TABLE inpatient (
    ip_no text PRIMARY KEY,
    pt_no text NOT NULL,
    bdc_no text,                                        -- bed
    nsc_desc text                                       -- ward / nursing station
);

CREATE TABLE bill (
    bmc_slno text PRIMARY KEY,
    bm_no text NOT NULL,
    pt_no text NOT NULL,
    ho_code text NOT NULL,
    bmd_date timestamp NOT NULL,
    do_code text,                                       -- referring doctor
    ip_no text,                                         -- NULL for outpatients
    dpc_desc text,                                      -- department / unit
    bmc_mlc text NOT NULL DEFAULT 'N',
    insured text NOT NULL DEFAULT 'N',
    opn_token text,
    prd_date timestamp                                  -- lab request date
);

-- Page group / department.
CREATE TABLE proc_group (
    pg_code text PRIMARY KEY,
    pgc_desc text NOT NULL,
    pgn_order int
);

-- Master procedures and sub-tests (a sub-test carries the master's reptype).
CREATE TABLE procedure (
    pd_code text PRIMARY KEY,
    pdc_desc text NOT NULL,
    reptype text NOT NULL,
    pg_code text,
    pdc_print text,                                     -- print name, NULL uses pdc_desc
    pdc_isgrp text NOT NULL DEFAULT 'N',                -- 'Y' group test (sample slip prints one line)
    tgn_no int NOT NULL DEFAULT 0,                      -- order of a sub-test in its group
    pdc_resultround text NOT NULL DEFAULT 'N',
    pdn_resultround int NOT NULL DEFAULT 0,             -- decimals of a numeric result
    pdc_interpretationstatus text NOT NULL DEFAULT 'N',
    pdc_resultremark text
);

CREATE TABLE sample (
    smc_slno text PRIMARY KEY,
    bmc_slno text NOT NULL,
    smc_date timestamp,                                 -- collected
    smc_desc text,
    smd_acceptdate timestamp,                           -- accepted in the lab
    smc_outside text NOT NULL DEFAULT 'N',              -- 'Y' sent outside
    us_code text                                        -- received by
);

-- One row per printable line of a bill (every department).
CREATE TABLE test_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,                              -- master procedure
    tsc_pdcodesub text NOT NULL,                        -- sub-test (= pd_code for a single test)
    tsc_main_pdcodesub text,                            -- parent the sub-test is listed under, NULL = pd_code
    smc_slno text,
    lt_code text,
    tsc_checked text NOT NULL DEFAULT 'N',              -- 'Y' checked, 'P' provisional, 'N' unverified
    tsc_printed text NOT NULL DEFAULT 'N',
    interprint text NOT NULL DEFAULT 'N',
    tsc_addendumentered text NOT NULL DEFAULT 'N',
    tsc_normtype text,                                  -- 'N' numeric (tsn_result), else text (tsc_result)
    tsc_result text,
    tsn_result numeric,
    tsc_units text,
    tsc_remarks text,
    tsc_panic text NOT NULL DEFAULT 'N',
    tdc_doctorview text NOT NULL DEFAULT 'N',
    tsc_machineresult text NOT NULL DEFAULT 'N',        -- 'Y'/'J' machine result
    tsc_chekuscode text,                                -- checking user
    tsd_entrydate timestamp,
    tsd_checkdate timestamp,
    PRIMARY KEY (bmc_slno, bmc_cnt, tsc_pdcodesub)
);

-- Normal ranges of a sub-test; nvc_sex NULL applies to both sexes. 0 in a bound means "no bound".
CREATE TABLE normal_value (
    pd_code text NOT NULL,
    nvn_slno int NOT NULL,
    nvc_sex text,
    nvl_desc text,
    nrc_val text,                                       -- text range, wins over the numbers
    nrn_val_from numeric NOT NULL DEFAULT 0,
    nrn_val_to numeric NOT NULL DEFAULT 0,
    PRIMARY KEY (pd_code, nvn_slno)
);

-- Interpretations: itc_group 'Y' for the group (stored with tsc_pdcodesub = pd_code), 'N' for one test.
CREATE TABLE interpretation (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    tsc_pdcodesub text NOT NULL,
    itc_group text NOT NULL,
    interepretation text,
    PRIMARY KEY (bmc_slno, bmc_cnt, tsc_pdcodesub, itc_group)
);

-- Department results (every REPTYPE other than N/X/I). They are keyed by (bmc_slno, bmc_cnt, pd_code) with
-- pd_code = the sub-test (test_result.tsc_pdcodesub); the microbiology tables hang off micro_result.mrc_slno. Status,
-- sample and technician come from test_result.

DROP TABLE IF EXISTS histo_setting, antibiotic, organism, result_approval, micro_result, micro_patient_antibiotic,
    micro_organism, micro_sensitivity, histo_result, scan_result, blood_group_result, dc_result, gtt_result, stool_result,
    urine_micro_result, freeform_result, cytology_result, semen_result CASCADE;

-- Headings of the histopathology report, read by position: 1 specimens, 2 site, 3 history, 4 impression,
-- 5 gross, 6 microscopy, 7 diagnosis, 8 comment. hpc_status 'Y' prints the section.
CREATE TABLE histo_setting (
    hpc_order int PRIMARY KEY,
    hpc_dispname text NOT NULL,
    hpc_status text NOT NULL DEFAULT 'Y'
);

-- anc_hidden 'Y': printed only for users with ALLOW_TO_VIEW_HIDDEN_ANTIBIOTICS. aoc_*: zone ranges (mm).
CREATE TABLE antibiotic (
    an_code text PRIMARY KEY,
    anc_desc text NOT NULL,
    anc_minimum text,                                   -- minimum zone
    anc_hidden text NOT NULL DEFAULT 'N',
    aoc_sensrange text,
    aoc_moderange text,
    aoc_resirange text
);

-- 'NGRO' = no growth.
CREATE TABLE organism (
    or_code text PRIMARY KEY,
    orc_desc text NOT NULL
);

-- Approving doctor and first checker of a result line (microbiology, formatted form).
CREATE TABLE result_approval (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    do_code text,
    fchk_docode text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Serology (C), culture (L), microbiology (M) and microscopy (P) results.
CREATE TABLE micro_result (
    mrc_slno text PRIMARY KEY,
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    mic_desc text,                                      -- investigation
    clinical_detl text,
    mrc_diagnosis text,
    mrc_site text,
    mrc_preliminary text,
    mrc_report text,
    mrc_opinion text,
    mrd_colldate timestamp,
    mrd_reporttime timestamp,
    mrc_smear text,
    mrc_labno text,
    mrc_fluidtype text,
    mrc_remarks text,
    mrc_culturereport text,
    centralline text NOT NULL DEFAULT 'N',
    nosocomial text NOT NULL DEFAULT 'N',
    mrc_checkdocode text,                               -- verifying doctor
    mrd_receipt timestamp,
    stype text,
    mrn_samplevol text,                                 -- ml
    anotomicalsite text,
    statusstr text,
    mrd_resulttime text,                                -- date and time of positivity
    microscopy text,
    puscells text,
    epithelialcells text,
    gramstain text,
    ziehlneelsen text,
    grading text,
    fluorescentstain text,
    specialstain text,
    UNIQUE (bmc_slno, bmc_cnt, pd_code)
);

-- Antibiotics the patient is on.
CREATE TABLE micro_patient_antibiotic (
    mrc_slno text NOT NULL,
    mpa_order int NOT NULL,
    an_code text NOT NULL,
    doze text,
    duration text,
    PRIMARY KEY (mrc_slno, mpa_order)
);

-- Organisms isolated (slot 1..4) with growth and resistance details. growth may mark a superscript as 10^^5/^.
CREATE TABLE micro_organism (
    mrc_slno text NOT NULL,
    mro_slot int NOT NULL,
    or_code text NOT NULL,
    growth text,
    growth_remarks text,
    betalactamase text,
    esbl text,
    probablecontaminant text,
    vre text,
    carbapenemase text,
    ampc text,
    methicillinresistance text,
    metallobetalactamase text,
    inducibleclindamycinresistance text,
    PRIMARY KEY (mrc_slno, mro_slot)
);

-- Sensitivity of an organism slot to an antibiotic: S, MS, R or DD, MIC (ug/ml), zone (mm).
CREATE TABLE micro_sensitivity (
    mrc_slno text NOT NULL,
    mro_slot int NOT NULL,
    an_code text NOT NULL,
    mrc_sen text NOT NULL,
    mrc_mic text,
    mrn_zone text,
    PRIMARY KEY (mrc_slno, mro_slot, an_code)
);

-- Histopathology (H, J, K).
CREATE TABLE histo_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    lab_no text,
    hpd_collect timestamp,
    hpd_recvd timestamp,
    hpd_reporton timestamp,
    hdc_hosp text,                                      -- referring hospital
    hpc_doctor text,                                    -- referring doctor
    hdc_additional text,
    hpc_specimen text,
    hpc_sitetaken text,
    hpc_history text,
    hpc_clinical text,
    hpc_macroscopic text,
    hpc_microscopic text,
    hpc_diagnosis text,
    hdc_comment text,
    hdc_commentdetl text,
    hpc_addendum text,
    hpd_addendumdate timestamp,                         -- when the last addendum was entered
    hpc_fcheckdocode text,                              -- verifying doctor
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Formatted form (R): the report as RTF (src_htmldata 'N') or HTML ('Y'), or a scanned page (PNG) instead.
CREATE TABLE scan_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    src_htmldata text NOT NULL DEFAULT 'N',
    src_scandata text,
    src_scanimage bytea,
    src_impression text,
    src_raddocode text,                                 -- reporting doctor, NULL = approver of result_approval
    src_nabl text NOT NULL DEFAULT 'N',
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Blood group (A, B) and Rh type (Y). bgc_rhtype 'P' positive, else negative.
CREATE TABLE blood_group_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    bgc_grpname text,
    bgc_rhtype text NOT NULL,
    bgc_remarks text,
    bgc_remarks_type text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Differential count (D), per cent.
CREATE TABLE dc_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    dcc_neutro text,
    dcc_lymph text,
    dcc_eosin text,
    dcc_baso text,
    dcc_mono text,
    dcc_blast text,
    dcc_pmyelo text,
    dcc_myelo text,
    dcc_mmyelo text,
    dcc_stab text,
    dcc_others text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Glucose tolerance (G): one row per reading.
CREATE TABLE gtt_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    gtn_order int NOT NULL,
    gtc_desc text NOT NULL,
    gtc_fast text,                                      -- blood glucose
    gtc_unit text,
    gtc_normal text,
    gtc_urine text,                                     -- urine sugar
    gtc_urunit text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code, gtn_order)
);

-- Stool (S).
CREATE TABLE stool_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    src_pus text,
    src_rbc text,
    src_ova text,
    src_cyst text,
    src_trupo text,                                     -- trophozoites
    src_others text,
    src_occult text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Urine microscopy (U).
CREATE TABLE urine_micro_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    urc_pus text,
    urc_rbc text,
    urc_epith text,
    urc_crystal text,
    urc_cast text,
    urc_parasite text,
    remarks text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Free form (F): HTML with <br /> line breaks.
CREATE TABLE freeform_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    rpc_details1 text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Cytology, Pap smear (T): texts and 'Y'/'N' findings.
CREATE TABLE cytology_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    cyc_clinical text,
    cyc_specimen text,
    cyc_recommend text,
    cyc_spc_adequacy_sat text NOT NULL DEFAULT 'N',
    cyc_spc_adequacy_unsat text NOT NULL DEFAULT 'N',
    cyc_spc_adequacy_csmear text NOT NULL DEFAULT 'N',
    cyc_spc_adequacy_lbsmear text NOT NULL DEFAULT 'N',
    cyc_asc text NOT NULL DEFAULT 'N',
    cyc_lsil text NOT NULL DEFAULT 'N',
    cyc_hsil text NOT NULL DEFAULT 'N',
    cyc_carcinoma text NOT NULL DEFAULT 'N',
    cyc_asc_us text NOT NULL DEFAULT 'N',
    cyc_asc_h text NOT NULL DEFAULT 'N',
    cyc_lsil_cini text NOT NULL DEFAULT 'N',
    cyc_hsil_encompass text NOT NULL DEFAULT 'N',
    cyc_hsil_invasion text NOT NULL DEFAULT 'N',
    cyc_nos text NOT NULL DEFAULT 'N',
    cyc_neoplast text NOT NULL DEFAULT 'N',
    cyc_ais text NOT NULL DEFAULT 'N',
    cyc_adeno_carci text NOT NULL DEFAULT 'N',
    cyc_neoplasm text NOT NULL DEFAULT 'N',
    cyc_nos_endocervical text NOT NULL DEFAULT 'N',
    cyc_nos_endometrial text NOT NULL DEFAULT 'N',
    cyc_nos_glandular text NOT NULL DEFAULT 'N',
    cyc_neoplast_cervical text NOT NULL DEFAULT 'N',
    cyc_neoplast_glandular text NOT NULL DEFAULT 'N',
    cyc_adeno_carci_cervical text NOT NULL DEFAULT 'N',
    cyc_adeno_carci_metrial text NOT NULL DEFAULT 'N',
    cyc_adeno_carci_other text NOT NULL DEFAULT 'N',
    cyc_org_trichomonas text NOT NULL DEFAULT 'N',
    cyc_org_candida text NOT NULL DEFAULT 'N',
    cyc_org_actinomyces text NOT NULL DEFAULT 'N',
    cyc_org_flora text NOT NULL DEFAULT 'N',
    cyc_org_herpes text NOT NULL DEFAULT 'N',
    cyc_inflamation text NOT NULL DEFAULT 'N',
    cyc_radiation text NOT NULL DEFAULT 'N',
    cyc_iucd text NOT NULL DEFAULT 'N',
    cyc_atrophy text NOT NULL DEFAULT 'N',
    cyc_hysterectomy text NOT NULL DEFAULT 'N',
    cyc_cat_diagnosis text NOT NULL DEFAULT 'N',        -- negative for intraepithelial lesion or malignancy
    cyc_cat_diagnosis_eca text NOT NULL DEFAULT 'N',    -- epithelial cell abnormality
    cyc_cat_diagnosis_other text NOT NULL DEFAULT 'N',
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Semen analysis (E). The texts are never NULL; motility values are per cent numbers.
CREATE TABLE semen_result (
    bmc_slno text NOT NULL,
    bmc_cnt text NOT NULL,
    pd_code text NOT NULL,
    clinic_detls text NOT NULL DEFAULT '',
    prov_diag text NOT NULL DEFAULT '',
    smn_collctdt timestamp,
    smn_examndt timestamp,
    colour text NOT NULL DEFAULT '',
    odour text NOT NULL DEFAULT '',
    liquification text NOT NULL DEFAULT '',
    volume text NOT NULL DEFAULT '',
    viscosity text NOT NULL DEFAULT '',
    reaction text NOT NULL DEFAULT '',
    act_motle_first text NOT NULL DEFAULT '0',
    act_motle_second text NOT NULL DEFAULT '0',
    mod_motle_first text NOT NULL DEFAULT '0',
    mod_motle_second text NOT NULL DEFAULT '0',
    slug_motle_first text NOT NULL DEFAULT '0',
    slug_motle_second text NOT NULL DEFAULT '0',
    non_motle_first text NOT NULL DEFAULT '0',
    non_motle_second text NOT NULL DEFAULT '0',
    normal_forms text NOT NULL DEFAULT '',
    normfrom_range text NOT NULL DEFAULT '',
    sac_oval text NOT NULL DEFAULT '',
    sac_ovalrange text NOT NULL DEFAULT '',
    sac_round text NOT NULL DEFAULT '',
    sac_roundrange text NOT NULL DEFAULT '',
    abnormal_forms text NOT NULL DEFAULT '',
    abnormfrom_range text NOT NULL DEFAULT '',
    sac_double text NOT NULL DEFAULT '',
    giant_head text NOT NULL DEFAULT '',
    sac_tapering text NOT NULL DEFAULT '',
    double_head text NOT NULL DEFAULT '',
    sac_rudimentary text NOT NULL DEFAULT '',
    micro_head text NOT NULL DEFAULT '',
    long_neck text NOT NULL DEFAULT '',
    long_bifid_tail text NOT NULL DEFAULT '',
    pus_cells text NOT NULL DEFAULT '',
    puc_cells_unit text NOT NULL DEFAULT '',
    puc_cells_normal text NOT NULL DEFAULT '',
    rbcs text NOT NULL DEFAULT '',
    rbcs_unit text NOT NULL DEFAULT '',
    rbcs_normal text NOT NULL DEFAULT '',
    parasites text NOT NULL DEFAULT '',
    parasites_unit text NOT NULL DEFAULT '',
    parasites_normal text NOT NULL DEFAULT '',
    epith_cells text NOT NULL DEFAULT '',
    epith_cells_unit text NOT NULL DEFAULT '',
    epith_cells_normal text NOT NULL DEFAULT '',
    immature_cells text NOT NULL DEFAULT '',
    approx_sperm text NOT NULL DEFAULT '',
    aprx_sperm_unit text NOT NULL DEFAULT '',
    aprx_sperm_normal text NOT NULL DEFAULT '',
    abs_sperm_count text NOT NULL DEFAULT '',
    abs_sperm_unit text NOT NULL DEFAULT '',
    abs_sperm_normal text NOT NULL DEFAULT '',
    fruct_estimation text NOT NULL DEFAULT '',         -- printed only when not blank
    fruct_estimation_normal text NOT NULL DEFAULT '',
    sac_spermaug text NOT NULL DEFAULT '',             -- printed only when not blank
    sac_spermaugnormal text NOT NULL DEFAULT '',
    smn_comments text NOT NULL DEFAULT '',
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);
