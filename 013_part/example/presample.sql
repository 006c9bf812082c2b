-- The planned samples of task T1 at facility F13, for 013's pre-sampling EDD (--presample T1 field|lab).
INSERT INTO dt_facility (facility_id, facility_code, facility_name, coord_type_code) VALUES (13, 'F13', 'Example facility F13', 'OSGB');
INSERT INTO dt_task (facility_id, task_code, task_desc) VALUES (13, 'T1', 'Soil investigation');
INSERT INTO dt_location (facility_id, sys_loc_code, loc_type, x_coord, y_coord) VALUES (13, 'BH1', 'BH', 530000, 180000);
INSERT INTO dt_lithology (facility_id, sys_loc_code, start_depth, end_depth, material) VALUES (13, 'BH1', 0, 2, 'CL'), (13, 'BH1', 2, 5, 'SA');
INSERT INTO dt_planned_sample (facility_id, sample_id, sys_sample_code, sample_name, matrix_code, sample_type_code, sample_source, sample_date, sys_loc_code, sampler, sampling_company_code, task_code)
  VALUES (13, 1, 'BH1-1', 'BH1 0-1m', 'SO', 'N', 'Field', '2012-01-10 14:30:00', 'BH1', 'JS', 'ACME', 'T1');
INSERT INTO dt_sample_plan_contract_method (contract_method_id, analytic_method, preservative, contractor_code) VALUES (13, 'ICP', 'HNO3', 'LAB1');
INSERT INTO dt_planned_test (facility_id, sample_id, contract_method_id, mth_anl_group_code) VALUES (13, 1, 13, 'METALS');
INSERT INTO rt_mth_anl_group_member (method_analyte_group_code, cas_rn) VALUES ('METALS', '7440-43-9'), ('METALS', '7439-92-1');
INSERT INTO rt_analyte (cas_rn, chemical_name) VALUES ('7440-43-9', 'Cadmium'), ('7439-92-1', 'Lead');
