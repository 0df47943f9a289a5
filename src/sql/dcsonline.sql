-- dcsonline: the vendor's licence database, the tables and columns that Star Comm reads and writes.
CREATE TABLE s_dealers (arcust_id int, control_no varchar(10), company varchar(60), address1 varchar(60), city varchar(30),
    state char(2), zip varchar(10), phone varchar(20), usersps int, SupportPay_Type varchar(10), purch_type varchar(10),
    lockdate datetime, active bit, saLesmn varchar(10));
CREATE TABLE sales_company (sco_abbrv varchar(10), sco_name varchar(60), sco_phone varchar(20), sco_supportphone varchar(20),
    sco_supportemail varchar(60), sco_email varchar(60), sco_website varchar(100), sco_signupsite varchar(100),
    sco_suppsite varchar(100), sco_relicsite varchar(100), sco_address varchar(60), sco_city varchar(30), sco_state char(2),
    sco_zip varchar(10), sco_remote varchar(100));
CREATE TABLE dealer_sw (arcust_id int, lorenpart bit, ps_ro bit, ps_invt bit, ps_cs bit, ps_ar bit, ps_ap bit, ps_labor_jc bit,
    ps_qb bit, ps_mspf int, ps_carfax bit);
CREATE TABLE Install_Checklist (arcust_id int, icl_check bit);
CREATE TABLE dealers_altnames (arcust_id int, alt_software varchar(10), alt_name varchar(60), alt_address varchar(60),
    alt_city varchar(30), alt_state char(2), alt_zip varchar(10), alt_phone varchar(20), alt_fax varchar(20),
    alt_dlnum varchar(20), alt_email varchar(60), alt_primary bit);
CREATE TABLE prolocks (arcust_id int, ComputerID varchar(40), program_type varchar(10), prolocknum int, Authorized bit,
    fileserver bit, computername varchar(40));
