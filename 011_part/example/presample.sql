-- The planned samples of task T1 at facility F11, for 011's pre-sampling EDD (--presample T1 field|lab).
INSERT INTO dt_facility (facility_id, facility_code, facility_name, coord_type_code) VALUES (11, 'F11', 'Example facility F11', 'LAT LONG');
INSERT INTO dt_task (facility_id, task_code, task_desc) VALUES (11, 'T1', 'Quarterly groundwater');
INSERT INTO dt_location (facility_id, sys_loc_code, loc_type) VALUES (11, 'MW1', 'MW');
INSERT INTO dt_well (facility_id, sys_loc_code, top_casing_elev) VALUES (11, 'MW1', 101.5);
INSERT INTO dt_planned_sample (facility_id, sample_id, sys_sample_code, sample_name, matrix_code, sample_type_code, sample_source, sample_date, sys_loc_code, sampler, sampling_company_code, task_code)
  VALUES (11, 1, 'MW1-T1', 'MW1 quarterly', 'WG', 'N', 'Field', '2012-01-10 14:30:00', 'MW1', 'JS', 'ACME', 'T1');
INSERT INTO dt_sample_plan_contract_method (contract_method_id, analytic_method, preservative, contractor_code) VALUES (11, 'SW8260', 'HCL', 'LAB1'), (12, 'FIELD', 'NONE', 'ACME');
INSERT INTO dt_planned_test (facility_id, sample_id, contract_method_id, mth_anl_group_code) VALUES (11, 1, 11, 'VOC'), (11, 1, 12, 'FIELDPARAMS');
INSERT INTO rt_mth_anl_group (method_analyte_group_code, group_type) VALUES ('VOC', 'lab'), ('FIELDPARAMS', 'field');
INSERT INTO rt_mth_anl_group_member (method_analyte_group_code, cas_rn) VALUES ('VOC', '71-43-2'), ('FIELDPARAMS', 'PH'), ('FIELDPARAMS', 'TEMP');
INSERT INTO rt_analyte (cas_rn, chemical_name) VALUES ('71-43-2', 'Benzene'), ('PH', 'pH'), ('TEMP', 'Temperature');
