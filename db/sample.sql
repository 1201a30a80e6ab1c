-- Sample data of the core tables (see db/schema.sql). Load after schema.sql.
-- Hospital H1, lab outlets L1 (PrintPageBreak 'N') and L2 (PrintPageBreak 'Y'), users U1 'admin' (with SIGNATURE)
-- and U2 'labuser' (no SIGNATURE, profile LT2), technicians LT1/LT2 and doctor D1 with PNG signatures,
-- patients PT0001 (e-mail) and PT0002 (inpatient IP0001), bills 1001-1006.

INSERT INTO hospital (ho_code, hospitalname, hospitaladdress1, hospitaladdress2, hospitaladdress3, hospitaladdress4,
    hospitalphone, hospitalemail, multistaticip, mhc_labrltshowpageno, mhc_resdeliveryremark, mhc_labresultfooter,
    mhc_printpagebreak, mhc_mictypeformat)
VALUES ('H1', 'City General Hospital', '12 Main Road', 'Central District', 'Springfield', NULL,
    '+1 555 0100', 'lab@citygeneral.example.test', 'http://127.0.0.1:8080', 'Y',
    'Reports are delivered between 4 PM and 8 PM.', 'This report is for the referring doctor; please correlate clinically.',
    'N', '0'),
    ('H2', 'City General Hospital (page break by group)', '12 Main Road', 'Central District', 'Springfield', NULL,
    '+1 555 0100', 'lab@citygeneral.example.test', 'http://127.0.0.1:8080', 'Y', NULL, NULL, 'Y', '0');

INSERT INTO lab_outlet (lb_code, ho_code, lbc_desc, enablesrvcenosearch, printpagebreak, panicresultafterdrview,
    showinterpretation, checkeduserformacineresultprint, receiveddateinsteadofentrydate)
VALUES ('L1', 'H1', 'Main Laboratory', 'N', 'N', 'Y', 'Y', 'N', 'N'),
       ('L2', 'H2', 'Main Laboratory (page break by group)', 'N', 'Y', 'Y', 'Y', 'N', 'N');

INSERT INTO lab_technician (lt_code, ltc_desc, ltc_qualification, ltc_desg, ltc_regno, sig)
VALUES ('LT1', 'Anna Fischer', 'DMLT', 'Lab Technician', 'REG-101', decode('89504e470d0a1a0a0000000d4948445200000050000000180802000000e278edfb000000b34944415478daed98511280200844f7101db6dbd7473fcda4a52bac38e1f8292c4f93041c3f1b48e004ee1cdbb65f53c6d0a5080fe1fbd4a0b62bc255db95995384eb47e5c74c2b427085cc993f1dbe2c802661183237baaa2d8346de8ab9cb49713164f226cc06c074045cf423c084e2d38404a6cf6aba21163d28da1cf1afe2e0fe1680f5c976627a4797df38bf535a11d31f4c6245344610ed496c560faf52f4183700e297b52e1d8fc88d8bec692570659c6b80991ca5d834450000000049454e44ae426082', 'hex')),
       ('LT2', 'Ben Okafor', 'BSc MLT', 'Senior Lab Technician', 'REG-102', decode('89504e470d0a1a0a0000000d4948445200000050000000180802000000e278edfb000000aa4944415478daed98411284200c04fb113ed6dfbb87bd78b0ca6532c1c425c595342d02018e3f0b96f012be8a6ddbbf6dda405d4464f0b9cd51b51089b3539ded44e23f559e730611d712b23bdf26d48818370ca3f38fa9042246bccb7928c928117bc6b8f393c2dae823c20271a80b197355b9234d274aee4e91a518fcbe5161d70153707ba7e9712aa7624ec154a74423955db008a7e9a54726d2f45a2b1369fa702113d79bd6dbe303ec2c96bfa7d1a8510000000049454e44ae426082', 'hex'));

INSERT INTO doctor (do_code, doc_name, docqul, spc_desc, sig)
VALUES ('D1', 'John Carter', 'MBBS, MD', 'Pathology', decode('89504e470d0a1a0a0000000d4948445200000050000000180802000000e278edfb000000b44944415478daed984b0e84300c43df2138ecdc9e598c845820a64d1c2b7caa2ea9fd5c6869cafab0c61bf8c18197e5f3eb361a8323e7c6fbee895aedc8a0776966a723831f551d81d991290f39c15f41b923b3332a241894d23a12d095104c89081d8929e609cc813705c2721982806332f33696b0d0450772b9179574c4b914930b41b2d7088a87b6dbfbe193bec04d7ee00809fa1cd14e78d012f43f845341d0b9ccc240d0aa90a614a2e155c97ba775f7f605ca8b920539a7d8870000000049454e44ae426082', 'hex'));

INSERT INTO app_user (us_code, usc_name, ho_code, lt_code)
VALUES ('U1', 'admin', 'H1', NULL),
       ('U2', 'labuser', 'H1', 'LT2');

INSERT INTO menu (cmenu_uniqueid, cmenu_desc, cmenu_module, cmenu_type)
VALUES ('LR_RESULTPRINT', 'Lab result print', 'LR', 'S'),
       ('SIGNATURE', 'Print signatures', 'LR', 'S'),
       ('ALLOW_TO_VIEW_HIDDEN_ANTIBIOTICS', 'View hidden antibiotics', 'LR', 'S');

INSERT INTO user_rights (ho_code, us_code, cmenu_uniqueid)
VALUES ('H1', 'U1', 'LR_RESULTPRINT'),
       ('H1', 'U1', 'SIGNATURE'),
       ('H1', 'U2', 'LR_RESULTPRINT');

INSERT INTO patient (pt_no, sac_alias, ptc_name, ptc_sex, ptd_dob, address, mobileno, ptc_email, ptc_desc, ptc_servno)
VALUES ('PT0001', 'Mr', 'Peter Miller', 'M', '1980-05-14', '4 Lake Street, Springfield,', '9000000001',
        'patient1@example.test', 'General', 'SV-1001'),
       ('PT0002', 'Mrs', 'Maria Lopez', 'F', '1992-11-02', '9 Hill Road, Springfield,', '9000000002',
        NULL, 'Insured', NULL);

INSERT INTO inpatient (ip_no, pt_no, bdc_no, nsc_desc)
VALUES ('IP0001', 'PT0002', 'B-12', 'Ward A');

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('1001', 'B1001', 'PT0001', 'H1', '2024-05-01 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '17', '2024-05-01 08:00'),
       ('1002', 'B1002', 'PT0001', 'H1', '2024-05-02 09:00', 'D1', NULL, 'General Medicine', 'N', 'N', '5', NULL),
       ('1003', 'B1003', 'PT0002', 'H1', '2024-05-03 10:00', 'D1', 'IP0001', 'Internal Medicine', 'N', 'Y', NULL, NULL),
       ('1004', 'B1004', 'PT0001', 'H1', '2024-05-04 11:00', 'D1', NULL, 'General Medicine', 'N', 'N', '9', NULL),
       ('1005', 'B1005', 'PT0002', 'H1', '2024-05-05 12:00', 'D1', 'IP0001', 'Internal Medicine', 'N', 'Y', NULL, NULL),
       ('1006', 'B1006', 'PT0001', 'H1', '2024-05-06 13:00', 'D1', NULL, 'General Medicine', 'N', 'N', '3', NULL);

-- Page groups: pgn_order 9, 10, 11 (a text sort would put 10 and 11 before 9).
INSERT INTO proc_group (pg_code, pgc_desc, pgn_order)
VALUES ('PG09', 'BIOCHEMISTRY', 9),
       ('PG10', 'HAEMATOLOGY', 10),
       ('PG11', 'IMMUNOLOGY', 11);

INSERT INTO procedure (pd_code, pdc_desc, reptype, pg_code, pdc_print, pdc_isgrp, tgn_no, pdc_resultround, pdn_resultround,
    pdc_interpretationstatus, pdc_resultremark)
VALUES ('N01', 'Blood Sugar (Fasting)', 'N', 'PG09', NULL, 'N', 1, 'Y', 0, 'Y', NULL),
       ('N02', 'Lipid Profile', 'N', 'PG09', NULL, 'Y', 2, 'N', 0, 'N', 'Fasting of 12 hours is advised before a lipid profile.'),
       ('N02S1', 'Total Cholesterol', 'N', 'PG09', NULL, 'N', 1, 'Y', 0, 'N', NULL),
       ('N02S2', 'HDL Cholesterol', 'N', 'PG09', 'HDL Cholesterol (direct)', 'N', 2, 'Y', 0, 'N', NULL),
       ('N03', 'Haemoglobin', 'N', 'PG10', NULL, 'N', 1, 'Y', 1, 'Y', NULL),
       ('X01', 'Serum Creatinine', 'X', 'PG09', NULL, 'N', 3, 'Y', 2, 'N', NULL),
       ('I01', 'Thyroid Profile', 'I', 'PG11', NULL, 'Y', 1, 'N', 0, 'N', NULL),
       ('I01S1', 'T3 (Triiodothyronine)', 'I', 'PG11', NULL, 'N', 1, 'Y', 2, 'N', NULL),
       ('I01S2', 'T4 (Thyroxine)', 'I', 'PG11', NULL, 'N', 2, 'Y', 1, 'N', NULL),
       ('I01S3', 'TSH', 'I', 'PG11', NULL, 'N', 3, 'Y', 2, 'Y', NULL),
       ('I02', 'HBsAg', 'I', 'PG11', NULL, 'N', 2, 'N', 0, 'N', NULL);

INSERT INTO normal_value (pd_code, nvn_slno, nvc_sex, nvl_desc, nrc_val, nrn_val_from, nrn_val_to)
VALUES ('N01', 1, NULL, NULL, NULL, 70, 110),
       ('N02S1', 1, NULL, 'Desirable', NULL, 0, 200),
       ('N02S2', 1, NULL, NULL, NULL, 40, 60),
       ('N03', 1, 'M', 'Male', NULL, 13, 17),
       ('N03', 2, 'F', 'Female', NULL, 12, 15.5),
       ('X01', 1, NULL, NULL, NULL, 0.6, 1.2),
       ('I01S1', 1, NULL, NULL, NULL, 0.8, 2.0),
       ('I01S2', 1, NULL, NULL, NULL, 5, 12),
       ('I01S3', 1, NULL, NULL, NULL, 0.4, 4.0),
       ('I02', 1, NULL, NULL, 'Non Reactive', 0, 0);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S1001A', '1001', '2024-05-01 08:45', 'Serum', '2024-05-01 09:00', 'N', 'U1'),
       ('S1001B', '1001', '2024-05-01 08:46', 'Whole blood (EDTA)', '2024-05-01 09:00', 'N', 'U1'),
       ('S1002A', '1002', '2024-05-02 09:15', 'Serum', '2024-05-02 09:30', 'N', 'U1'),
       ('S1003A', '1003', '2024-05-03 10:15', 'Whole blood (EDTA)', '2024-05-03 10:30', 'N', 'U2'),
       ('S1004A', '1004', '2024-05-04 11:15', 'Serum', '2024-05-04 11:30', 'N', 'U1'),
       ('S1005A', '1005', '2024-05-05 12:15', 'Serum', '2024-05-05 12:30', 'N', 'U1');

-- 1001: N in PG09 and PG10, X, I (thyroid profile with sub-tests, HBsAg text result), interpretations.
-- 1002 provisional, 1003 unverified, 1004 printed, 1005 panic not viewed by a doctor, 1006 no results.
INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, interprint, tsc_normtype, tsc_result, tsn_result, tsc_units, tsc_remarks, tsc_panic, tdc_doctorview,
    tsc_machineresult, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('1001', '1', 'N01', 'N01', NULL, 'S1001A', 'LT1', 'Y', 'N', 'Y', 'N', NULL, 92, 'mg/dL', NULL, 'N', 'N', 'N', 'U1', '2024-05-01 10:00', '2024-05-01 10:30'),
       ('1001', '2', 'N02', 'N02S1', 'N02', 'S1001A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 182, 'mg/dL', NULL, 'N', 'N', 'N', 'U1', '2024-05-01 10:00', '2024-05-01 10:30'),
       ('1001', '2', 'N02', 'N02S2', 'N02', 'S1001A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 48, 'mg/dL', 'Direct method', 'N', 'N', 'N', 'U1', '2024-05-01 10:00', '2024-05-01 10:30'),
       ('1001', '3', 'N03', 'N03', NULL, 'S1001B', 'LT2', 'Y', 'N', 'N', 'N', NULL, 14.2, 'g/dL', NULL, 'N', 'N', 'N', 'U1', '2024-05-01 10:05', '2024-05-01 10:35'),
       ('1001', '4', 'X01', 'X01', NULL, 'S1001A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 0.94, 'mg/dL', NULL, 'N', 'N', 'Y', 'U2', '2024-05-01 10:10', '2024-05-01 10:40'),
       ('1001', '5', 'I01', 'I01S1', 'I01', 'S1001A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 1.2, 'ng/mL', NULL, 'N', 'N', 'N', 'U1', '2024-05-01 11:00', '2024-05-01 11:30'),
       ('1001', '5', 'I01', 'I01S2', 'I01', 'S1001A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 8.5, 'ug/dL', NULL, 'N', 'N', 'N', 'U1', '2024-05-01 11:00', '2024-05-01 11:30'),
       ('1001', '5', 'I01', 'I01S3', 'I01', 'S1001A', 'LT1', 'Y', 'N', 'Y', 'N', NULL, 5.6, 'uIU/mL', NULL, 'N', 'N', 'N', 'U1', '2024-05-01 11:00', '2024-05-01 11:30'),
       ('1001', '6', 'I02', 'I02', NULL, 'S1001A', 'LT1', 'Y', 'N', 'N', 'T', 'Non Reactive', NULL, NULL, NULL, 'N', 'N', 'N', 'U1', '2024-05-01 11:05', '2024-05-01 11:35'),
       ('1002', '1', 'N01', 'N01', NULL, 'S1002A', 'LT1', 'P', 'N', 'N', 'N', NULL, 101, 'mg/dL', NULL, 'N', 'N', 'N', NULL, '2024-05-02 10:00', NULL),
       ('1003', '1', 'N03', 'N03', NULL, 'S1003A', 'LT2', 'N', 'N', 'N', 'N', NULL, 11.8, 'g/dL', NULL, 'N', 'N', 'N', NULL, '2024-05-03 11:00', NULL),
       ('1004', '1', 'N01', 'N01', NULL, 'S1004A', 'LT1', 'Y', 'Y', 'N', 'N', NULL, 88, 'mg/dL', NULL, 'N', 'N', 'N', 'U1', '2024-05-04 12:00', '2024-05-04 12:30'),
       ('1005', '1', 'N01', 'N01', NULL, 'S1005A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 350, 'mg/dL', NULL, 'Y', 'N', 'N', 'U1', '2024-05-05 13:00', '2024-05-05 13:30');

INSERT INTO interpretation (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, itc_group, interepretation)
VALUES ('1001', '1', 'N01', 'N01', 'Y', 'Fasting blood sugar is within the normal range.'),
       ('1001', '1', 'N01', 'N01', 'N', 'A fasting value of 70-110 mg/dL is normal.'),
       ('1001', '3', 'N03', 'N03', 'Y', 'Haemoglobin is within the normal range.'),
       ('1001', '5', 'I01', 'I01S3', 'N', 'TSH is mildly raised; correlate clinically.');
