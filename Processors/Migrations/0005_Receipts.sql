-- Receipts and fees, payment types, cash drawers, adjustment types and custom fields.
CREATE TABLE IF NOT EXISTS receipts (receipt_id serial PRIMARY KEY);
ALTER TABLE receipts ADD COLUMN IF NOT EXISTS receipt_number text, ADD COLUMN IF NOT EXISTS receipt_type integer NOT NULL DEFAULT 1,
    ADD COLUMN IF NOT EXISTS receipt_date timestamp, ADD COLUMN IF NOT EXISTS user_id integer NOT NULL DEFAULT 1, ADD COLUMN IF NOT EXISTS workstation text,
    ADD COLUMN IF NOT EXISTS customer_id integer, ADD COLUMN IF NOT EXISTS poa_id integer, ADD COLUMN IF NOT EXISTS original_receipt_id integer,
    ADD COLUMN IF NOT EXISTS receipt_adjustment_type_id integer, ADD COLUMN IF NOT EXISTS total numeric(12,2) NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS is_void boolean NOT NULL DEFAULT false;
CREATE TABLE IF NOT EXISTS receipt_items (receipt_item_id serial PRIMARY KEY);
ALTER TABLE receipt_items ADD COLUMN IF NOT EXISTS receipt_id integer, ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS instrument_id integer,
    ADD COLUMN IF NOT EXISTS fee_structure_id integer, ADD COLUMN IF NOT EXISTS description text, ADD COLUMN IF NOT EXISTS amount numeric(12,2) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS fee_structures (fee_structure_id serial PRIMARY KEY);
ALTER TABLE fee_structures ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS is_active boolean NOT NULL DEFAULT true;
CREATE TABLE IF NOT EXISTS fee_items (fee_item_id serial PRIMARY KEY);
ALTER TABLE fee_items ADD COLUMN IF NOT EXISTS fee_structure_id integer, ADD COLUMN IF NOT EXISTS description text, ADD COLUMN IF NOT EXISTS formula text,
    ADD COLUMN IF NOT EXISTS account_id integer, ADD COLUMN IF NOT EXISTS sort_order integer NOT NULL DEFAULT 0, ADD COLUMN IF NOT EXISTS is_active boolean NOT NULL DEFAULT true;
CREATE TABLE IF NOT EXISTS fee_inputs (fee_input_id serial PRIMARY KEY);
ALTER TABLE fee_inputs ADD COLUMN IF NOT EXISTS code text, ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS custom_field_id integer;
CREATE TABLE IF NOT EXISTS accounts (account_id serial PRIMARY KEY);
ALTER TABLE accounts ADD COLUMN IF NOT EXISTS name text,
    ADD COLUMN IF NOT EXISTS account_type integer NOT NULL DEFAULT 1, ADD COLUMN IF NOT EXISTS is_active boolean NOT NULL DEFAULT true;
-- sources and return_methods (0004) are there already.
ALTER TABLE return_methods ADD COLUMN IF NOT EXISTS print_return boolean NOT NULL DEFAULT false;
CREATE TABLE IF NOT EXISTS report_definitions (report_definition_id serial PRIMARY KEY);
ALTER TABLE report_definitions ADD COLUMN IF NOT EXISTS is_custom_receipt boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS is_active boolean NOT NULL DEFAULT true;
CREATE TABLE IF NOT EXISTS custom_field_groups (custom_field_group_id serial PRIMARY KEY);
ALTER TABLE custom_field_groups ADD COLUMN IF NOT EXISTS name text;
CREATE TABLE custom_fields (custom_field_id serial PRIMARY KEY, custom_field_group_id integer, name text, data_type text, sort_order integer NOT NULL DEFAULT 0);

-- Receipt numbers come from this sequence; a deleted receipt may give its number back.
CREATE SEQUENCE receipt_number_seq;
CREATE TABLE receipt_inputs (receipt_input_id serial PRIMARY KEY, receipt_item_id integer NOT NULL, fee_input_code text NOT NULL, value text);
CREATE TABLE receipt_item_fees (receipt_item_fee_id serial PRIMARY KEY, receipt_item_id integer NOT NULL, fee_item_id integer NOT NULL, description text,
    amount numeric(12,2) NOT NULL);
CREATE TABLE payment_types (payment_type_id serial PRIMARY KEY, name text NOT NULL, is_cash boolean NOT NULL DEFAULT false,
    is_reference_required boolean NOT NULL DEFAULT false, is_refund boolean NOT NULL DEFAULT false, is_active boolean NOT NULL DEFAULT true);
CREATE TABLE cash_drawers (cash_drawer_id serial PRIMARY KEY, name text NOT NULL, is_active boolean NOT NULL DEFAULT true);
CREATE TABLE receipt_adjustment_types (receipt_adjustment_type_id serial PRIMARY KEY, name text NOT NULL, account_id integer,
    payment_type_id integer, is_active boolean NOT NULL DEFAULT true);
CREATE TABLE receipt_transactions (receipt_transaction_id serial PRIMARY KEY, receipt_id integer NOT NULL, transaction_type integer NOT NULL,
    payment_type_id integer, cash_drawer_id integer, account_id integer, fee_item_id integer, poa_id integer,
    amount numeric(12,2) NOT NULL, reference text, transaction_date timestamp NOT NULL, user_id integer NOT NULL, is_void boolean NOT NULL DEFAULT false);
CREATE TABLE event_log_receipt_details (event_log_receipt_detail_id serial PRIMARY KEY, receipt_id integer NOT NULL, details text,
    user_id integer NOT NULL, event_date_time timestamp NOT NULL);
CREATE TABLE receipt_item_return_tos (receipt_item_return_to_id serial PRIMARY KEY, receipt_item_id integer NOT NULL UNIQUE, return_method_id integer,
    name text, address text);

-- The cash payment type, and the pages input that fee formulas name as P.
INSERT INTO payment_types (name, is_cash) VALUES ('Cash', true);
INSERT INTO fee_inputs (code, name) SELECT 'P', 'Pages' WHERE NOT EXISTS (SELECT 1 FROM fee_inputs WHERE code = 'P');
