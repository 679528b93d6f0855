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

-- Patient records: patient files, immunization, nurse assessment, dynamic pages

CREATE TABLE phyfile (
    phy_slno text PRIMARY KEY,
    phy_foldername text
);

CREATE TABLE patientfile (
    pfileid integer PRIMARY KEY,
    pt_no text NOT NULL,
    physlno text,
    ds_slno text,
    ftpfilename text,
    description text,
    docdate date
);

CREATE TABLE immunization (
    pt_no text NOT NULL,
    im_type text,
    age text,
    vaccination text,
    due_date date,
    end_duedate date,
    given_date date,
    isoptional boolean NOT NULL DEFAULT false,
    selected boolean NOT NULL DEFAULT false,
    sortorder integer
);

CREATE TABLE caredesksettings (
    mh_code text PRIMARY KEY
);

CREATE TABLE nurseassessment (
    pt_no text NOT NULL,
    visitno text NOT NULL,
    section text,
    question text,
    answer text,
    sortorder integer
);

CREATE TABLE dynpagecontrol (
    edn_slno integer PRIMARY KEY,
    edn_type text NOT NULL,
    edn_parentslno integer,
    edc_controltype text,
    edn_label text
);

CREATE TABLE dynpagedata (
    icn_slno text NOT NULL,
    edn_slno integer NOT NULL,
    icc_data text,
    PRIMARY KEY (icn_slno, edn_slno)
);
