-- Hospital database of the print-preview page. Column names are those the page reads.

CREATE TABLE users (
    usc_code text PRIMARY KEY,
    usc_name text NOT NULL,
    mh_code text NOT NULL
);

CREATE TABLE multihospital (
    mh_code text PRIMARY KEY,
    mhc_desc text,
    mhc_address text,
    mhc_phone text,
    ptimgpath text
);

CREATE TABLE hospitalsettings (
    mh_code text PRIMARY KEY,
    webimagepath text,
    emergencyphonenumber text,
    autodrugschedule text,
    defaultunitoftemp text,
    displaybiopsyinfo text,
    checkmedgen boolean,
    chkgenericnameonly boolean
);

CREATE TABLE doctor (
    do_code text PRIMARY KEY,
    docname text,
    salutation text,
    salutalias text,
    docqualification text,
    docspeciality text,
    departmentname text,
    docregno text
);

CREATE TABLE doctorsettings (
    do_code text PRIMARY KEY,
    drconsulttype text,
    directopdnumber text,
    hidepreschospitalhead text,
    enabletextselection boolean,
    defaultdoclabel text
);

CREATE TABLE patient (
    pt_no text PRIMARY KEY,
    ptc_ptname text,
    ptc_loadd1 text,
    ptc_loadd2 text,
    ptc_loadd3 text,
    ptc_loadd4 text,
    ptc_sex text,
    ptd_dob date,
    ptc_lophone text,
    ptc_email text,
    ptc_mobile text,
    occupation text,
    marritalstatus text,
    religion text,
    region text,
    ptc_nationality text,
    nextofkin text,
    kinrelation text,
    sourceofinformation text,
    ptd_date timestamp,
    do_code text,
    refdoctor text,
    reffrom text
);

CREATE TABLE insurance (
    ins_slno text PRIMARY KEY,
    pt_no text NOT NULL,
    insurancename text,
    policyname text,
    fromdate date,
    todate date,
    policynumber text,
    insurancememberid text
);

CREATE TABLE infosource (
    is_code text PRIMARY KEY,
    is_desc text
);

CREATE TABLE appointment (
    apbk_slno bigint,
    apbk_localhospitalcode text,
    apbk_ptname text,
    apbk_ptaddress text,
    apbk_ptphone text,
    apbk_ptemail text,
    apbk_ptmobile text,
    apbk_doctorcode text,
    apbk_infosource text,
    sex text,
    dob date,
    pt_no text,
    PRIMARY KEY (apbk_slno, apbk_localhospitalcode)
);

-- lab and radiology printouts (LAB, LABPRINTPREVIEW, RADIOLOGY, RADIOLOGYORDER)

CREATE TABLE IF NOT EXISTS opconsult (
    opnkey bigint PRIMARY KEY,
    visitslno text,
    patientno text,
    doctorcode text,
    visitdate date,
    visitdatetime timestamp,
    reviewdate date,
    insuranceslno text,
    historyofcomplaints text,
    otherdiagnosis text,
    otherinvgst text,
    otherprescriptionadvices text,
    signauthorized text,
    mh_code text
);

-- One row per test (or sub-test) of a lab sample: BMC_SLNO the sample, BMC_CNT its line,
-- PDC_REPTYPE the kind of report (I, N, X plain results; H, J, K histopathology; M, C, L, P
-- microbiology; G glucose tolerance; D differential count; F free form; R formatted form;
-- S stool; E semen; U urine microscopy; T cytology).
CREATE TABLE IF NOT EXISTS labresult (
    pt_no text NOT NULL,
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    tsc_pdcodesub text NOT NULL,
    pdc_desc text,
    pdc_print text,
    pdc_reptype text NOT NULL,
    pg_code text,
    pgc_desc text,
    pgn_order int DEFAULT 0,
    pdn_order int DEFAULT 0,
    tgn_no int DEFAULT 0,
    testgroupdesc text,
    bmd_coll timestamp NOT NULL,
    bmd_date timestamp NOT NULL,
    do_code text DEFAULT '',
    tsc_checked text DEFAULT 'C',
    tsc_resulthide text DEFAULT 'N',
    tsc_result text,
    tsc_resultsymbol text,
    tsn_result numeric,
    tsn_from_norm numeric,
    tsn_to_norm numeric,
    panic_from numeric,
    panic_to numeric,
    tsc_normal text,
    tsc_units text,
    resultverifieddate text,
    testremarks text,
    tsc_advice text,
    doctorviewremarks text,
    patientinformremarks text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub)
);

CREATE TABLE IF NOT EXISTS labnormalvalue (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    tsc_pdcodesub text NOT NULL,
    nvn_line int NOT NULL,
    pdc_reptype text DEFAULT 'I',
    imm_normval_desc text,
    nrcval text,
    imm_normval_from numeric DEFAULT 0,
    imm_normval_to numeric DEFAULT 0,
    PRIMARY KEY (bmc_slno, bmc_cnt, tsc_pdcodesub, nvn_line)
);

CREATE TABLE IF NOT EXISTS labhistopathology (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    tsc_pdcodesub text NOT NULL,
    tsc_main_pdcodesub text,
    hpd_collect timestamp,
    hpd_recvd timestamp,
    hpd_reporton timestamp,
    lab_no text,
    hpc_specimen text,
    hpc_sitetaken text,
    hpc_clinical text,
    hpc_history text,
    hpc_macroscopic text,
    hpc_microscopic text,
    hpc_diagnosis text,
    hdc_comment text,
    hdc_commentdetl text,
    hpc_addendum text,
    tsc_addendumentered text DEFAULT 'N',
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub)
);

-- One row per antibiotic; the sample's own fields repeat on each.
CREATE TABLE IF NOT EXISTS labmicrobiology (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    mrn_line int NOT NULL,
    mic_desc text,
    bmd_coll timestamp,
    smc_desc text,
    mrc_fluidtype text,
    mrc_smear text,
    mrc_culturereport text,
    orc_desc1 text, orc_desc2 text, orc_desc3 text, orc_desc4 text,
    grc_desc1 text, grc_desc2 text, grc_desc3 text, grc_desc4 text,
    anc_desc text,
    mrc_sen1 text, mrc_sen2 text, mrc_sen3 text, mrc_sen4 text,
    anc_minimum text,
    mrc_antitaken text,
    doze text,
    duration text,
    mrc_opinion text,
    PRIMARY KEY (bmc_slno, bmc_cnt, mrn_line)
);

CREATE TABLE IF NOT EXISTS labglucosetolerance (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    gtn_line int NOT NULL,
    bmd_coll timestamp,
    gtc_desc text,
    gtc_fast text,
    gtc_unit text,
    gtc_normal text,
    gtc_urine text,
    gtc_urunit text,
    PRIMARY KEY (bmc_slno, bmc_cnt, gtn_line)
);

CREATE TABLE IF NOT EXISTS labdifferentialcount (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    dcc_neutro text, dcc_lymph text, dcc_eosin text, dcc_mono text, dcc_baso text,
    dcc_blast text, dcc_pmyelo text, dcc_myelo text, dcc_mmyelo text, dcc_others text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE IF NOT EXISTS labfreeform (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    freeformresult text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

-- Formatted (word-processor) results: the text in SCANDATA, or in a file when TSC_RESULTINFILE is Y;
-- HTML when INHTMLDATA is Y, RTF otherwise.
CREATE TABLE IF NOT EXISTS labformattedresult (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    tsc_pdcodesub text NOT NULL,
    tsc_resultinfile text DEFAULT 'N',
    tsc_resultfilename text,
    tsc_resultfilepath text,
    inhtmldata text DEFAULT 'N',
    scandata text,
    impression text,
    tsc_addendumentered text DEFAULT 'N',
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub)
);

CREATE TABLE IF NOT EXISTS labstool (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    src_pus text, src_rbc text, src_ova text, src_cyst text, src_trupo text, src_others text, src_occult text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE IF NOT EXISTS labsemen (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    colour text, volume text, reaction text, odour text, liquification text, viscosity text,
    act_motle_first text, act_motle_second text, slug_motle_first text, slug_motle_second text,
    non_motle_first text, non_motle_second text,
    normal_forms text, sac_oval text, sac_round text, abnormal_forms text, sac_double text, giant_head text,
    sac_tapering text, micro_head text, double_head text, sac_rudimentary text, long_neck text, long_bifid_tail text,
    pus_cells text, puc_cells_unit text, puc_cells_normal text, rbcs text, rbcs_unit text, rbcs_normal text,
    parasites text, parasites_unit text, parasites_normal text, epith_cells text, epith_cells_unit text,
    epith_cells_normal text, immature_cells text, approx_sperm text, aprx_sperm_unit text, aprx_sperm_normal text,
    abs_sperm_count text, abs_sperm_unit text, abs_sperm_normal text, fruct_estimation text,
    fruct_estimation_normal text, sac_spermaug text, sac_spermaugnormal text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE IF NOT EXISTS laburinemicro (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    urc_pus text, urc_rbc text, urc_epith text, urc_crystal text, urc_cast text, urc_parasite text, remarks text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE IF NOT EXISTS labcytology (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    testname text,
    resultdata text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

CREATE TABLE IF NOT EXISTS labaddendum (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    tsc_pdcodesub text NOT NULL,
    aen_line int NOT NULL,
    aec_data text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, aen_line)
);

CREATE TABLE IF NOT EXISTS labinterpretation (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    interepretation text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Radiology results: SCANDATA and IMPRESSION are HTML when RESULTFORMATINHTML is Y, RTF otherwise.
CREATE TABLE IF NOT EXISTS scanresult (
    bill_no text NOT NULL,
    serial text NOT NULL,
    pt_no text NOT NULL,
    pd_code text,
    do_code text,
    scan_date timestamp NOT NULL,
    pgc_desc text,
    pdc_desc text,
    scandata text,
    impression text,
    resultformatinhtml text DEFAULT 'N',
    doctorviewremarks text,
    patientinformremarks text,
    PRIMARY KEY (bill_no, serial)
);

-- Radiology orders placed on the body chart of a visit.
CREATE TABLE IF NOT EXISTS graphicalradiology (
    pt_no text NOT NULL,
    visit_no text NOT NULL,
    do_code text NOT NULL,
    vsd_date date NOT NULL,
    cpt_code text NOT NULL,
    organs text,
    pdc_desc text,
    direction text,
    totalview text,
    clinicalinfo text,
    instructions text,
    pdn_rate numeric,
    PRIMARY KEY (pt_no, visit_no, do_code, vsd_date, cpt_code)
);
