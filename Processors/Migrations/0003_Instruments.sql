-- Instrument types and workflow.
CREATE TABLE IF NOT EXISTS instruments (instrument_id serial PRIMARY KEY);
ALTER TABLE instruments ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS code text,
    ADD COLUMN IF NOT EXISTS active boolean NOT NULL DEFAULT true, ADD COLUMN IF NOT EXISTS is_document_type boolean NOT NULL DEFAULT true,
    ADD COLUMN IF NOT EXISTS show_main_tab boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS show_notes_tab boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS show_fee_tab boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS show_relating_tab boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS show_legals_tab boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS show_extended_tab boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS show_assessor_tab boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS show_collateral_tab boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS book_type_id integer, ADD COLUMN IF NOT EXISTS use_auto_book boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS workflow_schema_id integer, ADD COLUMN IF NOT EXISTS e_recording_workflow_schema_id integer,
    ADD COLUMN IF NOT EXISTS custom_field_group_id integer;
-- Shared tables these jobs use that 0002 and 0004 don't make.
CREATE TABLE IF NOT EXISTS department_instruments (department_instrument_id serial PRIMARY KEY);
ALTER TABLE department_instruments ADD COLUMN IF NOT EXISTS department_id integer,
    ADD COLUMN IF NOT EXISTS instrument_id integer, ADD COLUMN IF NOT EXISTS fee_structure_id integer;

CREATE TABLE instrument_groups (instrument_group_id serial PRIMARY KEY, name text NOT NULL);
CREATE TABLE instrument_group_instruments (instrument_group_id integer REFERENCES instrument_groups ON DELETE CASCADE,
    instrument_id integer, PRIMARY KEY (instrument_group_id, instrument_id));
CREATE TABLE instrument_forms (instrument_form_id serial PRIMARY KEY, instrument_id integer NOT NULL, report_type integer NOT NULL,
    report_definition_id integer NOT NULL);
CREATE TABLE workflow_schemas (workflow_schema_id serial PRIMARY KEY, name text NOT NULL, workflow_task_type integer NOT NULL);
CREATE TABLE workflow_tasks (workflow_task_id serial PRIMARY KEY, workflow_schema_id integer NOT NULL REFERENCES workflow_schemas,
    name text NOT NULL, sequence integer NOT NULL);
CREATE TABLE workflow_task_users (workflow_task_id integer REFERENCES workflow_tasks, user_id integer, PRIMARY KEY (workflow_task_id, user_id));
CREATE TABLE workflow_task_options (workflow_task_id integer REFERENCES workflow_tasks, option_key text, option_value text,
    PRIMARY KEY (workflow_task_id, option_key));
CREATE TABLE document_workflow_states (document_id integer PRIMARY KEY, workflow_task_id integer NOT NULL REFERENCES workflow_tasks,
    entered_on timestamp NOT NULL DEFAULT localtimestamp);
CREATE TABLE auto_index_confidences (auto_index_confidence_id serial PRIMARY KEY, field_name text NOT NULL, confidence integer NOT NULL);
INSERT INTO auto_index_confidences (field_name, confidence) VALUES
    ('Grantor', 90), ('Grantee', 90), ('Instrument Date', 85), ('Consideration', 85), ('Legal Description', 80);
