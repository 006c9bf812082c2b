-- Stand-in for the host's database: only the tables, columns, sequence and view that the
-- handlers' SQL reads. Loaded in sql_mode ORACLE.
CREATE OR REPLACE TABLE dt_facility (
  facility_id INT PRIMARY KEY,
  facility_code VARCHAR(40),
  facility_name VARCHAR(100)
);
CREATE OR REPLACE TABLE dt_sample (
  facility_id INT,
  sample_id INT PRIMARY KEY,
  sys_sample_code VARCHAR(40)
);
CREATE OR REPLACE TABLE dt_location (
  facility_id INT,
  sys_loc_code VARCHAR(40),
  si_report_no VARCHAR(40),
  si_report_bh_no VARCHAR(40)
);
CREATE OR REPLACE SEQUENCE BOREHOLE_SEQUENCE START WITH 1000;
