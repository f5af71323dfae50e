-- Customers with their groups and prepaid account, a document's parties, a marriage party's races.
CREATE TABLE IF NOT EXISTS customers (customer_id serial PRIMARY KEY);
ALTER TABLE customers ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS selection_name text,
    ADD COLUMN IF NOT EXISTS state_id integer, ADD COLUMN IF NOT EXISTS email text, ADD COLUMN IF NOT EXISTS password_hash text,
    ADD COLUMN IF NOT EXISTS default_source_id integer, ADD COLUMN IF NOT EXISTS default_return_method_id integer,
    ADD COLUMN IF NOT EXISTS is_prepaid boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS active boolean NOT NULL DEFAULT true;
CREATE TABLE customer_groups (customer_group_id serial PRIMARY KEY, name text NOT NULL);
CREATE TABLE customer_group_members (customer_id integer NOT NULL REFERENCES customers ON DELETE CASCADE, group_id integer NOT NULL REFERENCES customer_groups, PRIMARY KEY (customer_id, group_id));
CREATE TABLE customer_account_entries (customer_account_entry_id serial PRIMARY KEY, customer_id integer NOT NULL REFERENCES customers ON DELETE CASCADE, entry_date timestamp NOT NULL, amount numeric(12,2) NOT NULL);
CREATE TABLE IF NOT EXISTS sources (source_id serial PRIMARY KEY);
ALTER TABLE sources ADD COLUMN IF NOT EXISTS name text;
CREATE TABLE IF NOT EXISTS documents (document_id serial PRIMARY KEY);
ALTER TABLE documents ADD COLUMN IF NOT EXISTS source_id integer, ADD COLUMN IF NOT EXISTS return_method_id integer;
CREATE TABLE IF NOT EXISTS receipts (receipt_id serial PRIMARY KEY);
ALTER TABLE receipts ADD COLUMN IF NOT EXISTS customer_id integer;
CREATE TABLE IF NOT EXISTS parties (party_id serial PRIMARY KEY);
ALTER TABLE parties ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS party_type integer,
    ADD COLUMN IF NOT EXISTS last_name text, ADD COLUMN IF NOT EXISTS first_name text, ADD COLUMN IF NOT EXISTS middle_name text,
    ADD COLUMN IF NOT EXISTS is_primary boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS sort_order integer NOT NULL DEFAULT 0;
CREATE TABLE marriage_party_races (marriage_party_race_id serial PRIMARY KEY, party_id integer NOT NULL, race_id integer NOT NULL);
INSERT INTO customer_groups (name) VALUES ('Title Companies'), ('Banks'), ('Attorneys'), ('Government');
