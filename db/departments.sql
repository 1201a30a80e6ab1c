-- Department results (every REPTYPE other than N/X/I) and their sample rows. Load after schema.sql and sample.sql.
-- Department tables are keyed by (bmc_slno, bmc_cnt, pd_code) with pd_code = the sub-test (test_result.tsc_pdcodesub);
-- the microbiology tables hang off micro_result.mrc_slno. Status, sample and technician come from test_result.
-- Bills 2001-2019 (one department each) and 2100, 2101 (PT0002, several departments; 2019 and 2100/2101 give PT0002
-- more than one bill). Every sub-test code is its master's code plus 'S1'.

SET client_min_messages = warning;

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

-- Masters ------------------------------------------------------------------------------------------------------------

INSERT INTO histo_setting (hpc_order, hpc_dispname, hpc_status)
VALUES (1, 'No. of Specimens', 'Y'),
       (2, 'Site / Type of Specimen', 'Y'),
       (3, 'Clinical History', 'Y'),
       (4, 'Clinical Impression', 'Y'),
       (5, 'Gross Description', 'Y'),
       (6, 'Microscopic Description', 'Y'),
       (7, 'Diagnosis', 'Y'),
       (8, 'Comment', 'Y');

INSERT INTO antibiotic (an_code, anc_desc, anc_minimum, anc_hidden, aoc_sensrange, aoc_moderange, aoc_resirange)
VALUES ('AMK', 'Amikacin', '17', 'N', '>= 17', '15 - 16', '<= 14'),
       ('AMX', 'Amoxicillin', '18', 'N', '>= 18', '14 - 17', '<= 13'),
       ('AZM', 'Azithromycin', '13', 'N', '>= 13', '', '<= 12'),
       ('CIP', 'Ciprofloxacin', '21', 'N', '>= 21', '16 - 20', '<= 15'),
       ('COL', 'Colistin', '11', 'Y', '>= 11', '', '<= 10'),
       ('COT', 'Cotrimoxazole', '16', 'N', '>= 16', '11 - 15', '<= 10'),
       ('CRO', 'Ceftriaxone', '23', 'N', '>= 23', '20 - 22', '<= 19'),
       ('CTX', 'Cefotaxime', '26', 'N', '>= 26', '23 - 25', '<= 22'),
       ('GEN', 'Gentamicin', '15', 'N', '>= 15', '13 - 14', '<= 12'),
       ('MEM', 'Meropenem', '23', 'N', '>= 23', '20 - 22', '<= 19'),
       ('NIT', 'Nitrofurantoin', '17', 'N', '>= 17', '15 - 16', '<= 14');

INSERT INTO organism (or_code, orc_desc)
VALUES ('ECOLI', 'Escherichia coli'),
       ('KPNE', 'Klebsiella pneumoniae'),
       ('SAUR', 'Staphylococcus aureus'),
       ('NGRO', 'No growth');

-- Core rows: doctor, page groups, procedures (master + sub-test), bills, samples, result lines ----------------------

INSERT INTO doctor (do_code, doc_name, docqul, spc_desc, sig)
VALUES ('D2', 'Sara Mehta', 'MBBS, MD (Microbiology)', 'Microbiology', decode('89504e470d0a1a0a0000000d4948445200000050000000180802000000e278edfb000000b04944415478daed97510e80200c437b08bf3da7b7d77f49b6d10e2432c21701ed83b20ddc9b3514700117f0d6c0c779bdfa9f815bdaf59921d2c6c7f56dfd12d85690a56f847d786071421cd51e9c011cfc1f2dcba61299916b66ddd8c155343306d112f37b8f8e3b6a8c3033e77f423db10a4369e3114e89436eca6080154d76c64e49367654ef06d635b55f48afcc82651f5cb0dc2a222b51d3171b336be315ea6db8de98b9fdf51e2ee0022e60a73d87001c0c49889ca10000000049454e44ae426082', 'hex'));

INSERT INTO proc_group (pg_code, pgc_desc, pgn_order)
VALUES ('PG12', 'MICROBIOLOGY', 12),
       ('PG13', 'SEROLOGY', 13),
       ('PG14', 'HISTOPATHOLOGY', 14),
       ('PG15', 'BLOOD BANK', 15),
       ('PG16', 'CLINICAL PATHOLOGY', 16),
       ('PG17', 'CYTOLOGY', 17),
       ('PG18', 'CARDIOLOGY', 18);

INSERT INTO procedure (pd_code, pdc_desc, reptype, pg_code, tgn_no)
VALUES ('A01', 'ABO Grouping', 'A', 'PG15', 1),
       ('A01S1', 'ABO Group and Rh Type', 'A', 'PG15', 1),
       ('B01', 'Blood Group Determination', 'B', 'PG15', 1),
       ('B01S1', 'Blood Group (Forward and Reverse)', 'B', 'PG15', 1),
       ('C01', 'Widal Test', 'C', 'PG13', 1),
       ('C01S1', 'Widal Test (Tube Agglutination)', 'C', 'PG13', 1),
       ('D01', 'Differential Count', 'D', 'PG10', 1),
       ('D01S1', 'Differential Leucocyte Count', 'D', 'PG10', 1),
       ('E01', 'Semen Analysis', 'E', 'PG16', 1),
       ('E01S1', 'Semen Analysis (Routine)', 'E', 'PG16', 1),
       ('F01', 'Peripheral Smear', 'F', 'PG10', 1),
       ('F01S1', 'Peripheral Smear Study', 'F', 'PG10', 1),
       ('G01', 'Glucose Tolerance Test', 'G', 'PG09', 1),
       ('G01S1', 'Oral Glucose Tolerance Test (75 g)', 'G', 'PG09', 1),
       ('H01', 'Histopathology - Small Biopsy', 'H', 'PG14', 1),
       ('H01S1', 'Biopsy Examination', 'H', 'PG14', 1),
       ('J01', 'Histopathology - Large Specimen', 'J', 'PG14', 1),
       ('J01S1', 'Resected Specimen Examination', 'J', 'PG14', 1),
       ('K01', 'Frozen Section', 'K', 'PG14', 1),
       ('K01S1', 'Intraoperative Frozen Section', 'K', 'PG14', 1),
       ('L01', 'Urine Culture', 'L', 'PG12', 1),
       ('L01S1', 'Urine Culture and Sensitivity', 'L', 'PG12', 1),
       ('M01', 'Blood Culture', 'M', 'PG12', 1),
       ('M01S1', 'Blood Culture and Sensitivity (Aerobic)', 'M', 'PG12', 1),
       ('P01', 'Sputum AFB', 'P', 'PG12', 1),
       ('P01S1', 'Sputum for AFB (ZN Stain)', 'P', 'PG12', 1),
       ('R01', 'Bone Marrow Aspiration', 'R', 'PG10', 1),
       ('R01S1', 'Bone Marrow Aspiration Report', 'R', 'PG10', 1),
       ('R02', 'ECG', 'R', 'PG18', 1),
       ('R02S1', 'ECG (12 Lead)', 'R', 'PG18', 1),
       ('S01', 'Stool Routine', 'S', 'PG16', 1),
       ('S01S1', 'Stool Routine Examination', 'S', 'PG16', 1),
       ('T01', 'Pap Smear', 'T', 'PG17', 1),
       ('T01S1', 'Cervical Pap Smear (Bethesda)', 'T', 'PG17', 1),
       ('U01', 'Urine Microscopy', 'U', 'PG16', 1),
       ('U01S1', 'Urine Microscopic Examination', 'U', 'PG16', 1),
       ('Y01', 'Rh Typing', 'Y', 'PG15', 1),
       ('Y01S1', 'Rh (D) Typing', 'Y', 'PG15', 1);

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('2001', 'B2001', 'PT0001', 'H1', '2024-06-01 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '21', NULL),
       ('2002', 'B2002', 'PT0001', 'H1', '2024-06-02 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '22', NULL),
       ('2003', 'B2003', 'PT0001', 'H1', '2024-06-03 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '23', NULL),
       ('2004', 'B2004', 'PT0001', 'H1', '2024-06-04 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '24', NULL),
       ('2005', 'B2005', 'PT0001', 'H1', '2024-06-05 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '25', NULL),
       ('2006', 'B2006', 'PT0001', 'H1', '2024-06-06 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '26', NULL),
       ('2007', 'B2007', 'PT0001', 'H1', '2024-06-07 08:30', 'D1', NULL, 'Gastroenterology', 'N', 'N', '27', NULL),
       ('2008', 'B2008', 'PT0001', 'H1', '2024-06-08 08:30', 'D1', NULL, 'General Surgery', 'N', 'N', '28', NULL),
       ('2009', 'B2009', 'PT0001', 'H1', '2024-06-09 08:30', 'D1', NULL, 'General Surgery', 'N', 'N', '29', NULL),
       ('2010', 'B2010', 'PT0001', 'H1', '2024-06-10 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '30', NULL),
       ('2011', 'B2011', 'PT0001', 'H1', '2024-06-11 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '31', NULL),
       ('2012', 'B2012', 'PT0001', 'H1', '2024-06-12 08:30', 'D1', NULL, 'Pulmonology', 'N', 'N', '32', NULL),
       ('2013', 'B2013', 'PT0001', 'H1', '2024-06-13 08:30', 'D1', NULL, 'Haematology', 'N', 'N', '33', NULL),
       ('2014', 'B2014', 'PT0001', 'H1', '2024-06-14 08:30', 'D1', NULL, 'Cardiology', 'N', 'N', '34', NULL),
       ('2015', 'B2015', 'PT0001', 'H1', '2024-06-15 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '35', NULL),
       ('2016', 'B2016', 'PT0001', 'H1', '2024-06-16 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '36', NULL),
       ('2017', 'B2017', 'PT0001', 'H1', '2024-06-17 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '37', NULL),
       ('2018', 'B2018', 'PT0001', 'H1', '2024-06-18 08:30', 'D1', NULL, 'Urology', 'N', 'N', '38', NULL),
       ('2019', 'B2019', 'PT0002', 'H1', '2024-06-19 08:30', 'D1', 'IP0001', 'Gynaecology', 'N', 'Y', NULL, NULL),
       ('2100', 'B2100', 'PT0002', 'H1', '2024-06-20 08:30', 'D1', 'IP0001', 'Internal Medicine', 'N', 'Y', NULL, '2024-06-20 08:00'),
       ('2101', 'B2101', 'PT0002', 'H1', '2024-06-21 08:30', 'D1', 'IP0001', 'Internal Medicine', 'N', 'Y', NULL, NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S2001A', '2001', '2024-06-01 08:40', 'Whole blood (EDTA)', '2024-06-01 09:00', 'N', 'U1'),
       ('S2002A', '2002', '2024-06-02 08:40', 'Whole blood (EDTA)', '2024-06-02 09:00', 'N', 'U1'),
       ('S2003A', '2003', '2024-06-03 08:40', 'Serum', '2024-06-03 09:00', 'N', 'U1'),
       ('S2004A', '2004', '2024-06-04 08:40', 'Whole blood (EDTA)', '2024-06-04 09:00', 'N', 'U1'),
       ('S2005A', '2005', '2024-06-05 08:40', 'Whole blood (EDTA)', '2024-06-05 09:00', 'N', 'U1'),
       ('S2006A', '2006', '2024-06-06 08:40', 'Fluoride plasma and urine', '2024-06-06 09:00', 'N', 'U1'),
       ('S2007A', '2007', '2024-06-07 09:00', 'Tissue in formalin', '2024-06-07 11:00', 'N', 'U1'),
       ('S2008A', '2008', '2024-06-08 09:00', 'Tissue in formalin', '2024-06-08 11:00', 'N', 'U1'),
       ('S2009A', '2009', '2024-06-09 09:00', 'Fresh tissue', '2024-06-09 09:10', 'N', 'U1'),
       ('S2010A', '2010', '2024-06-10 08:40', 'Midstream urine', '2024-06-10 09:00', 'N', 'U1'),
       ('S2011A', '2011', '2024-06-11 08:40', 'Blood culture bottle', '2024-06-11 09:00', 'N', 'U1'),
       ('S2012A', '2012', '2024-06-12 08:40', 'Sputum', '2024-06-12 09:00', 'N', 'U1'),
       ('S2013A', '2013', '2024-06-13 08:40', 'Bone marrow aspirate', '2024-06-13 09:00', 'N', 'U1'),
       ('S2014A', '2014', '2024-06-14 09:00', 'ECG tracing', '2024-06-14 09:00', 'N', 'U1'),
       ('S2015A', '2015', '2024-06-15 08:40', 'Stool', '2024-06-15 09:00', 'N', 'U1'),
       ('S2016A', '2016', '2024-06-16 08:40', 'Urine', '2024-06-16 09:00', 'N', 'U1'),
       ('S2017A', '2017', '2024-06-17 08:40', 'Whole blood (EDTA)', '2024-06-17 09:00', 'N', 'U1'),
       ('S2018A', '2018', '2024-06-18 08:40', 'Semen', '2024-06-18 09:00', 'N', 'U1'),
       ('S2019A', '2019', '2024-06-19 09:00', 'Cervical smear', '2024-06-19 09:30', 'N', 'U1'),
       ('S2100A', '2100', '2024-06-20 08:40', 'Whole blood (EDTA)', '2024-06-20 09:00', 'N', 'U1'),
       ('S2100B', '2100', '2024-06-20 08:41', 'Serum', '2024-06-20 09:00', 'N', 'U1'),
       ('S2100C', '2100', '2024-06-20 08:42', 'Stool', '2024-06-20 09:00', 'N', 'U1'),
       ('S2100D', '2100', '2024-06-20 08:43', 'Urine', '2024-06-20 09:00', 'N', 'U1'),
       ('S2100E', '2100', '2024-06-20 08:44', 'Blood culture bottle', '2024-06-20 09:00', 'N', 'U1'),
       ('S2100F', '2100', '2024-06-20 10:00', 'Tissue in formalin', '2024-06-20 11:00', 'N', 'U1'),
       ('S2100G', '2100', '2024-06-20 08:45', 'Bone marrow aspirate', '2024-06-20 09:00', 'N', 'U1'),
       ('S2101A', '2101', '2024-06-21 08:40', 'Whole blood (EDTA)', '2024-06-21 09:00', 'N', 'U1'),
       ('S2101B', '2101', '2024-06-21 08:41', 'Fluoride plasma and urine', '2024-06-21 09:00', 'N', 'U1'),
       ('S2101C', '2101', '2024-06-21 08:42', 'Stool', '2024-06-21 09:00', 'N', 'U1');

-- 2007 (histopathology) has an addendum.
INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('2001', '1', 'A01', 'A01S1', 'A01', 'S2001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-01 10:00', '2024-06-01 10:30'),
       ('2002', '1', 'B01', 'B01S1', 'B01', 'S2002A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-02 10:00', '2024-06-02 10:30'),
       ('2003', '1', 'C01', 'C01S1', 'C01', 'S2003A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-03 12:00', '2024-06-03 12:30'),
       ('2004', '1', 'D01', 'D01S1', 'D01', 'S2004A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-04 10:00', '2024-06-04 10:30'),
       ('2005', '1', 'F01', 'F01S1', 'F01', 'S2005A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-05 10:00', '2024-06-05 10:30'),
       ('2006', '1', 'G01', 'G01S1', 'G01', 'S2006A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-06 11:30', '2024-06-06 12:00'),
       ('2007', '1', 'H01', 'H01S1', 'H01', 'S2007A', 'LT1', 'Y', 'N', 'Y', 'U1', '2024-06-09 15:00', '2024-06-09 16:00'),
       ('2008', '1', 'J01', 'J01S1', 'J01', 'S2008A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-10 15:00', '2024-06-10 16:00'),
       ('2009', '1', 'K01', 'K01S1', 'K01', 'S2009A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-09 09:40', '2024-06-09 09:45'),
       ('2010', '1', 'L01', 'L01S1', 'L01', 'S2010A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-12 10:00', '2024-06-12 10:30'),
       ('2011', '1', 'M01', 'M01S1', 'M01', 'S2011A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-13 10:00', '2024-06-13 10:30'),
       ('2012', '1', 'P01', 'P01S1', 'P01', 'S2012A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-12 15:00', '2024-06-12 15:30'),
       ('2013', '1', 'R01', 'R01S1', 'R01', 'S2013A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-13 16:00', '2024-06-13 17:00'),
       ('2014', '1', 'R02', 'R02S1', 'R02', 'S2014A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-14 10:00', '2024-06-14 10:30'),
       ('2015', '1', 'S01', 'S01S1', 'S01', 'S2015A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-15 10:00', '2024-06-15 10:30'),
       ('2016', '1', 'U01', 'U01S1', 'U01', 'S2016A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-16 10:00', '2024-06-16 10:30'),
       ('2017', '1', 'Y01', 'Y01S1', 'Y01', 'S2017A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-17 10:00', '2024-06-17 10:30'),
       ('2018', '1', 'E01', 'E01S1', 'E01', 'S2018A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-18 10:00', '2024-06-18 10:30'),
       ('2019', '1', 'T01', 'T01S1', 'T01', 'S2019A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-20 10:00', '2024-06-20 10:30'),
       ('2100', '1', 'A01', 'A01S1', 'A01', 'S2100A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-20 10:00', '2024-06-20 10:30'),
       ('2100', '2', 'C01', 'C01S1', 'C01', 'S2100B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-20 12:00', '2024-06-20 12:30'),
       ('2100', '3', 'D01', 'D01S1', 'D01', 'S2100A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-20 10:00', '2024-06-20 10:30'),
       ('2100', '4', 'F01', 'F01S1', 'F01', 'S2100A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-20 10:10', '2024-06-20 10:40'),
       ('2100', '5', 'G01', 'G01S1', 'G01', 'S2100B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-20 11:30', '2024-06-20 12:00'),
       ('2100', '6', 'H01', 'H01S1', 'H01', 'S2100F', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-22 15:00', '2024-06-22 16:00'),
       ('2100', '7', 'M01', 'M01S1', 'M01', 'S2100E', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-25 10:00', '2024-06-25 10:30'),
       ('2100', '8', 'R01', 'R01S1', 'R01', 'S2100G', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-20 16:00', '2024-06-20 17:00'),
       ('2100', '9', 'S01', 'S01S1', 'S01', 'S2100C', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-20 10:00', '2024-06-20 10:30'),
       ('2100', '10', 'U01', 'U01S1', 'U01', 'S2100D', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-20 10:00', '2024-06-20 10:30'),
       ('2100', '11', 'Y01', 'Y01S1', 'Y01', 'S2100A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-20 10:00', '2024-06-20 10:30'),
       ('2101', '1', 'A01', 'A01S1', 'A01', 'S2101A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-21 10:00', '2024-06-21 10:30'),
       ('2101', '2', 'D01', 'D01S1', 'D01', 'S2101A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-21 10:00', '2024-06-21 10:30'),
       ('2101', '3', 'G01', 'G01S1', 'G01', 'S2101B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-21 11:30', '2024-06-21 12:00'),
       ('2101', '4', 'S01', 'S01S1', 'S01', 'S2101C', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-21 10:00', '2024-06-21 10:30'),
       ('2101', '5', 'Y01', 'Y01S1', 'Y01', 'S2101A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-06-21 10:00', '2024-06-21 10:30');

-- Department rows ------------------------------------------------------------------------------------------------------

INSERT INTO result_approval (bmc_slno, bmc_cnt, pd_code, do_code, fchk_docode)
VALUES ('2011', '1', 'M01S1', 'D1', 'D2'),
       ('2013', '1', 'R01S1', 'D1', 'D2'),
       ('2014', '1', 'R02S1', 'D1', 'D2'),
       ('2100', '7', 'M01S1', 'D1', 'D2'),
       ('2100', '8', 'R01S1', 'D1', NULL);

INSERT INTO blood_group_result (bmc_slno, bmc_cnt, pd_code, bgc_grpname, bgc_rhtype, bgc_remarks, bgc_remarks_type)
VALUES ('2001', '1', 'A01S1', 'B+', 'P', 'Forward and reverse grouping concordant.', NULL),
       ('2002', '1', 'B01S1', 'O-', 'N', 'Weak D test negative.', NULL),
       ('2017', '1', 'Y01S1', NULL, 'P', NULL, 'Rh (D) positive by tube method.'),
       ('2100', '1', 'A01S1', 'A+', 'P', 'Forward and reverse grouping concordant.', NULL),
       ('2100', '11', 'Y01S1', NULL, 'P', NULL, 'Rh (D) positive by gel card.'),
       ('2101', '1', 'A01S1', 'A+', 'P', 'Repeat grouping agrees with B2100.', NULL),
       ('2101', '5', 'Y01S1', NULL, 'P', NULL, 'Repeat Rh typing agrees with B2100.');

INSERT INTO dc_result (bmc_slno, bmc_cnt, pd_code, dcc_neutro, dcc_lymph, dcc_eosin, dcc_baso, dcc_mono, dcc_blast,
    dcc_pmyelo, dcc_myelo, dcc_mmyelo, dcc_stab, dcc_others)
VALUES ('2004', '1', 'D01S1', '62', '30', '3', '0', '5', '0', '0', '0', '0', '0', 'No abnormal cells seen.'),
       ('2100', '3', 'D01S1', '78', '15', '1', '0', '4', '0', '0', '1', '1', '0', 'Toxic granules in neutrophils.'),
       ('2101', '2', 'D01S1', '70', '22', '2', '0', '6', '0', '0', '0', '0', '0', NULL);

INSERT INTO gtt_result (bmc_slno, bmc_cnt, pd_code, gtn_order, gtc_desc, gtc_fast, gtc_unit, gtc_normal, gtc_urine, gtc_urunit)
VALUES ('2006', '1', 'G01S1', 1, 'Fasting', '92', 'mg/dL', '70 - 100', 'Nil', NULL),
       ('2006', '1', 'G01S1', 2, 'After 1 hour', '165', 'mg/dL', 'below 180', 'Nil', NULL),
       ('2006', '1', 'G01S1', 3, 'After 2 hours', '128', 'mg/dL', 'below 140', 'Trace', 'g/dL'),
       ('2100', '5', 'G01S1', 1, 'Fasting', '118', 'mg/dL', '70 - 100', 'Nil', NULL),
       ('2100', '5', 'G01S1', 2, 'After 2 hours', '212', 'mg/dL', 'below 140', '+', 'g/dL'),
       ('2101', '3', 'G01S1', 1, 'Fasting', '104', 'mg/dL', '70 - 100', 'Nil', NULL),
       ('2101', '3', 'G01S1', 2, 'After 2 hours', '176', 'mg/dL', 'below 140', 'Nil', NULL);

INSERT INTO stool_result (bmc_slno, bmc_cnt, pd_code, src_pus, src_rbc, src_ova, src_cyst, src_trupo, src_others, src_occult)
VALUES ('2015', '1', 'S01S1', '2-4 /hpf', 'Nil', 'Not seen', 'Not seen', 'Not seen', 'Occasional yeast cells', 'Negative'),
       ('2100', '9', 'S01S1', '8-10 /hpf', '2-3 /hpf', 'Not seen', 'Cysts of E. histolytica', 'Not seen', NULL, 'Positive'),
       ('2101', '4', 'S01S1', '1-2 /hpf', 'Nil', 'Not seen', 'Not seen', 'Not seen', NULL, 'Negative');

INSERT INTO urine_micro_result (bmc_slno, bmc_cnt, pd_code, urc_pus, urc_rbc, urc_epith, urc_crystal, urc_cast, urc_parasite, remarks)
VALUES ('2016', '1', 'U01S1', '3-5 /hpf', '0-1 /hpf', '2-3 /hpf', 'Calcium oxalate (+)', 'Nil', 'Nil', 'Mild pyuria.'),
       ('2100', '10', 'U01S1', '10-12 /hpf', '1-2 /hpf', '4-5 /hpf', 'Nil', 'Granular casts (occasional)', 'Nil', 'Suggest urine culture.');

INSERT INTO freeform_result (bmc_slno, bmc_cnt, pd_code, rpc_details1)
VALUES ('2005', '1', 'F01S1', 'RBC: Normocytic normochromic.<br />WBC: Normal in number and distribution, no immature cells.<br />Platelets: Adequate.<br /><b>Impression:</b> Normal peripheral smear.'),
       ('2100', '4', 'F01S1', 'RBC: Normocytic normochromic.<br />WBC: Neutrophilic leucocytosis with toxic granules.<br />Platelets: Adequate.<br /><b>Impression:</b> Suggestive of bacterial infection.');

INSERT INTO histo_result (bmc_slno, bmc_cnt, pd_code, lab_no, hpd_collect, hpd_recvd, hpd_reporton, hdc_hosp, hpc_doctor,
    hdc_additional, hpc_specimen, hpc_sitetaken, hpc_history, hpc_clinical, hpc_macroscopic, hpc_microscopic, hpc_diagnosis,
    hdc_comment, hdc_commentdetl, hpc_addendum, hpc_fcheckdocode, hpd_addendumdate)
VALUES ('2007', '1', 'H01S1', 'HP-24-0107', '2024-06-07 09:00', '2024-06-07 11:00', '2024-06-09 16:00', 'City General Hospital',
        'Dr. John Carter', 'Blocks and slides are kept in the department.', 'One', 'Gastric antrum, endoscopic biopsy',
        'Epigastric pain for three months.', 'Chronic gastritis.',
        'Three grey-white tissue bits, the largest 0.3 cm. All embedded.',
        'Antral mucosa with moderate chronic inflammation and neutrophils in the glands. Helicobacter-like organisms are seen on the surface. No dysplasia.',
        'Chronic active gastritis, Helicobacter associated.', 'Comment', 'Eradication therapy and a follow-up endoscopy are suggested.',
        'Giemsa stain confirms Helicobacter pylori.', 'D1', '2024-06-10 12:15'),
       ('2008', '1', 'J01S1', 'HP-24-0108', '2024-06-08 09:00', '2024-06-08 11:00', '2024-06-10 16:00', 'City General Hospital',
        'Dr. John Carter', NULL, 'One', 'Gall bladder, cholecystectomy',
        'Recurrent right upper quadrant pain.', 'Chronic calculous cholecystitis.',
        'Gall bladder 7 x 3 cm with a wall of 0.4 cm. Two yellow stones of 1 cm.',
        'Gall bladder wall with chronic inflammation, fibrosis and Rokitansky-Aschoff sinuses.',
        'Chronic calculous cholecystitis.', NULL, NULL, NULL, 'D1', NULL),
       ('2009', '1', 'K01S1', 'FS-24-0009', '2024-06-09 09:00', '2024-06-09 09:10', '2024-06-09 09:40', NULL,
        'Dr. John Carter', 'Reported by telephone to the theatre at 09:40.', 'One', 'Breast lump, left, excision',
        'Palpable lump for two months.', 'Fibroadenoma.',
        'Well circumscribed grey-white nodule of 2 cm.', 'Frozen section: benign biphasic lesion.',
        'Benign, consistent with fibroadenoma. Paraffin sections to follow.', NULL, NULL, NULL, 'D1', NULL),
       ('2100', '6', 'H01S1', 'HP-24-0120', '2024-06-20 10:00', '2024-06-20 11:00', '2024-06-22 16:00', 'City General Hospital',
        'Dr. John Carter', NULL, 'One', 'Skin, right forearm, punch biopsy',
        'Itchy plaque for six weeks.', 'Psoriasis.',
        'Skin core of 0.4 cm. Embedded whole.',
        'Regular acanthosis, parakeratosis with neutrophils and thin suprapapillary plates.',
        'Psoriasiform dermatitis, consistent with psoriasis.', 'Comment', 'Correlate clinically.', NULL, 'D1', NULL);

-- The RTF report of 2013 and the scanned ECG of 2014 (a PNG).
INSERT INTO scan_result (bmc_slno, bmc_cnt, pd_code, src_htmldata, src_scandata, src_scanimage, src_impression, src_raddocode, src_nabl)
VALUES ('2013', '1', 'R01S1', 'N',
        '{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0\fs20{\b Bone marrow aspiration}\par Site: posterior superior iliac spine.\par Cellularity: normocellular marrow particles.\par Erythropoiesis: normoblastic.\par Myelopoiesis: normal maturation, myeloid to erythroid ratio 3:1.\par Megakaryocytes: adequate.\par}',
        NULL, '{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0\fs20 Normal bone marrow, no evidence of malignancy.\par}', 'D1', 'Y'),
       ('2014', '1', 'R02S1', 'N', NULL, decode('89504e470d0a1a0a0000000d49484452000000a00000005a0802000000b0a4ca05000001274944415478daeddc310e84300c44510ee1fb1f850bd1d0d050414381101d7288f3226ff58bd1fa2f294662a7759e4de199cecfbe2d6f83f64e09261825182518251825182518257834c1469385baa25182518251825182518209b62c82d1e24d5644346967e42635596770935fa5dca42bdaa209b66882e5122c9760b904136cd1045b748782354a9a2c4f922bdaa209269860b904cb25582ec1045b34c116adc9d22869b2e4fef38a8eeb247f61b904cb2598608b2e2e38ee27ed0bcbf504cb25582ec1a3088e97f32c53728edc6f8ff783bd008e128c128c128c128c128c124cb06595126cfce33bea8a4609460946094609460926d8b208463559469385baa25182518209b60e82518251825182514d96d164a104138c128c128c128c128c128c123c123d003840c4e9028a16530000000049454e44ae426082', 'hex'), NULL, NULL, 'N'),
       ('2100', '8', 'R01S1', 'N',
        '{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0\fs20{\b Bone marrow aspiration}\par Cellularity: hypercellular.\par Myelopoiesis: left shift with toxic changes.\par Blasts: 2 per cent.\par}',
        NULL, '{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0\fs20 Reactive marrow.\par}', NULL, 'N');

INSERT INTO cytology_result (bmc_slno, bmc_cnt, pd_code, cyc_clinical, cyc_specimen, cyc_recommend, cyc_spc_adequacy_sat,
    cyc_spc_adequacy_csmear, cyc_org_candida, cyc_inflamation, cyc_cat_diagnosis)
VALUES ('2019', '1', 'T01S1', 'Routine screening, white discharge.', 'Conventional cervical smear',
        'Treat the candida infection; repeat screening in three years.', 'Y', 'Y', 'Y', 'Y', 'Y');

INSERT INTO semen_result (bmc_slno, bmc_cnt, pd_code, clinic_detls, prov_diag, smn_collctdt, smn_examndt, colour, odour,
    liquification, volume, viscosity, reaction, act_motle_first, act_motle_second, mod_motle_first, mod_motle_second,
    slug_motle_first, slug_motle_second, non_motle_first, non_motle_second, normal_forms, normfrom_range, sac_oval,
    sac_ovalrange, sac_round, sac_roundrange, abnormal_forms, abnormfrom_range, sac_double, giant_head, sac_tapering,
    double_head, sac_rudimentary, micro_head, long_neck, long_bifid_tail, pus_cells, puc_cells_unit, puc_cells_normal, rbcs,
    rbcs_unit, rbcs_normal, parasites, parasites_unit, parasites_normal, epith_cells, epith_cells_unit, epith_cells_normal,
    immature_cells, approx_sperm, aprx_sperm_unit, aprx_sperm_normal, abs_sperm_count, abs_sperm_unit, abs_sperm_normal,
    fruct_estimation, fruct_estimation_normal, sac_spermaug, sac_spermaugnormal, smn_comments)
VALUES ('2018', '1', 'E01S1', 'Infertility work-up, 3 days of abstinence.', 'Primary infertility', '2024-06-18 08:30',
        '2024-06-18 09:15', 'Greyish white', 'Characteristic', 'Complete in 20 minutes', '2.8 ml', 'Normal', 'Alkaline',
        '35', '30', '20', '18', '10', '12', '35', '40', '6 %', '>= 4 %', '4 %', '', '2 %', '', '94 %', '', '1 %', '2 %', '3 %',
        '1 %', '0 %', '2 %', '1 %', '1 %', '2-3', '/hpf', '< 5', 'Nil', '/hpf', 'Nil', 'Nil', '', 'Nil', '1-2', '/hpf', '',
        'Occasional', '48', 'million/ml', '>= 15', '134', 'million/ejaculate', '>= 39', 'Present', 'Present', '', '',
        'Normozoospermia.');

-- Microbiology: C 2003 and 2100, L 2010, M 2011 (two organisms, hidden colistin) and 2100 (no growth), P 2012.
INSERT INTO micro_result (mrc_slno, bmc_slno, bmc_cnt, pd_code, mic_desc, clinical_detl, mrc_diagnosis, mrc_site,
    mrc_preliminary, mrc_report, mrc_opinion, mrd_colldate, mrd_reporttime, mrc_smear, mrc_labno, mrc_fluidtype, mrc_remarks,
    mrc_culturereport, centralline, nosocomial, mrc_checkdocode, mrd_receipt, stype, mrn_samplevol, anotomicalsite, statusstr,
    mrd_resulttime, microscopy, puscells, epithelialcells, gramstain, ziehlneelsen, grading, fluorescentstain, specialstain)
VALUES ('MR2003', '2003', '1', 'C01S1', 'Widal test', 'Fever for seven days.', 'Enteric fever', 'Venous blood',
        'S. Typhi O 1:160, S. Typhi H 1:320', 'S. Paratyphi AH 1:40, S. Paratyphi BH 1:40', 'Significant titres against S. Typhi.',
        '2024-06-03 08:40', '2024-06-03 12:30', NULL, NULL, NULL, NULL, NULL, 'N', 'N', NULL,
        NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
       ('MR2010', '2010', '1', 'L01S1', 'Urine culture', 'Burning micturition for four days.', 'Urinary tract infection',
        'Midstream urine', NULL, NULL, 'Significant bacteriuria; treat according to sensitivity.',
        '2024-06-10 08:40', '2024-06-12 10:30', 'Pus cells 10-15 /hpf, Gram negative bacilli', 'MB-24-0210', NULL, NULL, NULL,
        'N', 'N', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
       ('MR2011', '2011', '1', 'M01S1', 'Aerobic blood culture (automated)', 'Fever with chills.', 'Sepsis', 'Peripheral vein',
        NULL, NULL, NULL, '2024-06-11 08:40', '2024-06-13 10:30', 'Gram negative bacilli', 'MB-24-0211', 'Blood',
        'Reported to the ward by telephone on 12/06/2024.', 'Two organisms grown after 18 hours of incubation.', 'Y', 'N', 'D2',
        '2024-06-11 09:00', 'Peripheral venous blood', '8', 'Left antecubital vein', 'Final', '12/06/2024 06:30',
        'Gram negative bacilli seen', NULL, NULL, 'Gram negative bacilli', NULL, NULL, NULL, NULL),
       ('MR2012', '2012', '1', 'P01S1', 'Sputum AFB', 'Cough for four weeks with weight loss.', 'Pulmonary tuberculosis?',
        'Sputum (early morning)', 'Acid fast bacilli seen on Ziehl-Neelsen stain.', 'AFB positive (1+): 10-99 AFB in 100 fields.',
        'Start anti-tubercular treatment as per the programme.', '2024-06-12 08:40', '2024-06-12 15:30', NULL, NULL, NULL, NULL,
        NULL, 'N', 'N', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'Positive', '1+', NULL, NULL),
       ('MR2100C', '2100', '2', 'C01S1', 'Widal test', 'Fever for four days.', 'Enteric fever?', 'Venous blood',
        'S. Typhi O 1:80, S. Typhi H 1:80', 'S. Paratyphi AH nil, S. Paratyphi BH nil', 'Titres not significant; repeat after a week.',
        '2024-06-20 08:41', '2024-06-20 12:30', NULL, NULL, NULL, NULL, NULL, 'N', 'N', NULL,
        NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
       ('MR2100M', '2100', '7', 'M01S1', 'Aerobic blood culture (automated)', 'Fever with chills.', 'Sepsis?', 'Peripheral vein',
        NULL, NULL, NULL, '2024-06-20 08:44', '2024-06-25 10:30', NULL, 'MB-24-0220', 'Blood', NULL,
        'No growth after five days of incubation.', 'N', 'Y', 'D2', '2024-06-20 09:00', 'Peripheral venous blood', '10',
        'Right antecubital vein', 'Final', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);

INSERT INTO micro_patient_antibiotic (mrc_slno, mpa_order, an_code, doze, duration)
VALUES ('MR2003', 1, 'CRO', '1 g IV twice a day', '3 days'),
       ('MR2003', 2, 'AZM', '500 mg once a day', '2 days'),
       ('MR2010', 1, 'NIT', '100 mg twice a day', '2 days'),
       ('MR2012', 1, 'AMX', '500 mg three times a day', '5 days'),
       ('MR2100C', 1, 'CRO', '2 g IV once a day', '1 day');

INSERT INTO micro_organism (mrc_slno, mro_slot, or_code, growth, growth_remarks, betalactamase, esbl, probablecontaminant,
    vre, carbapenemase, ampc, methicillinresistance, metallobetalactamase, inducibleclindamycinresistance)
VALUES ('MR2010', 1, 'ECOLI', '> 10^5 CFU/ml', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
       ('MR2011', 1, 'ECOLI', '10^^5/^ CFU/ml', 'ESBL producer', 'Positive', 'Positive', NULL, NULL, 'Negative', 'Negative', NULL, 'Negative', NULL),
       ('MR2011', 2, 'KPNE', '10^^3/^ CFU/ml', 'Scanty growth', NULL, 'Negative', 'Possible', NULL, 'Negative', NULL, NULL, NULL, NULL),
       ('MR2100M', 1, 'NGRO', 'No growth after five days', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);

INSERT INTO micro_sensitivity (mrc_slno, mro_slot, an_code, mrc_sen, mrc_mic, mrn_zone)
VALUES ('MR2010', 1, 'AMK', 'S', NULL, '20'),
       ('MR2010', 1, 'CIP', 'R', NULL, '12'),
       ('MR2010', 1, 'COT', 'R', NULL, '9'),
       ('MR2010', 1, 'CTX', 'MS', NULL, '24'),
       ('MR2010', 1, 'GEN', 'S', NULL, '18'),
       ('MR2010', 1, 'NIT', 'S', NULL, '21'),
       ('MR2011', 1, 'AMK', 'S', '4', '21'),
       ('MR2011', 1, 'CIP', 'R', '> 4', '10'),
       ('MR2011', 1, 'COL', 'S', '0.5', '14'),
       ('MR2011', 1, 'CTX', 'R', '> 64', '8'),
       ('MR2011', 1, 'GEN', 'MS', '8', '14'),
       ('MR2011', 1, 'MEM', 'S', '< 0.25', '28'),
       ('MR2011', 2, 'AMK', 'S', '2', '23'),
       ('MR2011', 2, 'CIP', 'S', '0.25', '25'),
       ('MR2011', 2, 'COL', 'S', '0.5', '15'),
       ('MR2011', 2, 'CTX', 'S', '1', '28'),
       ('MR2011', 2, 'GEN', 'S', '1', '19'),
       ('MR2011', 2, 'MEM', 'S', '< 0.25', '30');
