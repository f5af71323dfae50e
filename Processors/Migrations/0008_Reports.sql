-- Reports: report definitions, business registrations, pistol licences, birth and death records.
CREATE TABLE IF NOT EXISTS report_definitions (report_definition_id serial PRIMARY KEY);
ALTER TABLE report_definitions ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS report_type integer, ADD COLUMN IF NOT EXISTS layout_data text,
    ADD COLUMN IF NOT EXISTS parent_report_definition_id integer;
CREATE TABLE business_registrations (business_registration_id serial PRIMARY KEY, document_id integer, business_name text NOT NULL,
    owner_name text, address text, expiration_date timestamp);
CREATE TABLE concealed_pistol_licenses (cpl_id serial PRIMARY KEY, license_number text NOT NULL, first_name text, last_name text,
    address text, expiration_date timestamp);
CREATE TABLE marital_status_types (marital_status_type_id serial PRIMARY KEY, name text NOT NULL);
INSERT INTO marital_status_types (name) VALUES ('Never Married'), ('Married'), ('Widowed'), ('Divorced'), ('Unknown');
-- record_type: 1 birth, 2 death.
CREATE TABLE birth_death_records (birth_death_record_id serial PRIMARY KEY, record_type integer NOT NULL, document_number text NOT NULL,
    last_name text, first_name text, event_date timestamp, place text, sex text, age integer,
    marital_status_type_id integer REFERENCES marital_status_types, spouse_name text, cause text);
ALTER TABLE parties ADD COLUMN IF NOT EXISTS address text;
-- The auto-index item a legal came from.
ALTER TABLE legals ADD COLUMN IF NOT EXISTS auto_index_item_id integer;
