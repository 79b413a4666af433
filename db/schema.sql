-- Tables of the consultation library (see README). Encrypted columns hold AES_ENCRYPT(value, key).
CREATE TABLE IF NOT EXISTS patient (
  pat_id VARCHAR(20) PRIMARY KEY, pat_name VARBINARY(255), pat_g6pd TINYINT(1) NOT NULL DEFAULT 0,
  pat_pregnant TINYINT(1) NOT NULL DEFAULT 0, pat_preg_count INT NOT NULL DEFAULT 0, pat_history TEXT,
  pat_blood VARCHAR(10), update_by VARCHAR(100), update_dt DATETIME);
CREATE TABLE IF NOT EXISTS pregnant (
  preg_id INT AUTO_INCREMENT PRIMARY KEY, pat_id VARCHAR(20) NOT NULL, preg_last_period DATE, preg_end_dt DATE,
  create_by VARCHAR(100), create_dt DATETIME, update_by VARCHAR(100), update_dt DATETIME);
CREATE TABLE IF NOT EXISTS patAllergy (
  patAllergy_id INT AUTO_INCREMENT PRIMARY KEY, pat_id VARCHAR(20) NOT NULL, patAllergy_herb VARCHAR(100),
  create_by VARCHAR(100), create_dt DATETIME);
CREATE TABLE IF NOT EXISTS patient_status (
  patStat_id INT AUTO_INCREMENT PRIMARY KEY, pat_id VARCHAR(20) NOT NULL, patStat_create_dt DATETIME,
  patStat_tall DECIMAL(6,1), patStat_weight DECIMAL(6,1), patStat_upper_blood_pressure DECIMAL(6,1),
  patStat_lower_blood_pressure DECIMAL(6,1), patStat_breath INT, patStat_pulsation INT,
  create_by VARCHAR(100), create_dt DATETIME, update_by VARCHAR(100), update_dt DATETIME);
CREATE TABLE IF NOT EXISTS consultation (
  consult_id VARCHAR(20) PRIMARY KEY, reg_id VARCHAR(20), pat_id VARCHAR(20), staff_id VARCHAR(20),
  staff_name VARCHAR(100), cmp_code VARCHAR(20), consult_dt DATETIME, consult_redispense_staff VARCHAR(100),
  consult_redispense_staff_id VARCHAR(20), consult_arrival_remark BLOB, consult_sick_leave_remark BLOB,
  consult_preg_remark BLOB, consult_app_reg_id VARCHAR(20), consult_app_dt DATETIME,
  consult_void TINYINT(1) NOT NULL DEFAULT 0, consult_void_by VARCHAR(100), consult_void_reason VARCHAR(255),
  consult_void_dt DATETIME, create_by VARCHAR(100), create_dt DATETIME, update_by VARCHAR(100), update_dt DATETIME,
  KEY (reg_id));
CREATE TABLE IF NOT EXISTS diagnosis (
  diag_id INT AUTO_INCREMENT PRIMARY KEY, consult_id VARCHAR(20) NOT NULL, diag_type VARCHAR(5),
  diag_content BLOB, create_by VARCHAR(100), create_dt DATETIME, KEY (consult_id));
CREATE TABLE IF NOT EXISTS massage (
  massage_id INT AUTO_INCREMENT PRIMARY KEY, consult_id VARCHAR(20) NOT NULL, reg_id VARCHAR(20),
  massage_staff_tc VARCHAR(100), massage_staff_sc VARCHAR(100), massage_staff_en VARCHAR(100),
  massage_content TEXT, massage_remark TEXT, create_by VARCHAR(100), create_dt DATETIME, KEY (consult_id));
CREATE TABLE IF NOT EXISTS registration (
  reg_id VARCHAR(20) PRIMARY KEY, pat_id VARCHAR(20), staff_id VARCHAR(20), reg_cmp_name_tc VARCHAR(100),
  reg_cmp_name_sc VARCHAR(100), reg_cmp_name_en VARCHAR(100), reg_cmp_code VARCHAR(20), reg_start_time DATETIME,
  reg_end_time DATETIME, reg_status VARCHAR(5), reg_active VARCHAR(5), reg_location_id VARCHAR(20),
  room_id VARCHAR(20), create_by VARCHAR(100), create_by_sc VARCHAR(100), create_by_en VARCHAR(100),
  create_dt DATETIME, update_by VARCHAR(100), update_dt DATETIME);
CREATE TABLE IF NOT EXISTS payment (
  pay_id VARCHAR(20) PRIMARY KEY, create_by VARCHAR(100), create_dt DATETIME);
CREATE TABLE IF NOT EXISTS prescription (
  consult_id VARCHAR(20), create_by VARCHAR(100), create_dt DATETIME, KEY (consult_id));
CREATE TABLE IF NOT EXISTS acupuncture (
  consult_id VARCHAR(20), create_by VARCHAR(100), create_dt DATETIME, KEY (consult_id));
CREATE TABLE IF NOT EXISTS consult_image (
  consult_id VARCHAR(20), create_by VARCHAR(100), create_dt DATETIME, KEY (consult_id));
CREATE TABLE IF NOT EXISTS cmp_common_words (
  cmpWord_id INT AUTO_INCREMENT PRIMARY KEY, staff_id VARCHAR(20) NOT NULL, cmpWord_type VARCHAR(5),
  cmpWord_content TEXT, cmpWord_count INT NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS delimiter (delimiter_word VARCHAR(10) NOT NULL);
CREATE TABLE IF NOT EXISTS general_setting (genSet_name VARCHAR(50) PRIMARY KEY, genSet_val TEXT);
CREATE TABLE IF NOT EXISTS personal_setting (
  staff_id VARCHAR(20) NOT NULL, perSet_name VARCHAR(50) NOT NULL, perSet_val TEXT, PRIMARY KEY (staff_id, perSet_name));
CREATE TABLE IF NOT EXISTS herb_brand (
  brand_id VARCHAR(20) PRIMARY KEY, brand_name_tc VARCHAR(100), brand_name_sc VARCHAR(100), brand_name_en VARCHAR(100));
CREATE TABLE IF NOT EXISTS staff (
  staff_id VARCHAR(20) PRIMARY KEY, cmp_name_tc VARCHAR(100), cmp_name_sc VARCHAR(100), cmp_name_en VARCHAR(100),
  cmp_code VARCHAR(20));

INSERT IGNORE INTO general_setting (genSet_name, genSet_val) VALUES ('consult_field', 'A;B;C;D;E;F;G;H;I;3'), ('pay_disp', '0');
