-- Database tcma for DLLAccessRight: (re)creates every table that its SQL uses, with the six password settings
-- (all off, length 8) and one starting group and user. Flags are INT 0/1. Login fields hold TO_BASE64(AES_ENCRYPT(text, key)).
DROP DATABASE IF EXISTS tcma;
CREATE DATABASE tcma CHARACTER SET utf8mb4;
USE tcma;

CREATE TABLE staffGroup (
  staffGrp_id VARCHAR(20) NOT NULL PRIMARY KEY,
  staffGrp_name_tc VARCHAR(100), staffGrp_name_sc VARCHAR(100), staffGrp_name_en VARCHAR(100),
  staffGrp_cmp INT NOT NULL DEFAULT 0,
  staffGrp_status INT NOT NULL DEFAULT 1,
  staffGrp_auth TEXT,
  staffGrp_create_by VARCHAR(50), staffGrp_create_date DATETIME,
  staffGrp_update_by VARCHAR(50), staffGrp_update_date DATETIME
);

CREATE TABLE accessRight (
  staffGrp_id VARCHAR(20) NOT NULL,
  accessRight_item_id INT NOT NULL,
  accessRight_status INT NOT NULL DEFAULT 0,
  accessRight_create_by VARCHAR(50), accessRight_create_date DATETIME,
  accessRight_update_by VARCHAR(50), accessRight_update_date DATETIME,
  PRIMARY KEY (staffGrp_id, accessRight_item_id)
);

CREATE TABLE staff (
  staff_id VARCHAR(20) NOT NULL PRIMARY KEY,
  staffGrp_id VARCHAR(20),
  staff_login_name VARCHAR(255), staff_login_pw VARCHAR(255),
  staff_name_tc VARCHAR(100), staff_name_sc VARCHAR(100), staff_name_en VARCHAR(100),
  staff_cmp_code VARCHAR(20),
  staff_quest VARCHAR(255), staff_answer VARCHAR(255),
  staff_status INT NOT NULL DEFAULT 1,
  staff_create_by VARCHAR(50), staff_create_date DATETIME,
  staff_update_by VARCHAR(50), staff_update_date DATETIME
);

CREATE TABLE cmp_order (
  staff_id VARCHAR(20) NOT NULL, location_id VARCHAR(20) NOT NULL, order_no INT NOT NULL,
  create_by VARCHAR(50), create_date DATETIME, update_by VARCHAR(50), update_date DATETIME,
  PRIMARY KEY (staff_id, location_id)
);

CREATE TABLE cmp_schedule (
  staff_id VARCHAR(20) NOT NULL PRIMARY KEY,
  create_by VARCHAR(50), create_date DATETIME
);

CREATE TABLE cmp_personal (
  staff_id VARCHAR(20) NOT NULL, location_id VARCHAR(20) NOT NULL,
  setting_name VARCHAR(50) NOT NULL, setting_value VARCHAR(100),
  create_by VARCHAR(50), create_date DATETIME,
  PRIMARY KEY (staff_id, location_id, setting_name)
);

CREATE TABLE room (room_id VARCHAR(20) NOT NULL PRIMARY KEY, room_name VARCHAR(100));

CREATE TABLE Branch_info (id INT NOT NULL PRIMARY KEY, name VARCHAR(100));

CREATE TABLE general_setting (genSet_name VARCHAR(50) NOT NULL PRIMARY KEY, genSet_val VARCHAR(50));

INSERT INTO general_setting (genSet_name, genSet_val) VALUES
  ('set_upper', '0'), ('set_lower', '0'), ('set_num', '0'), ('set_special', '0'), ('set_len', '0'), ('set_len_val', '8');

-- The first group and user; the user's login is set on the user screen (bSaveUser).
INSERT INTO staffGroup (staffGrp_id, staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en, staffGrp_create_by, staffGrp_create_date)
  VALUES ('HQ-001', '系統管理員', '系统管理员', 'Administrator', 'system', NOW());
INSERT INTO staff (staff_id, staffGrp_id, staff_login_name, staff_login_pw, staff_name_tc, staff_name_sc, staff_name_en, staff_create_by, staff_create_date)
  VALUES ('HQ-001', 'HQ-001', '', '', '管理員', '管理员', 'Administrator', 'system', NOW());
