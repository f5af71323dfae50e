-- Titles with their makes and brand codes, and the liens that documents record and release.
CREATE TABLE title_makes (title_make_id serial PRIMARY KEY, code text NOT NULL UNIQUE, name text NOT NULL, active boolean NOT NULL DEFAULT true);
CREATE TABLE brand_codes (brand_code_id serial PRIMARY KEY, code text NOT NULL UNIQUE, description text NOT NULL);
CREATE TABLE titles (title_id serial PRIMARY KEY, title_number text NOT NULL, title_type text, vin text, make_code text, body text,
    brand_code_id integer REFERENCES brand_codes, issue_date timestamp, vin_return_code integer NOT NULL DEFAULT 0, vin_checked_date timestamp);
CREATE TABLE title_liens (lien_id serial PRIMARY KEY, title_id integer NOT NULL REFERENCES titles, lien_holder text NOT NULL,
    lien_amount numeric(12,2) NOT NULL DEFAULT 0, document_id integer NOT NULL, release_document_id integer);

INSERT INTO brand_codes (code, description) VALUES
    ('SAL', 'Salvage'), ('REB', 'Rebuilt'), ('FLD', 'Flood damage'), ('JNK', 'Junk');
