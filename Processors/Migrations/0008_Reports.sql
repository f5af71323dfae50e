-- Reports: report definitions, business registrations, pistol licences, birth and death records;
-- and the columns of other areas' tables that the reports read (documents, receipts, parties and
-- legals come from the scripts before this one).
CREATE TABLE IF NOT EXISTS report_definitions (report_definition_id serial PRIMARY KEY);
ALTER TABLE report_definitions ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS report_type integer,
    ADD COLUMN IF NOT EXISTS layout_data text, ADD COLUMN IF NOT EXISTS parent_report_definition_id integer;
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

CREATE TABLE IF NOT EXISTS document_classes (document_class_id serial PRIMARY KEY);
ALTER TABLE document_classes ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS name text;
CREATE TABLE IF NOT EXISTS related_documents (related_document_id serial PRIMARY KEY);
ALTER TABLE related_documents ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS related_id integer;
CREATE TABLE IF NOT EXISTS adjustments (adjustment_id serial PRIMARY KEY);
ALTER TABLE adjustments ADD COLUMN IF NOT EXISTS adjustment_transaction_id text, ADD COLUMN IF NOT EXISTS receipt_id integer,
    ADD COLUMN IF NOT EXISTS account_id integer, ADD COLUMN IF NOT EXISTS amount numeric(12,2), ADD COLUMN IF NOT EXISTS adjustment_date timestamp, ADD COLUMN IF NOT EXISTS user_id integer,
    ADD COLUMN IF NOT EXISTS affects_cash boolean NOT NULL DEFAULT true, ADD COLUMN IF NOT EXISTS reason text;
CREATE TABLE IF NOT EXISTS instruments (instrument_id serial PRIMARY KEY);
ALTER TABLE instruments ADD COLUMN IF NOT EXISTS name text;
ALTER TABLE documents ADD COLUMN IF NOT EXISTS document_number text, ADD COLUMN IF NOT EXISTS record_date timestamp,
    ADD COLUMN IF NOT EXISTS number_of_pages integer, ADD COLUMN IF NOT EXISTS department_id integer;
CREATE TABLE IF NOT EXISTS document_instruments (document_instrument_id serial PRIMARY KEY);
ALTER TABLE document_instruments ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS instrument_id integer;
ALTER TABLE parties ADD COLUMN IF NOT EXISTS address text;
-- On a legal that the auto-indexer wrote: the item it came from.
ALTER TABLE legals ADD COLUMN IF NOT EXISTS auto_index_item_id integer;
CREATE TABLE IF NOT EXISTS accounts (account_id serial PRIMARY KEY);
ALTER TABLE accounts ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS is_revenue boolean NOT NULL DEFAULT true;
ALTER TABLE receipts ADD COLUMN IF NOT EXISTS receipt_number text, ADD COLUMN IF NOT EXISTS receipt_date timestamp,
    ADD COLUMN IF NOT EXISTS user_id integer;
CREATE TABLE IF NOT EXISTS receipt_items (receipt_item_id serial PRIMARY KEY);
ALTER TABLE receipt_items ADD COLUMN IF NOT EXISTS receipt_id integer, ADD COLUMN IF NOT EXISTS document_id integer,
    ADD COLUMN IF NOT EXISTS account_id integer, ADD COLUMN IF NOT EXISTS description text, ADD COLUMN IF NOT EXISTS amount numeric(12,2);
