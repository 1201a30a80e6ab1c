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
