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

-- certificates and consent forms (wound certificate, police intimation, surgery request and declaration, informed consent)
CREATE TABLE usermenu (
    mh_code text NOT NULL,
    usc_code text NOT NULL,
    cmenu_uniqueid text NOT NULL,
    PRIMARY KEY (mh_code, usc_code, cmenu_uniqueid)
);

CREATE TABLE accidentregister (
    ar_slno text PRIMARY KEY,
    pt_no text NOT NULL,
    vs_slno text,
    do_code text,
    pt_type text,
    howpoliceinformed text,
    opptno text,
    ipptno text,
    dtexam timestamp,
    ptname text,
    ptage text,
    ptrelegion text,
    ptoccupation text,
    ptfname text,
    ptsex text,
    ptaddr text,
    idf1 text,
    idf2 text,
    whombrt text,
    cause text,
    clinicalinj text,
    sheets text,
    dying boolean,
    pminformplace text,
    policestation text,
    invgst text,
    admdate timestamp,
    disdate timestamp,
    discondition text,
    injuryopinion text,
    station text,
    patientphoto text,
    policerptno text,
    acceplace text,
    infodate timestamp,
    diagnosis text,
    wponorpoisn text,
    remarks text,
    paytype text,
    payno text,
    medofficer text,
    doi date,
    issuedto text,
    reqno text
);

CREATE TABLE accidentprintlog (
    apl_slno serial PRIMARY KEY,
    ar_slno text NOT NULL,
    pt_no text,
    visit_no text,
    rights text,
    print_date timestamp NOT NULL DEFAULT now()
);

CREATE TABLE policeintimation (
    pirefno text PRIMARY KEY,
    pt_no text NOT NULL,
    vs_slno text,
    do_code text,
    pito text,
    pidate timestamp,
    piptname text,
    piptage text,
    piptaddr1 text,
    piptaddr2 text,
    piptaddr3 text,
    piptphno text,
    piptinjcause text,
    piptcmo text,
    pioption text,
    pidata1 text,
    pidata2 text
);

CREATE TABLE allergies (
    al_slno text PRIMARY KEY,
    pt_no text NOT NULL,
    al_type text NOT NULL,
    genericname text,
    medicineitem text,
    algytype text,
    otherallergy text
);

CREATE TABLE surgeryrequest (
    sr_slno text PRIMARY KEY,
    pt_no text,
    do_code text,
    reqdate timestamp,
    surgdesc text,
    schdate timestamp,
    surgduration text,
    ancdesc text,
    src_remarks text,
    spc_desc text
);

CREATE TABLE surgerydiagnosis (
    sr_slno text NOT NULL,
    src_code text NOT NULL,
    ic_code text NOT NULL,
    icc_desc text,
    sdn_primary int,
    sdn_report int,
    PRIMARY KEY (sr_slno, src_code, ic_code)
);

CREATE TABLE surgerydeclaration (
    tb_slno text PRIMARY KEY,
    pt_no text NOT NULL,
    do_code text,
    act_date date,
    dpc_desc text,
    diagnosis text,
    msc_desc text,
    major_complictn text,
    bkd_date timestamp,
    pat_type text,
    ip_no text
);

CREATE TABLE surgerydeclarationitem (
    tb_slno text NOT NULL,
    src_code text NOT NULL,
    src_desc text,
    PRIMARY KEY (tb_slno, src_code)
);

CREATE TABLE admissionhistory (
    pt_no text NOT NULL,
    visit_no text NOT NULL,
    op_ip text NOT NULL,
    ahn_cost text,
    do_code text,
    ahc_complaints text,
    ahc_history text,
    ahn_respiration numeric,
    ahn_pulse numeric,
    ahn_sbp numeric,
    ahn_dbp numeric,
    ahn_temprature numeric,
    ahn_weight numeric,
    ahc_eddate timestamp,
    ahd_vsddate date,
    ahc_exam text,
    ahc_diagnosis text,
    ahc_plan text,
    ahc_isolation text,
    ahc_vitalsign text,
    ahc_diet text,
    ahc_activity text,
    bdc_no text,
    PRIMARY KEY (pt_no, visit_no, op_ip)
);

CREATE TABLE consent (
    consent_code bigint PRIMARY KEY,
    pt_no text NOT NULL,
    ip_no text,
    do_code text,
    treatment text,
    surgeon_code text,
    surgery_date timestamp
);

CREATE TABLE consentprocedure (
    consent_code bigint NOT NULL,
    consent_type text NOT NULL,
    description text NOT NULL,
    PRIMARY KEY (consent_code, consent_type, description)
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
    sessioncode integer DEFAULT 0,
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
    sortorder integer,
    do_code text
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
    opnkey text,
    PRIMARY KEY (icn_slno, edn_slno)
);

-- requests and records: reference request, electroneurophysiology, MRI request, microbiology request, anaesthesia record

CREATE TABLE ipadmission (
    ip_no text PRIMARY KEY,
    pt_no text NOT NULL,
    nsc_desc text,
    bdc_no text,
    ipd_date timestamp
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

-- Inpatient printouts: IP investigations and prescriptions, discharge, ER discharge, post-op orders, admission history

CREATE TABLE ipconsult (
    opn_key integer PRIMARY KEY,
    ip_no text,
    pt_no text,
    do_code text,
    cv_slno text,
    tr_slno text,
    entry_date timestamp,
    ipothradvice text
);

CREATE TABLE ipinvestigation (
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

CREATE TABLE ipprescription (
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

CREATE TABLE ipprescriptiondose (
    md_slno text PRIMARY KEY,
    ip_no text,
    itemcode text,
    dose text,
    opn_key integer,
    uom text,
    remarks text,
    dosetime text
);

CREATE TABLE clinicalsummarytemplate (
    dtc_slno integer PRIMARY KEY,
    dtc_displaydesc text,
    dtc_predisdbcoulmnname text
);

CREATE TABLE clinicalsummary (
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

CREATE TABLE otsurgery (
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

CREATE TABLE dischargesummary (
    ds_slno bigint PRIMARY KEY,
    ip_no text,
    pt_no text,
    cv_slno text,
    tr_slno text,
    othadvice text
);

CREATE TABLE dischargemedicine (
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

CREATE TABLE dischargemedicinedose (
    dmd_slno text PRIMARY KEY,
    ds_slno bigint,
    ip_no text,
    itemcode text,
    itemmultidose text,
    itemmultifreq text,
    itemmultiperiod text,
    itemmultiperioddays text
);

CREATE TABLE dischargeotheradvice (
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

CREATE TABLE dischargediagnosis (
    dd_slno text PRIMARY KEY,
    ds_slno bigint,
    pt_no text,
    diag_primary integer,
    odn_report integer,
    icd_code text,
    icc_desc text
);

CREATE TABLE opconsult (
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

CREATE TABLE compexam (
    ce_slno text PRIMARY KEY,
    opn_key integer,
    compexamtype integer,
    description text,
    remarks text,
    period integer,
    periodtype integer
);

CREATE TABLE diagnosis (
    dg_slno text PRIMARY KEY,
    pt_no text,
    opn_key integer,
    icd_level integer,
    icd_type integer,
    icd_code text,
    icd_desc text
);

CREATE TABLE nursenotes (
    na_slno integer PRIMARY KEY,
    pt_no text,
    visitno text,
    notetype text,
    nad_arrivaltime timestamp
);

CREATE TABLE erdischarge (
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

CREATE TABLE erinfusion (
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

CREATE TABLE ermedication (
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

-- prescription, investigation and certificate printouts
CREATE TABLE opheightweight (
    visitslno text NOT NULL,
    pt_no text NOT NULL,
    do_code text NOT NULL,
    opn_weight numeric,
    opn_height numeric,
    PRIMARY KEY (visitslno, pt_no, do_code)
);

CREATE TABLE opprescription (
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
CREATE TABLE opmultidosage (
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

CREATE TABLE pharmacybill (
    bmc_slno text NOT NULL,
    prescitemcode text NOT NULL,
    drc_salecode text,
    billeditem text,
    PRIMARY KEY (bmc_slno, prescitemcode)
);

CREATE TABLE doctorsignature (
    do_code text PRIMARY KEY,
    sig bytea
);

CREATE TABLE investigation (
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

CREATE TABLE certificate (
    cert_id text PRIMARY KEY,
    pt_no text,
    templatename text,
    certificate text,
    showsignature text,
    doctorcode text
);

CREATE TABLE portalsettings (
    mh_code text PRIMARY KEY,
    psc_defportaluscode text
);

CREATE TABLE mobappsettings (
    msc_appname text PRIMARY KEY,
    msc_hostipaddress text,
    msc_chatbotsendurl text
);

-- lab and radiology printouts (LAB, LABPRINTPREVIEW, RADIOLOGY, RADIOLOGYORDER)

-- One row per test (or sub-test) of a lab sample: BMC_SLNO the sample, BMC_CNT its line,
-- PDC_REPTYPE the kind of report (I, N, X plain results; H, J, K histopathology; M, C, L, P
-- microbiology; G glucose tolerance; D differential count; F free form; R formatted form;
-- S stool; E semen; U urine microscopy; T cytology).
CREATE TABLE labresult (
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

CREATE TABLE labnormalvalue (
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

CREATE TABLE labhistopathology (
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
CREATE TABLE labmicrobiology (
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

CREATE TABLE labglucosetolerance (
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

CREATE TABLE labdifferentialcount (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    dcc_neutro text, dcc_lymph text, dcc_eosin text, dcc_mono text, dcc_baso text,
    dcc_blast text, dcc_pmyelo text, dcc_myelo text, dcc_mmyelo text, dcc_others text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE labfreeform (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    freeformresult text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

-- Formatted (word-processor) results: the text in SCANDATA, or in a file when TSC_RESULTINFILE is Y;
-- HTML when INHTMLDATA is Y, RTF otherwise.
CREATE TABLE labformattedresult (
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

CREATE TABLE labstool (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    src_pus text, src_rbc text, src_ova text, src_cyst text, src_trupo text, src_others text, src_occult text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE labsemen (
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

CREATE TABLE laburinemicro (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    urc_pus text, urc_rbc text, urc_epith text, urc_crystal text, urc_cast text, urc_parasite text, remarks text,
    PRIMARY KEY (bmc_slno, bmc_cnt)
);

CREATE TABLE labcytology (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    testname text,
    resultdata text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

CREATE TABLE labaddendum (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    tsc_pdcodesub text NOT NULL,
    aen_line int NOT NULL,
    aec_data text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, aen_line)
);

CREATE TABLE labinterpretation (
    bmc_slno text NOT NULL,
    bmc_cnt int NOT NULL,
    pd_code text NOT NULL,
    interepretation text,
    PRIMARY KEY (bmc_slno, bmc_cnt, pd_code)
);

-- Radiology results: SCANDATA and IMPRESSION are HTML when RESULTFORMATINHTML is Y, RTF otherwise.
CREATE TABLE scanresult (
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
CREATE TABLE graphicalradiology (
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

-- women's health: infertility, gynecology, antenatal

CREATE TABLE infertility (
    pt_no text NOT NULL,
    vsc_slno text NOT NULL,
    opn_key bigint NOT NULL,
    do_code text,
    vsd_date date,
    ifc_abdominalexam text,
    ifc_advice text,
    ifc_alcoholic text,
    ifc_blood text,
    ifc_breastexam text,
    ifc_chiefcomplaint text,
    ifc_coitaldysinfunction text,
    ifc_cycle text,
    ifc_cycleremarks text,
    ifc_diabeticdiet text,
    ifc_disgnosis text,
    ifc_drughistory text,
    ifc_dyspareunia text,
    ifc_familyhistory text,
    ifc_followup text,
    ifc_fslov text,
    ifc_fspom text,
    ifc_fsremarks text,
    ifc_fsrov text,
    ifc_fsunit text,
    ifc_generalexam text,
    ifc_highprotein text,
    ifc_hsg text,
    ifc_infertremarks text,
    ifc_ironrich text,
    ifc_knowledge text,
    ifc_lcb text,
    ifc_localremarks text,
    ifc_lowcholestrol text,
    ifc_lowsodium text,
    ifc_marriedlifr text,
    ifc_medicalhistory text,
    ifc_morbidobese text,
    ifc_obese text,
    ifc_overweight text,
    ifc_pastmedhistory text,
    ifc_pastsurghistory text,
    ifc_pcodiet text,
    ifc_perspeculum text,
    ifc_perviginalexam text,
    ifc_prevtreatment text,
    ifc_semen text,
    ifc_smoking text,
    ifc_sui text,
    ifc_surbsother text,
    ifc_surgicalhistory text,
    ifc_surlsother text,
    ifc_underweight text,
    ifc_urine text,
    ifc_usg text,
    ifc_vagina text,
    ifc_vulva text,
    ifc_wellbuilt text,
    ifd_fsdate date,
    ifd_lmp date,
    ifd_pmp date,
    ifn_a numeric,
    ifn_e numeric,
    ifn_fsday numeric,
    ifn_fsendom numeric,
    ifn_height numeric,
    ifn_l numeric,
    ifn_p numeric,
    ifn_weight numeric,
    infertility text,
    in_bas_lovary text,
    in_bas_lovarydata text,
    in_bas_rovary text,
    in_bas_rovarydata text,
    in_bas_scan text,
    in_bas_utrus text,
    in_bas_utrysdata text,
    in_clot text,
    in_db text DEFAULT 'N',
    in_dbdata text,
    in_dm text DEFAULT 'N',
    in_dmdata text,
    in_galactorhea text,
    in_hirsuitism text,
    in_husage text,
    in_husname text,
    in_husocc text,
    in_hys_cavity text,
    in_hys_cavitydata text,
    in_illness text DEFAULT 'N',
    in_illnessdata text,
    in_lap_adhesion text,
    in_lap_cystectomy text,
    in_lap_date date,
    in_lap_endometriosis text,
    in_lap_lod text,
    in_lap_lovary text,
    in_lap_lovarydata text,
    in_lap_ltube text,
    in_lap_rovary text,
    in_lap_rovarydata text,
    in_lap_rtube text,
    in_lap_utrus text,
    in_lap_utrusdata text,
    in_lmpdate date,
    in_mmonth integer,
    in_morphology text,
    in_morphologydata text,
    in_myear integer,
    in_pain text,
    in_press text DEFAULT 'N',
    in_pressdata text,
    in_semremarks text,
    in_thyroid text DEFAULT 'N',
    in_thyroiddata text,
    in_tmonth integer,
    in_tyear integer,
    in_wifeage text,
    in_wifename text,
    in_wifeocc text,
    PRIMARY KEY (pt_no, vsc_slno, opn_key)
);

CREATE TABLE infertilityobst (
    pt_no text NOT NULL,
    vsc_slno text NOT NULL,
    opn_key bigint NOT NULL,
    do_code text,
    obst_slno integer NOT NULL,
    obst_age text,
    obst_dc text,
    obst_lbirth text,
    obst_scan text,
    obst_sex text,
    obst_spontanious text,
    obst_treated text,
    obst_upt text,
    PRIMARY KEY (pt_no, vsc_slno, opn_key, obst_slno)
);

CREATE TABLE infertilitysemen (
    pt_no text NOT NULL,
    vsc_slno text NOT NULL,
    opn_key bigint NOT NULL,
    do_code text,
    isn_slno integer NOT NULL,
    isd_date date,
    isc_volume text,
    isc_viscosity text,
    isc_totspermcnt text,
    isn_activemot numeric,
    isn_sluggmot numeric,
    isn_dead numeric,
    isc_pus text,
    isc_rbc text,
    isn_normal numeric,
    isn_abnormal numeric,
    PRIMARY KEY (pt_no, vsc_slno, opn_key, isn_slno)
);

CREATE TABLE gynecology (
    pt_no text NOT NULL,
    vsc_slno text NOT NULL,
    opn_key bigint NOT NULL,
    do_code text,
    vsd_date date,
    opc_complaint text,
    opc_outsideinv text,
    currmedi text,
    gyc_findings text,
    gyc_medicines text,
    g_value text,
    a_value text,
    p_value text,
    alive text,
    obst_others text,
    ms_code text,
    mensus text,
    lmp date,
    contaception text,
    pgh_others text,
    special_comments text,
    localexam text,
    plan_treatment text,
    other_reports text,
    us_findings text,
    dm text,
    ht text,
    malignancy text,
    fh_others text,
    blood_disorder text,
    blood_group text,
    rh text,
    smoking text,
    sh_others text,
    PRIMARY KEY (pt_no, vsc_slno, opn_key)
);

CREATE TABLE maritalstatus (
    ms_code text PRIMARY KEY,
    msc_desc text
);

CREATE TABLE bloodgroup (
    bg_slno text PRIMARY KEY,
    bg_code text,
    bgc_alias text
);

CREATE TABLE antenatalnotes (
    opn_key bigint PRIMARY KEY,
    pt_no text NOT NULL,
    ip_no text,
    do_code text,
    ant_date date,
    ann_startopnkey bigint,
    acc_nipt text,
    anc_aanemia text,
    anc_antenataldiet text,
    anc_counseling text,
    anc_diabeticdiet text,
    anc_doppler text,
    anc_dtother text,
    anc_dtothersrem text,
    anc_ectopic text,
    anc_followup text,
    anc_highprotein text,
    anc_ironrichdiet text,
    anc_lowcholestrol text,
    anc_lowsodium text,
    anc_maturity text,
    anc_medicalhist text,
    anc_normaldiet text,
    anc_others text,
    anc_pcosdiet text,
    anc_postnataldiet text,
    anc_ratio text,
    anc_review text,
    anc_rskjvd text,
    anc_rskjvdrem text,
    anc_torchinfec text,
    anc_usg1 text,
    anc_usg2 text,
    anc_usg3 text,
    anc_usg4 text,
    anc_usg5 text,
    anc_usg6 text,
    anc_uti text,
    and_antid date,
    and_influvac date,
    and_pelvicasesdate date,
    and_phyexamdate date,
    and_td1 date,
    and_td2 date,
    and_tdap date,
    ann_marital text,
    ann_menarch text,
    bowels text,
    da_antenotes text,
    da_assess text,
    da_genetic text,
    dt_alcohol text,
    dt_alcoholrem text,
    dt_breastcare text,
    dt_breastcarerem text,
    dt_breastfeed text,
    dt_breastfeedrem text,
    dt_circumrem text,
    dt_coitus text,
    dt_coitusrem text,
    dt_deliverytype text,
    dt_deliverytyperem text,
    dt_dental text,
    dt_dentalrem text,
    dt_diet text,
    dt_dietrem text,
    dt_drug text,
    dt_drugrem text,
    dt_earlydischarge text,
    dt_earlydischargerem text,
    dt_exercise text,
    dt_exerciserem text,
    dt_fmcounts text,
    dt_fmcountsrem text,
    dt_laboursupp text,
    dt_laboursupprem text,
    dt_nutrition text,
    dt_nutritionrem text,
    dt_painrelief text,
    dt_painreliefrem text,
    dt_pregnancy text,
    dt_pregnancyrem text,
    dt_premature text,
    dt_prematurerem text,
    dt_prenatal text,
    dt_prenatalrem text,
    dt_rest text,
    dt_restrem text,
    dt_room text,
    dt_roomrem text,
    dt_smoke text,
    dt_smokerem text,
    dt_travel text,
    dt_travelrem text,
    dt_workplan text,
    dt_workplanrem text,
    dymeno text,
    edd date,
    edd_revised date,
    flow text,
    gravida integer,
    heavy_birth_weight numeric,
    imb text,
    lmp date,
    lmp_cycle text,
    low_birth_weight numeric,
    micturition text,
    para integer,
    pcb text,
    pe_abdomen text,
    pe_abdomen_rem text,
    pe_adnexa text,
    pe_adnexa_rem text,
    pe_breast text,
    pe_breast_rem text,
    pe_cervix text,
    pe_cervix_rem text,
    pe_cytology text,
    pe_cytology_rem text,
    pe_ent text,
    pe_ent_rem text,
    pe_fornices text,
    pe_fornices_rem text,
    pe_head text,
    pe_head_rem text,
    pe_heart text,
    pe_heart_rem text,
    pe_neuro text,
    pe_neuro_rem text,
    pe_pelvis text,
    pe_pelvis_rem text,
    pe_resp text,
    pe_resp_rem text,
    pe_teeth text,
    pe_teeth_rem text,
    pe_uterus text,
    pe_uterus_rem text,
    pe_vagina text,
    pe_vagina_rem text,
    pmb text,
    tot_abortion integer,
    tot_ectopic integer,
    tot_live_birth integer,
    tot_neonatal_death integer,
    tot_pregnancy integer,
    tot_stillbirth integer,
    us date,
    us_ac text,
    us_afi text,
    us_ageduration text,
    us_amnofluid text,
    us_bpd text,
    us_comments text,
    us_crl text,
    us_date date,
    us_efw text,
    us_fh text,
    us_fl text,
    us_gender text,
    us_gestage text,
    us_gestagedays text,
    us_gs text,
    us_hc text,
    us_nt text,
    us_pl text,
    us_plasanta text,
    us_presentation text,
    us_ys text,
    anc_gynadvice text,
    anc_gynbreast text,
    anc_gyndiabeticdiet text,
    anc_gyndiagnosis text,
    anc_gynfollowup text,
    anc_gynforcines text,
    anc_gynhighprotein text,
    anc_gynhighsodium text,
    anc_gynironrich text,
    anc_gynlowfat text,
    anc_gynlowpurine text,
    anc_gynmorbidobese text,
    anc_gynnormaldiet text,
    anc_gynobese text,
    anc_gynoverweight text,
    anc_gynpcodiet text,
    anc_gynperabdomen text,
    anc_gynrenaldiet text,
    anc_gynspcomments text,
    anc_gynspeculaum text,
    anc_gynsui text,
    anc_gynunderweight text,
    anc_gynvagina text,
    anc_gynviginalexam text,
    anc_gynvulva text,
    anc_gynwellbuilt text,
    anc_allergies text,
    anc_husname text,
    anc_ict text,
    anc_maritalhist text,
    anc_pastsurgical text,
    bg_code text,
    menstrual text
);

CREATE TABLE prevpregnancy (
    pt_no text NOT NULL,
    opn_key bigint NOT NULL,
    pp_slno integer NOT NULL,
    pp_year text,
    pp_gender text,
    pp_gestage text,
    pp_birthwt text,
    pp_deltype text,
    pp_birthplace text,
    pp_duration text,
    ppc_currstatus text,
    pp_comments text,
    PRIMARY KEY (pt_no, opn_key, pp_slno)
);

CREATE TABLE antenatalcourse (
    pt_no text NOT NULL,
    opn_key bigint NOT NULL,
    ann_startopnkey bigint,
    ac_slno integer NOT NULL,
    ac_date date,
    acc_complaints text,
    acc_liquorstate text,
    ac_bp text,
    ac_comm text,
    ac_fh text,
    ac_fundalht text,
    ac_gestage text,
    ac_gestageu text,
    ac_hb text,
    ac_hrisk text,
    ac_odemaft text,
    ac_presentn text,
    ac_sign text,
    ac_urinesug text,
    ac_weight text,
    and_retvisit text,
    acc_ut text,
    PRIMARY KEY (pt_no, opn_key, ac_slno)
);

CREATE TABLE obstetricsremarks (
    pt_no text NOT NULL,
    opn_key bigint NOT NULL,
    ann_startopnkey bigint,
    ord_slno integer NOT NULL,
    ord_date date,
    orc_bloodgroup text,
    orc_haemoglobin text,
    orc_urine text,
    orc_rbs text,
    orc_gct text,
    orc_gtt text,
    orc_hbsag text,
    orc_hiv text,
    orc_vrdl text,
    orc_tsh text,
    orc_platelet text,
    orc_hcv text,
    orc_hba1c text,
    orc_fbs text,
    orc_ppbs text,
    orc_bt text,
    orc_ct text,
    PRIMARY KEY (pt_no, opn_key, ord_slno)
);
