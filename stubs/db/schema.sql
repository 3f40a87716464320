-- Stand-in for the host's database (SQL Server, not on these machines), on PostgreSQL: the tables and
-- the view that the handler's SQL and the package read, with just the columns they read.
CREATE TABLE dt_facility (facility_id integer PRIMARY KEY, facility_code text, coord_type_code text);
CREATE TABLE dt_location (facility_id integer, sys_loc_code text);
CREATE VIEW vw_location AS SELECT * FROM dt_location;
CREATE TABLE dt_well (facility_id integer, sys_loc_code text, top_casing_elev numeric);
CREATE TABLE dt_sample (facility_id integer, sample_id integer, sys_sample_code text, sample_date timestamp, sys_loc_code text);
CREATE TABLE dt_lithology (facility_id integer, sys_loc_code text, start_depth numeric, end_depth numeric, material_type text);
CREATE TABLE dt_task (facility_id integer, task_code text, parent_task_code text);
CREATE TABLE dt_planned_sample (facility_id integer, sample_id integer, task_code text, sys_sample_code text, parent_sample_code text,
  sample_name text, matrix_code text, sample_type_code text, sample_source text, sample_date timestamp, sys_loc_code text,
  sampler text, sampling_company_code text);
CREATE TABLE dt_planned_test (facility_id integer, sample_id integer, contract_method_id integer, mth_anl_group_code text);
CREATE TABLE dt_sample_plan_contract_method (contract_method_id integer, analytic_method text, preservative text, contractor_code text);
CREATE TABLE rt_mth_anl_group (method_analyte_group_code text, group_type text);
CREATE TABLE rt_mth_anl_group_member (method_analyte_group_code text, cas_rn text);
CREATE TABLE rt_analyte (cas_rn text, chemical_name text);
CREATE TABLE rt_remap_detail (remap_code text, external_field text, external_value text, internal_value text, status_flag text);
CREATE TABLE st_config (config_section text, config_key text, object_type text, object_value text, string_value text);
CREATE TABLE rt_company (company_code text, company_type text);
CREATE TABLE rt_sample_type (sample_type_code text PRIMARY KEY, sample_type_class text, needs_parent_sample text);
CREATE TABLE rt_qualifier (qualifier text PRIMARY KEY);
