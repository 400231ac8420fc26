-- The tcma database of the clinic system, in the plainest form that the dispensing library
-- (DLLDispense) runs on: the tables and columns that its SQL and its grids use, and the rows that
-- it reads by name or number. Load it as MariaDB's root: mariadb < db/tcma.sql
DROP DATABASE IF EXISTS tcma;
CREATE DATABASE tcma CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
CREATE USER IF NOT EXISTS 'tcma'@'localhost' IDENTIFIED BY 'tcma';
GRANT ALL PRIVILEGES ON tcma.* TO 'tcma'@'localhost';
USE tcma;

CREATE TABLE reg_status (
  regStatus_id INT PRIMARY KEY,
  regStatus_name_tc VARCHAR(50) NOT NULL,
  regStatus_name_sc VARCHAR(50) NOT NULL,
  regStatus_name_en VARCHAR(50) NOT NULL
);
INSERT INTO reg_status VALUES
  (5, '待付款', '待付款', 'Payment'),
  (7, '配藥', '配药', 'Dispense'),
  (8, '配藥中', '配药中', '(P) Dispense'),
  (9, '完成', '完成', 'Completed'),
  (10, '取消', '取消', 'Void'),
  (11, '待取藥', '待取药', 'Collect Medicine');

CREATE TABLE general_setting (
  genSet_name VARCHAR(50) PRIMARY KEY,
  genSet_val VARCHAR(255) NOT NULL
);
-- Below dispense_threshold grams a line takes the "less" method, else the "large" one; a method of
-- 0 takes its increase as a percentage of the prescribed quantity, any other adds it as it is.
INSERT INTO general_setting VALUES
  ('dispense_threshold', '10'),
  ('dispense_less_thre_method', '0'),
  ('dispense_large_thre_method', '0'),
  ('dispense_true_increase', '10'),
  ('dispense_false_increase', '5'),
  ('packing_machine_installed', '0'),
  ('dispense_notice', '請核對藥物名稱及數量'),
  ('pay_dispense', '0');

-- The layout of a delimited 2D code: its delimiter, its field count and each field's position.
CREATE TABLE dynamic_barcode (
  dynBar_name VARCHAR(50) PRIMARY KEY,
  dynBar_val VARCHAR(50) NOT NULL
);
INSERT INTO dynamic_barcode VALUES
  ('delimiter', ','), ('length', '5'), ('item_id', '0'), ('batch_no', '1'), ('expiry_date', '2'),
  ('expiry_date_format', 'yyyyMMdd'), ('weight', '3'), ('ratio', '4');

CREATE TABLE location (
  location_id INT PRIMARY KEY,
  location_name VARCHAR(100) NOT NULL
);

-- Names are stored as TO_BASE64(AES_ENCRYPT(name, key)).
CREATE TABLE patient (
  pat_id VARCHAR(20) PRIMARY KEY,
  pat_chi_name VARCHAR(255) NOT NULL DEFAULT '',
  pat_eng_name VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE registration (
  reg_id VARCHAR(20) PRIMARY KEY,
  pat_id VARCHAR(20) NOT NULL,
  reg_date DATE NOT NULL,
  regStatus_id INT NOT NULL,
  reg_disp_order INT NOT NULL DEFAULT 0,
  reg_update_by VARCHAR(50),
  reg_update_dt DATETIME
);

CREATE TABLE tmp_status (
  tmpStatus_id INT AUTO_INCREMENT PRIMARY KEY,
  reg_id VARCHAR(20) NOT NULL,
  regStatus_id INT NOT NULL
);

CREATE TABLE consultation (
  consult_id VARCHAR(20) PRIMARY KEY,
  reg_id VARCHAR(20) NOT NULL,
  consult_cmp_name VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE prescription (
  pres_id VARCHAR(20) PRIMARY KEY,
  consult_id VARCHAR(20) NOT NULL,
  pres_dispense TINYINT(1) NOT NULL DEFAULT 1,
  pres_redispense_times INT
);

CREATE TABLE herb (
  herb_id VARCHAR(20) PRIMARY KEY,
  herb_barcode VARCHAR(100) NOT NULL DEFAULT '',
  herb_chi_name VARCHAR(100) NOT NULL DEFAULT '',
  herb_eng_name VARCHAR(100) NOT NULL DEFAULT '',
  herb_stock DOUBLE NOT NULL DEFAULT 0
);

CREATE TABLE dispense (
  dispense_id VARCHAR(20) NOT NULL,
  dispense_no INT NOT NULL,
  reg_id VARCHAR(20) NOT NULL,
  pres_id VARCHAR(20) NOT NULL,
  regStatus_id INT NOT NULL,
  disp_at_site INT NOT NULL DEFAULT 1,
  location_id INT,
  dispense_staff VARCHAR(50),
  dispense_staff_id VARCHAR(20),
  dispense_staff_tc VARCHAR(50),
  dispense_staff_sc VARCHAR(50),
  dispense_staff_en VARCHAR(50),
  dispense_dt DATETIME,
  dispense_void_reason VARCHAR(255),
  dispense_void_by_tc VARCHAR(50),
  dispense_void_by_sc VARCHAR(50),
  dispense_void_by_en VARCHAR(50),
  dispense_update_by VARCHAR(50),
  PRIMARY KEY (dispense_id, dispense_no)
);

-- A line's status is the text that the screen shows: 未調配 / 未调配 / Pending until it is
-- dispensed, then 已調配 / 已调配 / Completed.
CREATE TABLE dispense_detail (
  dispense_id VARCHAR(20) NOT NULL,
  dispense_no INT NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  dispenseDtl_status VARCHAR(20) NOT NULL DEFAULT '未調配',
  dispenseDtl_brand VARCHAR(50) NOT NULL DEFAULT '',
  dispenseDtl_combo VARCHAR(20) NOT NULL DEFAULT '',
  dispenseDtl_each_pres_qty DOUBLE NOT NULL DEFAULT 0,
  dispenseDtl_pres_qty DOUBLE NOT NULL DEFAULT 0,
  dispenseDtl_dispense_qty DOUBLE NOT NULL DEFAULT 0,
  dispenseDtl_unit VARCHAR(10) NOT NULL DEFAULT 'g',
  dispenseDtl_batch_no VARCHAR(100),
  dispenseDtl_expiry_dt DATE,
  dispenseDtl_remark VARCHAR(255) NOT NULL DEFAULT '',
  dispenseDtl_barcode VARCHAR(255) NOT NULL DEFAULT '',
  dispenseDtl_void TINYINT(1) NOT NULL DEFAULT 0,
  dispenseDtl_void_by VARCHAR(50),
  dispenseDtl_update_by VARCHAR(50),
  PRIMARY KEY (dispense_id, dispense_no, herb_id)
);

-- One row for each code scanned for a line, its fields placed by the barcode layout.
CREATE TABLE dispense_history (
  dispHist_id INT AUTO_INCREMENT PRIMARY KEY,
  pat_id VARCHAR(20),
  reg_id VARCHAR(20) NOT NULL,
  dispense_id VARCHAR(20) NOT NULL,
  dispense_no INT NOT NULL,
  herb_id VARCHAR(20) NOT NULL,
  dispHist_barCode VARCHAR(255) NOT NULL,
  dispHist_item_id VARCHAR(30),
  dispHist_batch_no VARCHAR(100),
  dispHist_expiry_dt VARCHAR(20),
  dispHist_weight VARCHAR(20),
  dispHist_ratio VARCHAR(20),
  dispHist_staff VARCHAR(50),
  dispHist_dt DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);
