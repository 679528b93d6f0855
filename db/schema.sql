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

-- Inpatient printouts: IP investigations and prescriptions, discharge, ER discharge, post-op orders, admission history

CREATE TABLE IF NOT EXISTS ipadmission (
    ip_no text PRIMARY KEY,
    pt_no text,
    ipd_date timestamp,
    nsc_desc text,
    bdc_no text
);
ALTER TABLE ipadmission ADD COLUMN IF NOT EXISTS ipd_date timestamp;

CREATE TABLE IF NOT EXISTS ipconsult (
    opn_key integer PRIMARY KEY,
    ip_no text,
    pt_no text,
    do_code text,
    cv_slno text,
    tr_slno text,
    entry_date timestamp,
    ipothradvice text
);

CREATE TABLE IF NOT EXISTS ipinvestigation (
    inv_slno text PRIMARY KEY,
    opn_key integer,
    ip_no text,
    pt_no text,
    do_code text,
    type integer,
    procname text,
    description text,
    reqdate timestamp
);

CREATE TABLE IF NOT EXISTS ipprescription (
    presc_slno text PRIMARY KEY,
    opn_key integer,
    ip_no text,
    pt_no text,
    do_code text,
    prescdate timestamp,
    itemcode text,
    medicinename text,
    dosage text,
    uom text,
    frequency text,
    period integer,
    periodtypedesc text,
    total_qty numeric,
    status integer,
    multiplefreq text,
    presctype text
);

CREATE TABLE IF NOT EXISTS ipprescriptiondose (
    md_slno text PRIMARY KEY,
    ip_no text,
    itemcode text,
    dose text,
    opn_key integer,
    uom text,
    remarks text,
    dosetime text
);

CREATE TABLE IF NOT EXISTS allergies (
    al_slno text PRIMARY KEY,
    pt_no text,
    al_type text,
    genericname text,
    medicineitem text,
    algytype text,
    otherallergy text
);

CREATE TABLE IF NOT EXISTS clinicalsummarytemplate (
    dtc_slno integer PRIMARY KEY,
    dtc_displaydesc text,
    dtc_predisdbcoulmnname text
);

CREATE TABLE IF NOT EXISTS clinicalsummary (
    cs_slno text PRIMARY KEY,
    ip_no text,
    pt_no text,
    do_code text,
    entry_date timestamp,
    chiefcomplaints text,
    presentillness text,
    examination text,
    hospitalcourse text
);

CREATE TABLE IF NOT EXISTS otsurgery (
    ot_slno text PRIMARY KEY,
    ip_no text,
    pt_no text,
    do_code text,
    ot_date timestamp,
    sp_name text,
    oper_findings text,
    desc_proc text,
    postoper text
);

CREATE TABLE IF NOT EXISTS dischargesummary (
    ds_slno bigint PRIMARY KEY,
    ip_no text,
    pt_no text,
    cv_slno text,
    tr_slno text,
    othadvice text
);

CREATE TABLE IF NOT EXISTS dischargemedicine (
    dm_slno text PRIMARY KEY,
    ds_slno bigint,
    ip_no text,
    pt_no text,
    itemcode text,
    medicinename text,
    dosage text,
    uom text,
    frequency text,
    route text,
    period integer,
    periodtypedesc text,
    total_qty numeric,
    remarks text,
    multifrequency text NOT NULL DEFAULT 'N',
    meddate timestamp,
    prescdate timestamp
);

CREATE TABLE IF NOT EXISTS dischargemedicinedose (
    dmd_slno text PRIMARY KEY,
    ds_slno bigint,
    ip_no text,
    itemcode text,
    itemmultidose text,
    itemmultifreq text,
    itemmultiperiod text,
    itemmultiperioddays text
);

CREATE TABLE IF NOT EXISTS dischargeotheradvice (
    ds_slno bigint,
    othitemslno integer,
    ip_no text,
    othmedname text,
    othdosage numeric NOT NULL DEFAULT 0,
    othfreq text,
    othroute text,
    othremark text,
    othperiod integer NOT NULL DEFAULT 0,
    othperiodtypedesc text,
    PRIMARY KEY (ds_slno, othitemslno)
);

CREATE TABLE IF NOT EXISTS dischargediagnosis (
    dd_slno text PRIMARY KEY,
    ds_slno bigint,
    pt_no text,
    diag_primary integer,
    odn_report integer,
    icd_code text,
    icc_desc text
);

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
    signauthorized text
);
ALTER TABLE opconsult ADD COLUMN IF NOT EXISTS mh_code text;

CREATE TABLE IF NOT EXISTS compexam (
    ce_slno text PRIMARY KEY,
    opn_key integer,
    compexamtype integer,
    description text,
    remarks text,
    period integer,
    periodtype integer
);

CREATE TABLE IF NOT EXISTS diagnosis (
    dg_slno text PRIMARY KEY,
    pt_no text,
    opn_key integer,
    icd_level integer,
    icd_type integer,
    icd_code text,
    icd_desc text
);

CREATE TABLE IF NOT EXISTS nursenotes (
    na_slno integer PRIMARY KEY,
    pt_no text,
    visitno text,
    notetype text,
    nad_arrivaltime timestamp
);

CREATE TABLE IF NOT EXISTS erdischarge (
    odc_slno text PRIMARY KEY,
    do_code text,
    pt_no text,
    visitno text,
    mh_code text,
    odc_disdate timestamp,
    odc_admissionreason text,
    odc_comorbid text,
    odc_findings text,
    odc_dischargecondition text,
    odc_otherinstruction text,
    odc_followupappreq text,
    odc_medicationinstruction text,
    odc_dietinstruction text,
    odc_homecareinstruction text,
    odc_transportationmode text,
    odc_transportationothdesc text,
    odc_signauth text
);

CREATE TABLE IF NOT EXISTS erinfusion (
    inf_slno text PRIMARY KEY,
    opn_key integer,
    ordered_at timestamp,
    fluidname text,
    inftime text,
    additives text,
    do_code text,
    starttime text,
    endtime text,
    givenby text,
    checkedby text
);

CREATE TABLE IF NOT EXISTS ermedication (
    med_slno text PRIMARY KEY,
    opn_key integer,
    edittime timestamp,
    fullmedicinename text,
    dosage text,
    uom text,
    route text,
    do_code text,
    given_at timestamp,
    givenby text,
    checkedby text
);

CREATE TABLE IF NOT EXISTS admissionhistory (
    pt_no text,
    visit_no text,
    op_ip text,
    ahn_cost text
);
ALTER TABLE admissionhistory
    ADD COLUMN IF NOT EXISTS do_code text,
    ADD COLUMN IF NOT EXISTS ahc_complaints text,
    ADD COLUMN IF NOT EXISTS ahc_history text,
    ADD COLUMN IF NOT EXISTS ahn_respiration numeric,
    ADD COLUMN IF NOT EXISTS ahn_pulse numeric,
    ADD COLUMN IF NOT EXISTS ahn_sbp numeric,
    ADD COLUMN IF NOT EXISTS ahn_dbp numeric,
    ADD COLUMN IF NOT EXISTS ahn_temprature numeric,
    ADD COLUMN IF NOT EXISTS ahn_weight numeric,
    ADD COLUMN IF NOT EXISTS ahc_eddate timestamp,
    ADD COLUMN IF NOT EXISTS ahd_vsddate date,
    ADD COLUMN IF NOT EXISTS ahc_exam text,
    ADD COLUMN IF NOT EXISTS ahc_diagnosis text,
    ADD COLUMN IF NOT EXISTS ahc_plan text,
    ADD COLUMN IF NOT EXISTS ahc_isolation text,
    ADD COLUMN IF NOT EXISTS ahc_vitalsign text,
    ADD COLUMN IF NOT EXISTS ahc_diet text,
    ADD COLUMN IF NOT EXISTS ahc_activity text,
    ADD COLUMN IF NOT EXISTS bdc_no text;
