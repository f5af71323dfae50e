-- Documents and what hangs on them. Departments, instruments, parties, legals and print queues come
-- from their own areas' scripts.
CREATE TABLE IF NOT EXISTS sources (source_id serial PRIMARY KEY);
ALTER TABLE sources ADD COLUMN IF NOT EXISTS name text;
CREATE TABLE IF NOT EXISTS return_methods (return_method_id serial PRIMARY KEY);
ALTER TABLE return_methods ADD COLUMN IF NOT EXISTS name text, ADD COLUMN IF NOT EXISTS source_id integer;
CREATE TABLE IF NOT EXISTS book_types (book_type_id serial PRIMARY KEY);
ALTER TABLE book_types ADD COLUMN IF NOT EXISTS name text,
    ADD COLUMN IF NOT EXISTS auto_book boolean NOT NULL DEFAULT false, ADD COLUMN IF NOT EXISTS current_book text,
    ADD COLUMN IF NOT EXISTS next_available_page integer NOT NULL DEFAULT 1,
    ADD COLUMN IF NOT EXISTS max_pages integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS allow_overage boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS increment_type integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS active boolean NOT NULL DEFAULT true;
CREATE TABLE IF NOT EXISTS documents (document_id serial PRIMARY KEY);
ALTER TABLE documents ADD COLUMN IF NOT EXISTS document_number text,
    ADD COLUMN IF NOT EXISTS department_id integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS record_date timestamp, ADD COLUMN IF NOT EXISTS book text,
    ADD COLUMN IF NOT EXISTS page text, ADD COLUMN IF NOT EXISTS vol_cert text,
    ADD COLUMN IF NOT EXISTS number_of_pages integer NOT NULL DEFAULT 0, ADD COLUMN IF NOT EXISTS source_id integer,
    ADD COLUMN IF NOT EXISTS return_method_id integer, ADD COLUMN IF NOT EXISTS file_number text,
    ADD COLUMN IF NOT EXISTS return_to_selection_name text, ADD COLUMN IF NOT EXISTS notes text,
    ADD COLUMN IF NOT EXISTS ucc_description text, ADD COLUMN IF NOT EXISTS released_by text,
    ADD COLUMN IF NOT EXISTS e_package_number text, ADD COLUMN IF NOT EXISTS e_package_sequence integer,
    ADD COLUMN IF NOT EXISTS e_vendor_id integer, ADD COLUMN IF NOT EXISTS pt55sequence_number text,
    ADD COLUMN IF NOT EXISTS flagged_for_i_doc boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS last_modified_date timestamp;
CREATE INDEX IF NOT EXISTS documents_number ON documents (document_number, department_id);
CREATE TABLE IF NOT EXISTS document_instruments (document_instrument_id serial PRIMARY KEY);
ALTER TABLE document_instruments ADD COLUMN IF NOT EXISTS document_id integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS instrument_id integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS is_primary boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS sort_order integer NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS images (image_id serial PRIMARY KEY);
ALTER TABLE images ADD COLUMN IF NOT EXISTS document_id integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS page_number integer NOT NULL DEFAULT 0, ADD COLUMN IF NOT EXISTS relative_path text,
    ADD COLUMN IF NOT EXISTS file_name text, ADD COLUMN IF NOT EXISTS image_type_id integer,
    ADD COLUMN IF NOT EXISTS is_private boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS last_modified_date timestamp;
CREATE TABLE IF NOT EXISTS receipts (receipt_id serial PRIMARY KEY);
ALTER TABLE receipts ADD COLUMN IF NOT EXISTS receipt_number text;
CREATE TABLE IF NOT EXISTS receipt_items (receipt_item_id serial PRIMARY KEY);
ALTER TABLE receipt_items ADD COLUMN IF NOT EXISTS receipt_id integer, ADD COLUMN IF NOT EXISTS document_id integer;

CREATE TABLE related_documents (
    related_document_id serial PRIMARY KEY,
    document_id integer NOT NULL,
    related_id integer NOT NULL,
    related_document_number text
);
CREATE TABLE assessor_numbers (
    assessor_number_id serial PRIMARY KEY,
    document_id integer NOT NULL,
    number text
);
CREATE TABLE document_classes (
    document_class_id serial PRIMARY KEY,
    document_id integer NOT NULL,
    name text
);
CREATE TABLE image_types (
    image_type_id serial PRIMARY KEY,
    name text NOT NULL
);
INSERT INTO image_types (name) VALUES ('Document'), ('Cover Page'), ('Plat'), ('Attachment');
