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

-- physiotherapy
CREATE TABLE physiotherapy (
    physiocode text PRIMARY KEY,
    pt_no text NOT NULL,
    opip text,
    visitno text,
    do_code text,
    reqdate date,
    refereddoctor text,
    physiotherapist text,
    phy_startdate date,
    phn_duration integer,
    treatment text
);

CREATE TABLE physiodiagnosis (
    physiocode text NOT NULL,
    slno integer NOT NULL,
    diag_desc text,
    pdc_remarks text,
    PRIMARY KEY (physiocode, slno)
);

CREATE TABLE physiosession (
    psc_code integer PRIMARY KEY,
    psc_desc text
);

CREATE TABLE physioresult (
    physiocode text NOT NULL,
    phycnt integer NOT NULL,
    slno integer NOT NULL,
    phy_resultdate date NOT NULL,
    sessioncode integer NOT NULL DEFAULT 0,
    pdc_desc text,
    machine text,
    sresult text,
    advice text,
    physiotherapists text,
    PRIMARY KEY (physiocode, phycnt, slno)
);

CREATE TABLE physioschedule (
    physiocode text NOT NULL,
    slno integer NOT NULL,
    phy_date date NOT NULL,
    sessioncode integer NOT NULL DEFAULT 0,
    pdc_desc text,
    phy_remarks text,
    phy_stopdate date,
    phy_stopreason text,
    PRIMARY KEY (physiocode, slno)
);
