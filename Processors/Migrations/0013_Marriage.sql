-- Marriage licences, their lookups and per-state fields; the record sync queue; the iDoc export history.
CREATE TABLE marriage_genders (marriage_gender_id serial PRIMARY KEY, description text NOT NULL);
CREATE TABLE marriage_races (marriage_race_id serial PRIMARY KEY, description text NOT NULL, export_value integer, active boolean NOT NULL);
CREATE TABLE marriage_end_reasons (marriage_end_reason_id serial PRIMARY KEY, description text NOT NULL);
CREATE TABLE marriage_states (marriage_state_id integer PRIMARY KEY, abbreviation text NOT NULL, description text NOT NULL);
CREATE TABLE marriage_state_fields (marriage_state_field_id serial PRIMARY KEY, marriage_state integer NOT NULL REFERENCES marriage_states,
    field_name text NOT NULL, field_type integer NOT NULL, is_required boolean NOT NULL, is_visible boolean NOT NULL);
CREATE TABLE marriage_licenses (marriage_license_id serial PRIMARY KEY, license_number text NOT NULL, master_control_number text);
CREATE TABLE record_sync_queues (record_sync_queue_id serial PRIMARY KEY, county_key text NOT NULL, record_type integer NOT NULL,
    record_id integer NOT NULL, is_checked boolean NOT NULL DEFAULT false, message text);
CREATE TABLE i_doc_sync_histories (i_doc_sync_history_id serial PRIMARY KEY, county_key text, customer_id integer, sync_date timestamp NOT NULL);

CREATE TABLE IF NOT EXISTS documents (document_id serial PRIMARY KEY);
ALTER TABLE documents ADD COLUMN IF NOT EXISTS document_number text, ADD COLUMN IF NOT EXISTS record_date timestamp,
    ADD COLUMN IF NOT EXISTS last_modified_date timestamp;
CREATE TABLE IF NOT EXISTS parties (party_id serial PRIMARY KEY);
ALTER TABLE parties ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS party_type integer,
    ADD COLUMN IF NOT EXISTS last_name text, ADD COLUMN IF NOT EXISTS first_name text, ADD COLUMN IF NOT EXISTS middle_name text;
CREATE TABLE IF NOT EXISTS legals (legal_id serial PRIMARY KEY);
ALTER TABLE legals ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS lot text, ADD COLUMN IF NOT EXISTS block text,
    ADD COLUMN IF NOT EXISTS section text, ADD COLUMN IF NOT EXISTS township text, ADD COLUMN IF NOT EXISTS range text;
CREATE TABLE IF NOT EXISTS images (image_id serial PRIMARY KEY);
ALTER TABLE images ADD COLUMN IF NOT EXISTS document_id integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS page_number integer NOT NULL DEFAULT 0, ADD COLUMN IF NOT EXISTS relative_path text,
    ADD COLUMN IF NOT EXISTS file_name text;

INSERT INTO marriage_genders (description) VALUES ('Male'), ('Female'), ('Other');
INSERT INTO marriage_races (description, export_value, active) VALUES ('White', 1, true), ('Black', 2, true),
    ('American Indian', 3, true), ('Asian', 4, true), ('Other', 8, true), ('Unknown', NULL, true), ('Oriental', 4, false);
INSERT INTO marriage_end_reasons (description) VALUES ('Death'), ('Divorce'), ('Annulment');
INSERT INTO marriage_states VALUES (1, 'MI', 'Michigan'), (2, 'IN', 'Indiana'), (3, 'OH', 'Ohio');
-- The same fields for each state; the office sets which are required or shown.
INSERT INTO marriage_state_fields (marriage_state, field_name, field_type, is_required, is_visible)
SELECT marriage_state_id, f.* FROM marriage_states CROSS JOIN (VALUES ('LicenseNumber', 0, true, true), ('ApplicationDate', 1, true, true),
    ('Party1BirthDate', 1, true, true), ('Party1Race', 3, false, true), ('Party2PreviousMarriages', 2, false, false)) AS f;
