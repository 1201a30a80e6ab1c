-- Sample data of the core tables (see db/schema.sql). Load after schema.sql.
-- Hospital H1, lab outlets L1 (PrintPageBreak 'N') and L2 (PrintPageBreak 'Y'), users U1 'admin' (with SIGNATURE)
-- and U2 'labuser' (no SIGNATURE, profile LT2), technicians LT1/LT2 and doctor D1 with PNG signatures,
-- patients PT0001 (e-mail) and PT0002 (inpatient IP0001), bills 1001-1006. Hospitals H7 and H8 (lab
-- outlet L8) print microbiology in layouts 7 and 8.

INSERT INTO hospital (ho_code, hospitalname, hospitaladdress1, hospitaladdress2, hospitaladdress3, hospitaladdress4,
    hospitalphone, hospitalemail, multistaticip, mhc_labrltshowpageno, mhc_resdeliveryremark, mhc_labresultfooter,
    mhc_printpagebreak, mhc_mictypeformat)
VALUES ('H1', 'City General Hospital', '12 Main Road', 'Central District', 'Springfield', NULL,
    '+1 555 0100', 'lab@citygeneral.example.test', 'http://127.0.0.1:8080', 'Y',
    'Reports are delivered between 4 PM and 8 PM.', 'This report is for the referring doctor; please correlate clinically.',
    'N', '0'),
    ('H2', 'City General Hospital (page break by group)', '12 Main Road', 'Central District', 'Springfield', NULL,
    '+1 555 0100', 'lab@citygeneral.example.test', 'http://127.0.0.1:8080', 'Y', NULL, NULL, 'Y', '0'),
    ('H7', 'City General Hospital (microbiology layout 7)', '12 Main Road', 'Central District', 'Springfield', NULL,
    '+1 555 0100', 'lab@citygeneral.example.test', 'http://127.0.0.1:8080', 'Y', NULL, NULL, 'N', '7'),
    ('H8', 'City General Hospital (microbiology layout 8)', '12 Main Road', 'Central District', 'Springfield', NULL,
    '+1 555 0100', 'lab@citygeneral.example.test', 'http://127.0.0.1:8080', 'Y', NULL, NULL, 'N', '8');

INSERT INTO lab_outlet (lb_code, ho_code, lbc_desc, enablesrvcenosearch, printpagebreak, panicresultafterdrview,
    showinterpretation, checkeduserformacineresultprint, receiveddateinsteadofentrydate)
VALUES ('L1', 'H1', 'Main Laboratory', 'N', 'N', 'Y', 'Y', 'N', 'N'),
       ('L2', 'H2', 'Main Laboratory (page break by group)', 'N', 'Y', 'Y', 'Y', 'N', 'N'),
       ('L8', 'H8', 'Main Laboratory (microbiology layout 8)', 'N', 'N', 'Y', 'Y', 'N', 'N');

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
       ('H1', 'U2', 'LR_RESULTPRINT'),
       ('H7', 'U1', 'LR_RESULTPRINT');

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

-- Department results. Bills 2001-2019 (one department each; 2005 has two free-form procedures) and 2100, 2101
-- (PT0002, several departments; 2019 and 2100/2101 give PT0002 more than one bill). Every sub-test code is its
-- master's code plus 'S1'.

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
       ('F02', 'Malaria Parasite Smear', 'F', 'PG10', 1),
       ('F02S1', 'Smear for Malaria Parasite', 'F', 'PG10', 1),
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
       ('2005', '2', 'F02', 'F02S1', 'F02', 'S2005A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-06-05 10:05', '2024-06-05 10:35'),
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
       ('2005', '2', 'F02S1', 'Thick and thin smears examined.<br /><b>Impression:</b> No malarial parasites seen.'),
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

-- Microbiology: C 2003 and 2100, L 2010 (hidden colistin), M 2011 (two organisms, hidden colistin) and 2100 (no growth), P 2012.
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
       ('MR2010', 1, 'COL', 'R', NULL, '8'),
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

-- 25001 (PT0001): stool, Rh typing and microbiology lines, each procedure by LT1 and by LT2.
INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('25001', 'B25001', 'PT0001', 'H1', '2024-07-01 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '41', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S25001A', '25001', '2024-07-01 08:40', 'Stool', '2024-07-01 09:00', 'N', 'U1'),
       ('S25001B', '25001', '2024-07-01 08:41', 'Whole blood (EDTA)', '2024-07-01 09:00', 'N', 'U1'),
       ('S25001C', '25001', '2024-07-01 08:42', 'Blood culture bottle', '2024-07-01 09:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('25001', '1', 'S01', 'S01S1', 'S01', 'S25001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('25001', '2', 'S01', 'S01S1', 'S01', 'S25001A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-01 10:05', '2024-07-01 10:35'),
       ('25001', '3', 'Y01', 'Y01S1', 'Y01', 'S25001B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('25001', '4', 'Y01', 'Y01S1', 'Y01', 'S25001B', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-01 10:05', '2024-07-01 10:35'),
       ('25001', '5', 'M01', 'M01S1', 'M01', 'S25001C', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-03 10:00', '2024-07-03 10:30'),
       ('25001', '6', 'M01', 'M01S1', 'M01', 'S25001C', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-03 10:05', '2024-07-03 10:35');

INSERT INTO stool_result (bmc_slno, bmc_cnt, pd_code, src_pus, src_rbc, src_ova, src_cyst, src_trupo, src_others, src_occult)
VALUES ('25001', '1', 'S01S1', '4-6 /hpf', 'Nil', 'Not seen', 'Not seen', 'Not seen', NULL, 'Negative'),
       ('25001', '2', 'S01S1', '2-3 /hpf', 'Nil', 'Not seen', 'Not seen', 'Not seen', NULL, 'Negative');

INSERT INTO blood_group_result (bmc_slno, bmc_cnt, pd_code, bgc_grpname, bgc_rhtype, bgc_remarks, bgc_remarks_type)
VALUES ('25001', '3', 'Y01S1', NULL, 'P', NULL, 'Rh (D) positive by tube method.'),
       ('25001', '4', 'Y01S1', NULL, 'P', NULL, 'Rh (D) positive by gel card.');

INSERT INTO micro_result (mrc_slno, bmc_slno, bmc_cnt, pd_code, mic_desc, mrd_colldate, mrd_reporttime, mrc_labno,
    mrc_culturereport, centralline, nosocomial)
VALUES ('MR25001A', '25001', '5', 'M01S1', 'Aerobic blood culture (automated)', '2024-07-01 08:42', '2024-07-03 10:30',
        'MB-24-2501', 'No growth after five days of incubation.', 'N', 'N'),
       ('MR25001B', '25001', '6', 'M01S1', 'Aerobic blood culture (automated)', '2024-07-01 08:42', '2024-07-03 10:35',
        'MB-24-2502', 'No growth after five days of incubation.', 'N', 'N');

-- User U22 'guest' holds no menu rights at all (an empty rights table). Bill 22001 (PT0002): a cytology result whose
-- only finding is its categorical diagnosis, negative for intraepithelial lesion (no organism, no reactive change).
INSERT INTO app_user (us_code, usc_name, ho_code, lt_code)
VALUES ('U22', 'guest', 'H1', NULL);

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('22001', 'B22001', 'PT0002', 'H1', '2024-07-22 08:30', 'D1', 'IP0001', 'Gynaecology', 'N', 'Y', NULL, NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S22001A', '22001', '2024-07-22 09:00', 'Cervical smear', '2024-07-22 09:30', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('22001', '1', 'T01', 'T01S1', 'T01', 'S22001A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-23 10:00', '2024-07-23 10:30');

INSERT INTO cytology_result (bmc_slno, bmc_cnt, pd_code, cyc_clinical, cyc_specimen, cyc_recommend, cyc_spc_adequacy_sat,
    cyc_spc_adequacy_csmear, cyc_cat_diagnosis)
VALUES ('22001', '1', 'T01S1', 'Routine screening.', 'Conventional cervical smear', 'Repeat screening in three years.', 'Y',
        'Y', 'Y');

-- 23001: culture, serology, histopathology, semen, stool, GTT and blood group lines whose entries are not made yet.
-- 23002: histopathology whose additional comment and plain-text addendum hold addresses in angle brackets.
INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('23001', 'B23001', 'PT0001', 'H1', '2024-07-01 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '41', NULL),
       ('23002', 'B23002', 'PT0001', 'H1', '2024-07-02 08:30', 'D1', NULL, 'Gastroenterology', 'N', 'N', '42', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S23001A', '23001', '2024-07-01 08:40', 'Midstream urine', '2024-07-01 09:00', 'N', 'U1'),
       ('S23002A', '23002', '2024-07-02 09:00', 'Tissue in formalin', '2024-07-02 11:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('23001', '1', 'L01', 'L01S1', 'L01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23001', '2', 'C01', 'C01S1', 'C01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23001', '3', 'H01', 'H01S1', 'H01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23001', '4', 'E01', 'E01S1', 'E01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23001', '5', 'S01', 'S01S1', 'S01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23001', '6', 'G01', 'G01S1', 'G01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23001', '7', 'A01', 'A01S1', 'A01', 'S23001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('23002', '1', 'H01', 'H01S1', 'H01', 'S23002A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-04 15:00', '2024-07-04 16:00');

INSERT INTO histo_result (bmc_slno, bmc_cnt, pd_code, lab_no, hpd_collect, hpd_recvd, hpd_reporton, hdc_hosp, hpc_doctor,
    hdc_additional, hpc_specimen, hpc_sitetaken, hpc_history, hpc_clinical, hpc_macroscopic, hpc_microscopic, hpc_diagnosis,
    hdc_comment, hdc_commentdetl, hpc_addendum, hpc_fcheckdocode, hpd_addendumdate)
VALUES ('23002', '1', 'H01S1', 'HP-24-23002', '2024-07-02 09:00', '2024-07-02 11:00', '2024-07-04 16:00', 'City General Hospital',
        'Dr. John Carter', 'Slides were sent to Dr. Sara Mehta <s.mehta@example.test> for review.', 'One',
        'Duodenum, endoscopic biopsy', 'Chronic diarrhoea.', 'Coeliac disease.',
        'Four grey-white tissue bits, the largest 0.2 cm. All embedded.',
        'Duodenal mucosa with normal villous architecture.', 'No pathological change.', NULL, NULL,
        'Result phoned to Dr. John Carter <j.carter@example.test> on 05/07/2024.', 'D1', NULL);

-- Sample slip of a test that is no group: bill 24001 (PT0001) has Serum Electrolytes (N24, not a group test) with
-- two sub-tests, both in page group PG09 on sample S24001A.
INSERT INTO procedure (pd_code, pdc_desc, reptype, pg_code, pdc_isgrp, tgn_no)
VALUES ('N24', 'Serum Electrolytes', 'N', 'PG09', 'N', 1),
       ('N24S1', 'Serum Sodium', 'N', 'PG09', 'N', 1),
       ('N24S2', 'Serum Potassium', 'N', 'PG09', 'N', 2);

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('24001', 'B24001', 'PT0001', 'H1', '2024-07-01 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '41', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S24001A', '24001', '2024-07-01 08:40', 'Serum', '2024-07-01 09:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsn_result, tsc_units, tsd_entrydate, tsd_checkdate)
VALUES ('24001', '1', 'N24', 'N24S1', 'N24', 'S24001A', 'LT1', 'Y', 139, 'mmol/L', '2024-07-01 10:00', '2024-07-01 10:30'),
       ('24001', '1', 'N24', 'N24S2', 'N24', 'S24001A', 'LT1', 'Y', 4.1, 'mmol/L', '2024-07-01 10:00', '2024-07-01 10:30');

-- Sample slip of an inpatient without a bed: bill 24002 (PT0002) on stay IP0002, which has no bed number.
INSERT INTO inpatient (ip_no, pt_no, bdc_no, nsc_desc)
VALUES ('IP0002', 'PT0002', NULL, NULL);

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('24002', 'B24002', 'PT0002', 'H1', '2024-07-02 08:30', 'D1', 'IP0002', 'Internal Medicine', 'N', 'Y', NULL, NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S24002A', '24002', '2024-07-02 08:40', 'Serum', '2024-07-02 09:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsn_result, tsc_units, tsd_entrydate, tsd_checkdate)
VALUES ('24002', '1', 'N01', 'N01', NULL, 'S24002A', 'LT1', 'Y', 90, 'mg/dL', '2024-07-02 10:00', '2024-07-02 10:30');

-- Bill 26001 (PT0001): a Pap smear that has only the categorical diagnosis flag set.
INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('26001', 'B26001', 'PT0001', 'H1', '2024-07-01 08:30', 'D1', NULL, 'Gynaecology', 'N', 'N', '61', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S26001A', '26001', '2024-07-01 09:00', 'Cervical smear', '2024-07-01 09:30', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('26001', '1', 'T01', 'T01S1', 'T01', 'S26001A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-02 10:00', '2024-07-02 10:30');

INSERT INTO cytology_result (bmc_slno, bmc_cnt, pd_code, cyc_clinical, cyc_specimen, cyc_recommend, cyc_spc_adequacy_sat,
    cyc_cat_diagnosis)
VALUES ('26001', '1', 'T01S1', 'Routine screening.', 'Conventional cervical smear', 'Repeat screening in three years.', 'Y', 'Y');

-- Bill 25101 (PT0001): stool, Rh typing and microbiology lines, each procedure by LT2501 and by LT2502, technicians
-- without a stored signature.
INSERT INTO lab_technician (lt_code, ltc_desc, ltc_qualification, ltc_desg, ltc_regno, sig)
VALUES ('LT2501', 'Carla Diaz', 'DMLT', 'Lab Technician', 'REG-2501', NULL),
       ('LT2502', 'Dev Patel', 'BSc MLT', 'Lab Technician', 'REG-2502', NULL);

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('25101', 'B25101', 'PT0001', 'H1', '2024-07-05 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '43', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S25101A', '25101', '2024-07-05 08:40', 'Stool', '2024-07-05 09:00', 'N', 'U1'),
       ('S25101B', '25101', '2024-07-05 08:41', 'Whole blood (EDTA)', '2024-07-05 09:00', 'N', 'U1'),
       ('S25101C', '25101', '2024-07-05 08:42', 'Blood culture bottle', '2024-07-05 09:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('25101', '1', 'S01', 'S01S1', 'S01', 'S25101A', 'LT2501', 'Y', 'N', 'N', 'U1', '2024-07-05 10:00', '2024-07-05 10:30'),
       ('25101', '2', 'S01', 'S01S1', 'S01', 'S25101A', 'LT2502', 'Y', 'N', 'N', 'U1', '2024-07-05 10:05', '2024-07-05 10:35'),
       ('25101', '3', 'Y01', 'Y01S1', 'Y01', 'S25101B', 'LT2501', 'Y', 'N', 'N', 'U1', '2024-07-05 10:00', '2024-07-05 10:30'),
       ('25101', '4', 'Y01', 'Y01S1', 'Y01', 'S25101B', 'LT2502', 'Y', 'N', 'N', 'U1', '2024-07-05 10:05', '2024-07-05 10:35'),
       ('25101', '5', 'M01', 'M01S1', 'M01', 'S25101C', 'LT2501', 'Y', 'N', 'N', 'U1', '2024-07-07 10:00', '2024-07-07 10:30'),
       ('25101', '6', 'M01', 'M01S1', 'M01', 'S25101C', 'LT2502', 'Y', 'N', 'N', 'U1', '2024-07-07 10:05', '2024-07-07 10:35');

INSERT INTO stool_result (bmc_slno, bmc_cnt, pd_code, src_pus, src_rbc, src_ova, src_cyst, src_trupo, src_others, src_occult)
VALUES ('25101', '1', 'S01S1', '0-2 /hpf', 'Nil', 'Not seen', 'Not seen', 'Not seen', NULL, 'Negative'),
       ('25101', '2', 'S01S1', '1-2 /hpf', 'Nil', 'Not seen', 'Not seen', 'Not seen', NULL, 'Negative');

INSERT INTO blood_group_result (bmc_slno, bmc_cnt, pd_code, bgc_grpname, bgc_rhtype, bgc_remarks, bgc_remarks_type)
VALUES ('25101', '3', 'Y01S1', NULL, 'P', NULL, 'Rh (D) positive by tube method.'),
       ('25101', '4', 'Y01S1', NULL, 'P', NULL, 'Rh (D) positive by gel card.');

INSERT INTO micro_result (mrc_slno, bmc_slno, bmc_cnt, pd_code, mic_desc, mrd_colldate, mrd_reporttime, mrc_labno,
    mrc_culturereport, centralline, nosocomial)
VALUES ('MR25101A', '25101', '5', 'M01S1', 'Aerobic blood culture (automated)', '2024-07-05 08:42', '2024-07-07 10:30',
        'MB-24-25101', 'No growth after five days of incubation.', 'N', 'N'),
       ('MR25101B', '25101', '6', 'M01S1', 'Aerobic blood culture (automated)', '2024-07-05 08:42', '2024-07-07 10:35',
        'MB-24-25102', 'No growth after five days of incubation.', 'N', 'N');

-- Bill 23101 (PT0001): GTT, serology, culture, semen and histopathology lines, each procedure by LT1 and by LT2.
INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('23101', 'B23101', 'PT0001', 'H1', '2024-07-05 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '43', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S23101A', '23101', '2024-07-05 08:40', 'Fluoride plasma and serum', '2024-07-05 09:00', 'N', 'U1'),
       ('S23101B', '23101', '2024-07-05 08:45', 'Midstream urine and semen', '2024-07-05 09:00', 'N', 'U1'),
       ('S23101C', '23101', '2024-07-05 09:00', 'Tissue in formalin', '2024-07-05 11:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('23101', '1', 'G01', 'G01S1', 'G01', 'S23101A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-05 10:00', '2024-07-05 10:30'),
       ('23101', '2', 'G01', 'G01S1', 'G01', 'S23101A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-05 10:05', '2024-07-05 10:35'),
       ('23101', '3', 'C01', 'C01S1', 'C01', 'S23101A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-05 10:00', '2024-07-05 10:30'),
       ('23101', '4', 'C01', 'C01S1', 'C01', 'S23101A', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-05 10:05', '2024-07-05 10:35'),
       ('23101', '5', 'L01', 'L01S1', 'L01', 'S23101B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-07 10:00', '2024-07-07 10:30'),
       ('23101', '6', 'L01', 'L01S1', 'L01', 'S23101B', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-07 10:05', '2024-07-07 10:35'),
       ('23101', '7', 'E01', 'E01S1', 'E01', 'S23101B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-05 10:00', '2024-07-05 10:30'),
       ('23101', '8', 'E01', 'E01S1', 'E01', 'S23101B', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-05 10:05', '2024-07-05 10:35'),
       ('23101', '9', 'H01', 'H01S1', 'H01', 'S23101C', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-07 15:00', '2024-07-07 16:00'),
       ('23101', '10', 'H01', 'H01S1', 'H01', 'S23101C', 'LT2', 'Y', 'N', 'N', 'U1', '2024-07-07 15:05', '2024-07-07 16:05');

INSERT INTO gtt_result (bmc_slno, bmc_cnt, pd_code, gtn_order, gtc_desc, gtc_fast, gtc_unit, gtc_normal, gtc_urine, gtc_urunit)
VALUES ('23101', '1', 'G01S1', 1, 'Fasting', '96', 'mg/dL', '70 - 100', 'Nil', NULL),
       ('23101', '2', 'G01S1', 1, 'After 2 hours', '131', 'mg/dL', 'below 140', 'Nil', NULL);

INSERT INTO micro_result (mrc_slno, bmc_slno, bmc_cnt, pd_code, mic_desc, clinical_detl, mrc_diagnosis, mrc_site,
    mrc_preliminary, mrc_report, mrc_opinion, mrd_colldate, mrd_reporttime, mrc_smear, mrc_labno)
VALUES ('MR23101A', '23101', '3', 'C01S1', 'Widal test', 'Fever for five days.', 'Enteric fever?', 'Venous blood',
        'S. Typhi O 1:80, S. Typhi H 1:80', 'S. Paratyphi AH nil, S. Paratyphi BH nil', 'Titres not significant.',
        '2024-07-05 08:40', '2024-07-05 10:30', NULL, NULL),
       ('MR23101B', '23101', '4', 'C01S1', 'Widal test', 'Fever for five days.', 'Enteric fever?', 'Venous blood',
        'S. Typhi O 1:80, S. Typhi H 1:80', 'S. Paratyphi AH nil, S. Paratyphi BH nil', 'Titres not significant.',
        '2024-07-05 08:40', '2024-07-05 10:35', NULL, NULL),
       ('MR23101C', '23101', '5', 'L01S1', 'Urine culture', 'Burning micturition.', 'Urinary tract infection?',
        'Midstream urine', NULL, NULL, 'No significant growth.', '2024-07-05 08:45', '2024-07-07 10:30', 'Pus cells 2-3 /hpf',
        'MB-24-23101'),
       ('MR23101D', '23101', '6', 'L01S1', 'Urine culture', 'Burning micturition.', 'Urinary tract infection?',
        'Midstream urine', NULL, NULL, 'No significant growth.', '2024-07-05 08:45', '2024-07-07 10:35', 'Pus cells 2-3 /hpf',
        'MB-24-23102');

INSERT INTO semen_result (bmc_slno, bmc_cnt, pd_code, clinic_detls, prov_diag, smn_collctdt, smn_examndt, colour, volume,
    smn_comments)
VALUES ('23101', '7', 'E01S1', 'Post-vasectomy check.', 'Vasectomy', '2024-07-05 08:45', '2024-07-05 09:30', 'Greyish white',
        '2.1 ml', 'Azoospermia.'),
       ('23101', '8', 'E01S1', 'Post-vasectomy check.', 'Vasectomy', '2024-07-05 08:45', '2024-07-05 09:35', 'Greyish white',
        '2.1 ml', 'Azoospermia.');

INSERT INTO histo_result (bmc_slno, bmc_cnt, pd_code, lab_no, hpd_collect, hpd_recvd, hpd_reporton, hdc_hosp, hpc_doctor,
    hpc_specimen, hpc_sitetaken, hpc_history, hpc_clinical, hpc_macroscopic, hpc_microscopic, hpc_diagnosis, hpc_fcheckdocode)
VALUES ('23101', '9', 'H01S1', 'HP-24-23101', '2024-07-05 09:00', '2024-07-05 11:00', '2024-07-07 16:00', 'City General Hospital',
        'Dr. John Carter', 'One', 'Skin, left arm, shave biopsy', 'Pigmented papule.', 'Naevus.',
        'Skin tissue of 0.5 cm. Embedded whole.', 'Compound naevus without atypia.', 'Compound naevus.', 'D1'),
       ('23101', '10', 'H01S1', 'HP-24-23102', '2024-07-05 09:00', '2024-07-05 11:00', '2024-07-07 16:05', 'City General Hospital',
        'Dr. John Carter', 'One', 'Skin, right arm, shave biopsy', 'Pigmented papule.', 'Naevus.',
        'Skin tissue of 0.4 cm. Embedded whole.', 'Intradermal naevus.', 'Intradermal naevus.', 'D1');

-- Technician LT22 has no signature. 22101 (PT0001): two sputum AFB, two Pap smear and two differential count lines,
-- each procedure by LT1 and by LT22; the clinical details and the diagnosis of the sputum lines hold angle brackets.
-- 22102 (PT0001): two blood culture lines, by LT1 checked by D1 and by LT22 checked by D2.
INSERT INTO lab_technician (lt_code, ltc_desc, ltc_qualification, ltc_desg, ltc_regno, sig)
VALUES ('LT22', 'Ciara Walsh', 'DMLT', 'Lab Technician', 'REG-122', NULL);

INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('22101', 'B22101', 'PT0001', 'H1', '2024-07-21 08:30', 'D1', NULL, 'Pulmonology', 'N', 'N', '51', NULL),
       ('22102', 'B22102', 'PT0001', 'H1', '2024-07-22 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '52', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S22101A', '22101', '2024-07-21 08:40', 'Sputum', '2024-07-21 09:00', 'N', 'U1'),
       ('S22101B', '22101', '2024-07-21 08:41', 'Cervical smear', '2024-07-21 09:00', 'N', 'U1'),
       ('S22101C', '22101', '2024-07-21 08:42', 'Whole blood (EDTA)', '2024-07-21 09:00', 'N', 'U1'),
       ('S22102A', '22102', '2024-07-22 08:40', 'Blood culture bottle', '2024-07-22 09:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, tsc_addendumentered, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('22101', '1', 'P01', 'P01S1', 'P01', 'S22101A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-21 15:00', '2024-07-21 15:30'),
       ('22101', '2', 'P01', 'P01S1', 'P01', 'S22101A', 'LT22', 'Y', 'N', 'N', 'U1', '2024-07-21 15:05', '2024-07-21 15:35'),
       ('22101', '3', 'T01', 'T01S1', 'T01', 'S22101B', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-22 10:00', '2024-07-22 10:30'),
       ('22101', '4', 'T01', 'T01S1', 'T01', 'S22101B', 'LT22', 'Y', 'N', 'N', 'U1', '2024-07-22 10:05', '2024-07-22 10:35'),
       ('22101', '5', 'D01', 'D01S1', 'D01', 'S22101C', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-21 10:00', '2024-07-21 10:30'),
       ('22101', '6', 'D01', 'D01S1', 'D01', 'S22101C', 'LT22', 'Y', 'N', 'N', 'U1', '2024-07-21 10:05', '2024-07-21 10:35'),
       ('22102', '1', 'M01', 'M01S1', 'M01', 'S22102A', 'LT1', 'Y', 'N', 'N', 'U1', '2024-07-24 10:00', '2024-07-24 10:30'),
       ('22102', '2', 'M01', 'M01S1', 'M01', 'S22102A', 'LT22', 'Y', 'N', 'N', 'U1', '2024-07-24 10:05', '2024-07-24 10:35');

INSERT INTO micro_result (mrc_slno, bmc_slno, bmc_cnt, pd_code, mic_desc, clinical_detl, mrc_diagnosis, mrc_site,
    mrc_preliminary, mrc_report, mrc_opinion, mrd_colldate, mrd_reporttime, mrc_labno, mrc_culturereport, centralline,
    nosocomial, mrc_checkdocode)
VALUES ('MR22101A', '22101', '1', 'P01S1', 'Sputum AFB', 'Cough for three weeks; referred by Dr. Sara Mehta <s.mehta@example.test>.',
        'Pulmonary tuberculosis <to be excluded>', 'Sputum (early morning)', 'No acid fast bacilli seen.', 'AFB negative.',
        'Repeat on a second sample.', '2024-07-21 08:40', '2024-07-21 15:30', NULL, NULL, 'N', 'N', NULL),
       ('MR22101B', '22101', '2', 'P01S1', 'Sputum AFB', 'Cough for three weeks; referred by Dr. Sara Mehta <s.mehta@example.test>.',
        'Pulmonary tuberculosis <to be excluded>', 'Sputum (early morning)', 'No acid fast bacilli seen.', 'AFB negative.',
        'Repeat on a second sample.', '2024-07-21 08:40', '2024-07-21 15:35', NULL, NULL, 'N', 'N', NULL),
       ('MR22102A', '22102', '1', 'M01S1', 'Aerobic blood culture (automated)', NULL, NULL, NULL, NULL, NULL, NULL,
        '2024-07-22 08:40', '2024-07-24 10:30', 'MB-24-22102', 'No growth after five days of incubation.', 'N', 'N', 'D1'),
       ('MR22102B', '22102', '2', 'M01S1', 'Aerobic blood culture (automated)', NULL, NULL, NULL, NULL, NULL, NULL,
        '2024-07-22 08:40', '2024-07-24 10:35', 'MB-24-22103', 'No growth after five days of incubation.', 'N', 'N', 'D2');

INSERT INTO cytology_result (bmc_slno, bmc_cnt, pd_code, cyc_clinical, cyc_specimen, cyc_recommend, cyc_spc_adequacy_sat,
    cyc_cat_diagnosis)
VALUES ('22101', '3', 'T01S1', 'Routine screening.', 'Conventional cervical smear', 'Repeat screening in three years.', 'Y', 'Y'),
       ('22101', '4', 'T01S1', 'Routine screening.', 'Conventional cervical smear', 'Repeat screening in three years.', 'Y', 'Y');

INSERT INTO dc_result (bmc_slno, bmc_cnt, pd_code, dcc_neutro, dcc_lymph, dcc_eosin, dcc_baso, dcc_mono, dcc_blast,
    dcc_pmyelo, dcc_myelo, dcc_mmyelo, dcc_stab, dcc_others)
VALUES ('22101', '5', 'D01S1', '60', '32', '3', '0', '5', '0', '0', '0', '0', '0', NULL),
       ('22101', '6', 'D01S1', '61', '31', '3', '0', '5', '0', '0', '0', '0', '0', NULL);

-- 23003 (PT0001): one page group whose tests differ in state, Blood Sugar checked and the Lipid Profile provisional.
INSERT INTO bill (bmc_slno, bm_no, pt_no, ho_code, bmd_date, do_code, ip_no, dpc_desc, bmc_mlc, insured, opn_token, prd_date)
VALUES ('23003', 'B23003', 'PT0001', 'H1', '2024-07-08 08:30', 'D1', NULL, 'General Medicine', 'N', 'N', '44', NULL);

INSERT INTO sample (smc_slno, bmc_slno, smc_date, smc_desc, smd_acceptdate, smc_outside, us_code)
VALUES ('S23003A', '23003', '2024-07-08 08:45', 'Serum', '2024-07-08 09:00', 'N', 'U1');

INSERT INTO test_result (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, smc_slno, lt_code, tsc_checked,
    tsc_printed, interprint, tsc_normtype, tsc_result, tsn_result, tsc_units, tsc_remarks, tsc_panic, tdc_doctorview,
    tsc_machineresult, tsc_chekuscode, tsd_entrydate, tsd_checkdate)
VALUES ('23003', '1', 'N01', 'N01', NULL, 'S23003A', 'LT1', 'Y', 'N', 'N', 'N', NULL, 95, 'mg/dL', NULL, 'N', 'N', 'N', 'U1', '2024-07-08 10:00', '2024-07-08 10:30'),
       ('23003', '2', 'N02', 'N02S1', 'N02', 'S23003A', 'LT1', 'P', 'N', 'N', 'N', NULL, 190, 'mg/dL', NULL, 'N', 'N', 'N', 'U1', '2024-07-08 10:00', NULL);
