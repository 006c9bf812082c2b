-- Stand-in for the host's database: only the tables, columns, sequence and views that the
-- handlers' SQL reads (001, 010, 011, 013). Loaded in sql_mode ORACLE; only what is missing is created,
-- so loading it again keeps the rows.
CREATE TABLE IF NOT EXISTS dt_facility (
  facility_id INT PRIMARY KEY, facility_code VARCHAR(40), facility_name VARCHAR(100),
  prp_agency VARCHAR(40), data_provider VARCHAR(40), facility_type VARCHAR(40), program_code VARCHAR(40),
  address_1 VARCHAR(100), address_2 VARCHAR(100), city VARCHAR(40), county VARCHAR(40), state VARCHAR(40),
  country VARCHAR(40), postal_code VARCHAR(20), coord_type_code VARCHAR(40), phone_number VARCHAR(40),
  alt_phone_number VARCHAR(40), fax_number VARCHAR(40), email_address VARCHAR(100), remark VARCHAR(255),
  client VARCHAR(40), identifier VARCHAR(40), sys_region_code VARCHAR(40), project_manager VARCHAR(40),
  coord_unit VARCHAR(20), elev_unit VARCHAR(20),
  x_min DOUBLE, x_max DOUBLE, y_min DOUBLE, y_max DOUBLE
);
CREATE TABLE IF NOT EXISTS dt_sample (
  facility_id INT, sample_id INT PRIMARY KEY, sys_sample_code VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS dt_location (
  facility_id INT, sys_loc_code VARCHAR(40), si_report_no VARCHAR(40), si_report_bh_no VARCHAR(40),
  loc_type VARCHAR(20), x_coord DOUBLE, y_coord DOUBLE
);
CREATE OR REPLACE VIEW vw_location AS SELECT * FROM dt_location;
CREATE TABLE IF NOT EXISTS dt_well (
  facility_id INT, sys_loc_code VARCHAR(40), top_casing_elev DOUBLE
);
CREATE TABLE IF NOT EXISTS dt_lithology (
  facility_id INT, sys_loc_code VARCHAR(40), start_depth DOUBLE, end_depth DOUBLE, material VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS dt_task (
  facility_id INT, task_code VARCHAR(40), task_desc VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS dt_planned_sample (
  facility_id INT, sample_id INT, sys_sample_code VARCHAR(40), parent_sample_code VARCHAR(40),
  sample_name VARCHAR(40), matrix_code VARCHAR(10), sample_type_code VARCHAR(10), sample_source VARCHAR(10),
  sample_date DATETIME, sys_loc_code VARCHAR(40), sampler VARCHAR(40), sampling_company_code VARCHAR(40),
  task_code VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS dt_planned_test (
  facility_id INT, sample_id INT, contract_method_id INT, mth_anl_group_code VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS dt_sample_plan_contract_method (
  contract_method_id INT, analytic_method VARCHAR(40), preservative VARCHAR(40), contractor_code VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS rt_mth_anl_group (
  method_analyte_group_code VARCHAR(40), group_type VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS rt_mth_anl_group_member (
  method_analyte_group_code VARCHAR(40), cas_rn VARCHAR(40)
);
CREATE TABLE IF NOT EXISTS rt_analyte (
  cas_rn VARCHAR(40) PRIMARY KEY, chemical_name VARCHAR(100)
);
CREATE TABLE IF NOT EXISTS st_group_type (
  group_type VARCHAR(40), group_type_desc VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS st_config (
  config_section VARCHAR(100), config_key VARCHAR(100), object_type VARCHAR(40),
  object_value VARCHAR(100), string_value VARCHAR(255)
);
CREATE OR REPLACE VIEW user_tables AS
  SELECT UPPER(table_name) AS table_name FROM information_schema.tables WHERE table_schema = DATABASE();
CREATE SEQUENCE IF NOT EXISTS BOREHOLE_SEQUENCE START WITH 1000;
