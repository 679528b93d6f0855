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

-- requests and records: reference request, electroneurophysiology, MRI request, microbiology request, anaesthesia record

CREATE TABLE IF NOT EXISTS ipadmission (
    ip_no text PRIMARY KEY,
    pt_no text NOT NULL,
    ipd_date timestamp,
    nsc_desc text,
    bdc_no text
);

CREATE TABLE visitrequest (
    vrq_slno bigint PRIMARY KEY,
    pt_no text NOT NULL,
    do_code text,
    cmodule text,
    vreqtodocode text,
    vrc_reqtype text,
    visitremarks text,
    vrd_visitdate timestamp,
    vreqtodate timestamp,
    replyremark text
);

CREATE TABLE electroneuro (
    en_code bigint PRIMARY KEY,
    pt_no text NOT NULL,
    visit_no text,
    do_code text,
    pat_type text,
    medication text,
    diagnosis text,
    nerve1 text,
    nerve2 text,
    nerve3 text,
    nerve4 text,
    nerve5 text,
    nerve6 text,
    nerve7 text,
    poten1 text,
    poten2 text,
    poten3 text,
    emg text,
    eeg text
);

CREATE TABLE mrirequest (
    mr_slno bigint PRIMARY KEY,
    pt_no text NOT NULL,
    do_code text,
    visit_no text,
    diagnosis text,
    mr_history text,
    mr_reqdate timestamp,
    vsd_date timestamp,
    mr_appdate timestamp,
    mettalicimplant text,
    others text
);

CREATE TABLE mristudy (
    mr_slno bigint NOT NULL,
    mri_type text,
    mri_desc text
);

CREATE TABLE microrequest (
    pr_slno bigint PRIMARY KEY,
    pd_code text,
    pt_no text NOT NULL,
    ip_no text,
    visit_no text,
    pmc_reqtype text,
    pmc_clinicalnotes text,
    pmc_antibiotic text,
    pmd_reqdate timestamp,
    pmd_vstdate timestamp
);

CREATE TABLE microspecimen (
    sl_no serial PRIMARY KEY,
    pr_slno bigint NOT NULL,
    specimentype text,
    description text,
    specialtype text,
    specialdesc text,
    pmc_remarks text
);

CREATE TABLE anaesthesiarecord (
    an_code bigint PRIMARY KEY,
    pt_no text NOT NULL,
    do_code text,
    ip_no text,
    visit_no text,
    an_date timestamp,
    thc_desc text,
    npostatus text,
    phstatus text,
    laryngoscopy text,
    airway_pack text,
    regional_details text,
    bloodloss text,
    blood_unit text,
    dursurgery text,
    dursurgery_unit text,
    duranaesthasia text,
    duranaesthasia_unit text,
    specialinstruct text,
    intraop_invest text,
    intraop_course text,
    an_medicine text
);

CREATE TABLE anaesthesiadetail (
    sl_no serial PRIMARY KEY,
    an_code bigint NOT NULL,
    det_type text NOT NULL,
    do_code text,
    as_desc text,
    ai_desc text,
    ai_size text,
    src_desc text,
    iv_desc text,
    re_desctech text,
    re_descmed text
);

CREATE TABLE anaesthesiamonitoring (
    an_code bigint NOT NULL,
    amd_timefrom timestamp,
    amd_timeto timestamp,
    amc_medication text,
    amc_incision text,
    amc_closure text,
    amc_ecg text,
    amc_nibp text,
    amc_artbp text,
    amc_pulse text,
    amc_pns text,
    amc_ventilator text,
    amc_tidalvolume text,
    amc_frequency text,
    po_desc text,
    amc_fluids text,
    amn_urine text,
    amc_torniquet text
);

CREATE TABLE opvitals (
    pt_no text NOT NULL,
    visit_no text,
    ent_date timestamp,
    temperature numeric,
    unit_temp text,
    pulse numeric,
    respiration numeric,
    sbp numeric,
    dbp numeric,
    hr numeric,
    spo2 numeric,
    crt numeric
);

CREATE TABLE ipvitals (
    ip_no text NOT NULL,
    vtd_date timestamp,
    temperature numeric,
    farenheat numeric,
    pulse numeric,
    respiration numeric,
    sbp numeric,
    dbp numeric,
    pco2 numeric,
    spo2 numeric,
    etco2 numeric,
    hco3 numeric,
    cvp numeric,
    ph numeric
);
