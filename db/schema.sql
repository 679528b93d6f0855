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
    apbk_date date,
    apbk_tokenno text,
    PRIMARY KEY (apbk_slno, apbk_localhospitalcode)
);

-- prescription, investigation and certificate printouts (issue 3)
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

CREATE TABLE IF NOT EXISTS opheightweight (
    visitslno text NOT NULL,
    pt_no text NOT NULL,
    do_code text NOT NULL,
    opn_weight numeric,
    opn_height numeric,
    PRIMARY KEY (visitslno, pt_no, do_code)
);

CREATE TABLE IF NOT EXISTS opprescription (
    opnkey bigint NOT NULL,
    itemslno int NOT NULL,
    itemcode text,
    medicinename text,
    genericname text,
    strength text,
    dosage numeric,
    uom text,
    frequency text,
    multiplefreq text,
    multidosage text,
    route text,
    period numeric,
    periodtypedesc text,
    remarks text,
    total_qty numeric,
    externalmedicine text NOT NULL DEFAULT 'N',
    externalmedicinecode text,
    discmedicine text NOT NULL DEFAULT 'N',
    erxrefno text,
    PRIMARY KEY (opnkey, itemslno)
);

-- One line per dosage step of a medicine given with several frequencies (opprescription.multiplefreq = 'true').
CREATE TABLE IF NOT EXISTS opmultidosage (
    opnkey bigint NOT NULL,
    itemcode text,
    vsnorder int,
    dosage numeric,
    period numeric,
    extmedcode text,
    stepno int NOT NULL,
    frequency text,
    periodtype text NOT NULL,
    uom text,
    route text,
    dosetime text,
    remarks text,
    PRIMARY KEY (opnkey, vsnorder, stepno)
);

CREATE TABLE IF NOT EXISTS pharmacybill (
    bmc_slno text NOT NULL,
    prescitemcode text NOT NULL,
    drc_salecode text,
    billeditem text,
    PRIMARY KEY (bmc_slno, prescitemcode)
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

CREATE TABLE IF NOT EXISTS allergies (
    al_slno text PRIMARY KEY,
    pt_no text NOT NULL,
    al_type text NOT NULL,
    genericname text,
    medicineitem text,
    algytype text,
    otherallergy text
);

CREATE TABLE IF NOT EXISTS doctorsignature (
    do_code text PRIMARY KEY,
    sig bytea
);

CREATE TABLE IF NOT EXISTS investigation (
    opnkey bigint,
    ip_no text,
    do_code text,
    type int,
    invgroup text,
    description text,
    cpt text,
    qty numeric,
    remarks text,
    futuredate text
);

CREATE TABLE IF NOT EXISTS ipadmission (
    ip_no text PRIMARY KEY,
    pt_no text NOT NULL,
    nsc_desc text,
    bdc_no text,
    ipd_date timestamp
);

CREATE TABLE IF NOT EXISTS certificate (
    cert_id text PRIMARY KEY,
    pt_no text,
    templatename text,
    certificate text,
    showsignature text,
    doctorcode text
);

CREATE TABLE IF NOT EXISTS portalsettings (
    mh_code text PRIMARY KEY,
    psc_defportaluscode text
);

CREATE TABLE IF NOT EXISTS mobappsettings (
    msc_appname text PRIMARY KEY,
    msc_hostipaddress text,
    msc_chatbotsendurl text
);
