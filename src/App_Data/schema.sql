-- The tables and columns the discharge bill print reads; loaded by start.sh into a new database.
CREATE TABLE hospital (ho_code varchar(10) PRIMARY KEY, ho_name varchar(100), ho_address varchar(200),
    ho_phone varchar(30), ho_decimal int NOT NULL DEFAULT 2, mhc_gst char(1));
CREATE TABLE currency (currancy varchar(30), coinnotation varchar(30));
CREATE TABLE tax (tx_code varchar(10) PRIMARY KEY, taxper numeric(6,2));
CREATE TABLE users (usc_code varchar(20) PRIMARY KEY, usc_name varchar(100));
CREATE TABLE user_menu (um_hocode varchar(10), um_uscode varchar(20), um_module varchar(10), cmenu_uniqueid varchar(60));
CREATE TABLE portal_settings (psc_hocode varchar(10) PRIMARY KEY, psc_defportaluscode varchar(20));
CREATE TABLE ip_param (ipc_hocode varchar(10) PRIMARY KEY, ipc_phcode varchar(10), ipn_netdecround int, ipn_crdecround int);
CREATE TABLE patient (pt_no varchar(20) PRIMARY KEY, sac_desc varchar(10), ptc_ptname varchar(100), ptc_sex char(1),
    ptc_dob date, ptc_loadd1 varchar(100), ptc_loadd2 varchar(100), ptc_loadd3 varchar(100), ptc_loadd4 varchar(100),
    ptc_mobile varchar(20), ptc_pancard varchar(20));
CREATE TABLE customer (cuc_code varchar(10) PRIMARY KEY, cuc_name varchar(100), cuc_add1 varchar(100),
    cuc_add2 varchar(100), cuc_gstin varchar(20));
CREATE TABLE scheme (sc_code varchar(10) PRIMARY KEY, scc_desc varchar(100), scc_disccategory varchar(60),
    scc_discauthority varchar(60));
CREATE TABLE ip_admission (ip_no varchar(20) PRIMARY KEY, pt_no varchar(20) REFERENCES patient, ipd_date timestamp,
    ipd_disc timestamp, doname varchar(100), dep varchar(60), bdno varchar(20), ptdesc varchar(60));
CREATE TABLE patient_insurance (ip_no varchar(20), ho_code varchar(10), inc_desc varchar(100), poc_name varchar(100),
    tpa_name varchar(100), ins_policyno varchar(40));
CREATE TABLE discharge_bill (dm_no varchar(20) PRIMARY KEY, ip_no varchar(20) REFERENCES ip_admission, dmd_date timestamp,
    dmc_cacr varchar(10), cuc_code varchar(10), sc_code varchar(10), usc_code varchar(20), cnc_desc varchar(60),
    dmc_insclaim varchar(40), dmc_desc varchar(200), dmc_multicreditdisbill char(1), dmc_sendforapproval char(1),
    dmn_advancecr numeric(12,2), dmn_advancech numeric(12,2), adv numeric(12,2), rpn_totcopayment numeric(12,2),
    dmn_ptpayable numeric(12,2), dmn_credit numeric(12,2), salestaxch numeric(12,2), salestaxcr numeric(12,2),
    dmn_taxsplit1ch numeric(12,2), dmn_taxsplit1cr numeric(12,2), dmn_taxsplit2ch numeric(12,2), dmn_taxsplit2cr numeric(12,2),
    cessch numeric(12,2), cesscr numeric(12,2),
    dmn_summprint int NOT NULL DEFAULT 0, dmn_detailprint int NOT NULL DEFAULT 0);
CREATE TABLE charge_head (hd_code varchar(10) PRIMARY KEY, hd_name varchar(100));
CREATE TABLE discharge_bill_line (dm_no varchar(20) REFERENCES discharge_bill, dsl_slno int, hd_code varchar(10),
    pc_code varchar(10), dsd_date timestamp, dsc_desc varchar(200), dsn_qty numeric(10,2), dsn_rate numeric(12,2),
    gross numeric(12,2), dsn_discount numeric(12,2), net numeric(12,2), tx_code varchar(10), cgst numeric(12,2),
    sgst numeric(12,2), dsn_notinsured numeric(12,2), dsc_topup char(1) NOT NULL DEFAULT 'N', PRIMARY KEY (dm_no, dsl_slno));
CREATE TABLE pharmacy_line (dm_no varchar(20) REFERENCES discharge_bill, phc_billno varchar(20), phc_item varchar(100),
    phc_company varchar(100), phc_type varchar(60), phc_category varchar(60), gross numeric(12,2), discount numeric(12,2),
    net numeric(12,2), ret numeric(12,2), taxamt numeric(12,2), taxret numeric(12,2));
CREATE TABLE lab_refund (dm_no varchar(20), ip_no varchar(20), amount numeric(12,2), discount numeric(12,2), netamt numeric(12,2));
CREATE TABLE bill_allocation (dm_no varchar(20), ip_no varchar(20), cuc_code varchar(10));
CREATE TABLE receipt (dm_no varchar(20), settlement numeric(12,2), discount numeric(12,2));
CREATE TABLE receipt_discount (dm_no varchar(20), dcc_desc varchar(60), discount numeric(12,2));
