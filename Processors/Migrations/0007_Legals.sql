-- Legal descriptions: cities and their subdivisions, townships/ranges/sections, a document's legals;
-- Torrens certificates and their types.
CREATE TABLE cities (city_id serial PRIMARY KEY, name text NOT NULL);
CREATE TABLE subdivisions (subdivision_id serial PRIMARY KEY, city_id integer REFERENCES cities ON DELETE CASCADE, name text NOT NULL);
CREATE TABLE township_range_sections (township_range_section_id serial PRIMARY KEY, township text NOT NULL, range text NOT NULL,
    section text NOT NULL, UNIQUE (township, range, section));
CREATE TABLE IF NOT EXISTS legals (legal_id serial PRIMARY KEY);
ALTER TABLE legals ADD COLUMN IF NOT EXISTS document_id integer, ADD COLUMN IF NOT EXISTS sort_order integer NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS city_id integer, ADD COLUMN IF NOT EXISTS subdivision_id integer,
    ADD COLUMN IF NOT EXISTS lot text, ADD COLUMN IF NOT EXISTS block text, ADD COLUMN IF NOT EXISTS township text,
    ADD COLUMN IF NOT EXISTS range text, ADD COLUMN IF NOT EXISTS section text, ADD COLUMN IF NOT EXISTS survey_name text,
    ADD COLUMN IF NOT EXISTS notes varchar(500);
CREATE TABLE torrens_certificate_types (torrens_certificate_type_id serial PRIMARY KEY, name text NOT NULL, internal_type integer NOT NULL);
CREATE TABLE torrens_certificates (torrens_certificate_id serial PRIMARY KEY, certificate_number text NOT NULL UNIQUE,
    certificate_type_id integer NOT NULL REFERENCES torrens_certificate_types);
INSERT INTO torrens_certificate_types (name, internal_type) VALUES
    ('Certificate of Title', 1), ('Owner''s Duplicate', 2), ('Cancelled Certificate', 3);
