-- Schema of the tcma database. Loading it drops and recreates every table.
SET NAMES utf8mb4;

DROP TABLE IF EXISTS registration, herb, current_stock, prescription, prescription_detail,
  dispense, dispense_detail, stock_adjust, stock_adjust_detail, pres_method, cmp_item_freq,
  herb_combination, function_info, herb_rule, herb_mix_rule, listed_herb, pres_reason, primary_key;

CREATE TABLE registration (
  reg_id VARCHAR(30) PRIMARY KEY,
  location_id VARCHAR(30),
  reg_start_time DATETIME
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE herb (
  herb_id VARCHAR(30) PRIMARY KEY,
  herb_name_tc VARCHAR(100), herb_name_sc VARCHAR(100), herb_name_en_lt VARCHAR(100), herb_name_en_py VARCHAR(100),
  herb_brand_tc VARCHAR(100), herb_brand_sc VARCHAR(100), herb_brand_en VARCHAR(100), herb_brand_long VARCHAR(200),
  herb_pres_unit_tc VARCHAR(20), herb_pres_unit_sc VARCHAR(20), herb_pres_unit_en VARCHAR(20),
  herb_type INT NOT NULL DEFAULT 0,
  herb_ratio DOUBLE NOT NULL DEFAULT 1,
  herb_safe_val DOUBLE NOT NULL DEFAULT 0,
  herb_min_stk DOUBLE NOT NULL DEFAULT 0,
  allergy_id VARCHAR(30),
  herb_active INT NOT NULL DEFAULT 1
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE current_stock (
  herb_id VARCHAR(30),
  location_id VARCHAR(30),
  currentStk_herb_stk DOUBLE NOT NULL DEFAULT 0
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE prescription (
  pres_id VARCHAR(40) PRIMARY KEY,
  consult_id VARCHAR(30), pat_id VARCHAR(30), reg_id VARCHAR(30),
  staff_name_tc VARCHAR(100), staff_name_sc VARCHAR(100), staff_name_en VARCHAR(100), pres_staff_name VARCHAR(100),
  cmp_code VARCHAR(30),
  pres_dispense INT, pres_use INT,
  pres_day INT, pres_time INT, pres_pack INT,
  pres_pack_unit_tc VARCHAR(20), pres_pack_unit_sc VARCHAR(20), pres_pack_unit_en VARCHAR(20),
  pres_usage VARCHAR(200), pres_caution VARCHAR(200), pres_remark VARCHAR(200),
  disp_at_site INT,
  pres_from_redispense INT NOT NULL DEFAULT 0,
  create_by VARCHAR(100), create_dt DATETIME
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE prescription_detail (
  pres_id VARCHAR(40), herb_id VARCHAR(30),
  consult_id VARCHAR(30), pat_id VARCHAR(30), reg_id VARCHAR(30), staff_name VARCHAR(100), cmp_code VARCHAR(30),
  presDtl_name_tc VARCHAR(100), presDtl_name_sc VARCHAR(100), presDtl_name_en_lt VARCHAR(100), presDtl_name_en_py VARCHAR(100),
  presDtl_brand_tc VARCHAR(100), presDtl_brand_sc VARCHAR(100), presDtl_brand_en VARCHAR(100),
  presDtl_combo VARCHAR(20),
  presDtl_qty DOUBLE,
  presDtl_unit_tc VARCHAR(20), presDtl_unit_sc VARCHAR(20), presDtl_unit_en VARCHAR(20),
  presDtl_ratio DOUBLE, presDtl_weight DOUBLE, presDtl_disp_cost DOUBLE, presDtl_exp_day_cost DOUBLE,
  presDtl_remark VARCHAR(200), presDtl_order INT, presDtl_dispense INT,
  presDtl_exp_max_unit DOUBLE, presDtl_exp_unit_cost DOUBLE, presDtl_exp_cost DOUBLE,
  create_by VARCHAR(100), create_dt DATETIME
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE dispense (
  dispense_id VARCHAR(40), dispense_no INT,
  consult_id VARCHAR(30), pres_id VARCHAR(40), reg_id VARCHAR(30), pat_id VARCHAR(30),
  regStatus_id INT,
  dispense_staff_tc VARCHAR(100), dispense_staff_sc VARCHAR(100), dispense_staff_en VARCHAR(100),
  dispense_total_pack DOUBLE, dispense_use INT,
  dispense_no_of_day INT, dispense_no_of_time INT, dispense_no_of_pack INT,
  dispense_pack_unit_tc VARCHAR(20), dispense_pack_unit_sc VARCHAR(20), dispense_pack_unit_en VARCHAR(20),
  dispense_usage VARCHAR(200), dispense_caution VARCHAR(200), dispense_remark VARCHAR(200),
  disp_at_site INT,
  staff_name VARCHAR(100), cmp_code VARCHAR(30), create_by VARCHAR(100), create_dt DATETIME,
  PRIMARY KEY (dispense_id, dispense_no)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE dispense_detail (
  dispense_id VARCHAR(40), dispense_no INT, herb_id VARCHAR(30), location_id VARCHAR(30),
  dispenseDtl_name_tc VARCHAR(100), dispenseDtl_name_sc VARCHAR(100), dispenseDtl_name_en_lt VARCHAR(100), dispenseDtl_name_en_py VARCHAR(100),
  dispenseDtl_brand_tc VARCHAR(100), dispenseDtl_brand_sc VARCHAR(100), dispenseDtl_brand_en VARCHAR(100),
  dispenseDtl_combo INT,
  dispenseDtl_pres_qty DOUBLE, dispenseDtl_dispense_qty DOUBLE NOT NULL DEFAULT 0,
  dispenseDtl_unit_tc VARCHAR(20), dispenseDtl_unit_sc VARCHAR(20), dispenseDtl_unit_en VARCHAR(20),
  dispenseDtl_status_tc VARCHAR(20), dispenseDtl_status_sc VARCHAR(20), dispenseDtl_status_en VARCHAR(20),
  dispenseDtl_remark VARCHAR(200),
  staff_name VARCHAR(100), cmp_code VARCHAR(30), create_by VARCHAR(100), create_dt DATETIME
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE stock_adjust (
  stkAdj_id VARCHAR(30) PRIMARY KEY,
  location_id VARCHAR(30), stkAdj_remark VARCHAR(200),
  staff_id VARCHAR(30), staff_name_tc VARCHAR(100), staff_name_sc VARCHAR(100), staff_name_en VARCHAR(100),
  create_dt DATETIME
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE stock_adjust_detail (
  stkAdj_id VARCHAR(30), herb_id VARCHAR(30), stkAdjDtl_qty DOUBLE,
  create_by VARCHAR(100)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE pres_method (
  presMethod_id INT PRIMARY KEY, presMethod_order INT,
  presMethod_name_tc VARCHAR(100), presMethod_name_sc VARCHAR(100), presMethod_name_en VARCHAR(100)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE cmp_item_freq (
  staff_id VARCHAR(30), herb_id VARCHAR(30), freq_count INT NOT NULL DEFAULT 0,
  PRIMARY KEY (staff_id, herb_id)
) DEFAULT CHARSET = utf8mb4;

-- The herbs (herb_id) that make up the combination item combo_herb_id, and the combination's type.
CREATE TABLE herb_combination (
  combo_herb_id VARCHAR(30), herb_id VARCHAR(30), combo_type INT NOT NULL DEFAULT 0
) DEFAULT CHARSET = utf8mb4;

-- The clinic's settings: packing machine on (1), grams per machine pack, packs per batch and the
-- dispensing unit (0 as written, 1 gram, 2 qian).
CREATE TABLE function_info (
  func_mechine INT, func_mechine_gram INT, func_mechine_pack INT, func_disp_unit INT
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE herb_rule (
  allergy_id VARCHAR(30) PRIMARY KEY,
  allergy_name_tc VARCHAR(100), allergy_name_sc VARCHAR(100), allergy_name_en VARCHAR(100)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE herb_mix_rule (
  herb_id VARCHAR(30), mix_herb_id VARCHAR(30)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE listed_herb (
  herb_id VARCHAR(30) PRIMARY KEY
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE pres_reason (
  consult_id VARCHAR(30), presReason_id VARCHAR(30), presReason_desc VARCHAR(200),
  staff_name VARCHAR(100), cmp_code VARCHAR(30), create_by VARCHAR(100), create_dt DATETIME,
  PRIMARY KEY (consult_id, presReason_id)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE primary_key (
  key_name VARCHAR(30) PRIMARY KEY, key_value INT NOT NULL DEFAULT 1
) DEFAULT CHARSET = utf8mb4;

INSERT INTO primary_key (key_name, key_value) VALUES ('stkAdj_id', 1);
