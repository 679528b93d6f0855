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

-- eye, skin and graphical printouts
CREATE TABLE eyeexamination (
    eye_code bigserial PRIMARY KEY,
    pt_no text NOT NULL,
    vsc_slno text,
    do_code text,
    eec_dvrsph numeric, eec_dvrcyl numeric, een_dvraxis integer, eec_dvrvision text,
    eec_nvrsph numeric, eec_nvrcyl numeric, een_nvraxis integer, eec_nvrvision text,
    eec_dvlsph numeric, eec_dvlcyl numeric, een_dvlaxis integer, eec_dvlvision text,
    eec_nvlsph numeric, eec_nvlcyl numeric, een_nvlaxis integer, eec_nvlvision text,
    eec_increasefact text,
    eec_bifocals text,
    eec_ipd text,
    eec_tint text,
    eec_advice text,
    sphright_plus text, sp_right_val numeric, cylright_plus text, cyl_right_val numeric, cyl_right_axis integer,
    near_right_plus text, right_near numeric,
    sphleft_plus text, sp_left_val numeric, cylleft_plus text, cyl_left_val numeric, cyl_left_axis integer,
    near_left_plus text, left_near numeric,
    ant_right_remark text,
    ant_left_remark text,
    usc_code text,
    lastusc_code text
);

CREATE TABLE laserhairremoval (
    opn_key bigint,
    do_code text,
    pt_no text,
    vsc_slno text,
    mh_code text,
    earlier_session text,
    last_session text,
    herpes_simplex text,
    epilepsy text,
    keloidal_tendancy text,
    pregnent text,
    abnormal_bleeding text,
    psoriasis text,
    diabetes text
);

CREATE TABLE lasermedicine (
    opn_key bigint,
    do_code text,
    pt_no text,
    vsc_slno text,
    mh_code text,
    med_slno serial,
    med_desc text,
    med_taken text
);

CREATE TABLE lasertreatment (
    opn_key bigint,
    do_code text,
    pt_no text,
    vsc_slno text,
    mh_code text,
    slno integer,
    trdate date,
    fluence text,
    pulsewidth text,
    treatmentarea text,
    sideeffect text,
    remark text
);

CREATE TABLE patientimage (
    img_slno bigserial PRIMARY KEY,
    pt_no text NOT NULL,
    vsc_slno text,
    ip_no text,
    do_code text,
    phy_desc text,
    filename text,
    description text
);
