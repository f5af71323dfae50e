-- Titles: vehicles with their makes, bodies and brand codes, and the liens recorded on them.
CREATE TABLE title_makes (
    title_make_id serial PRIMARY KEY,
    code text NOT NULL UNIQUE,
    name text NOT NULL,
    active boolean NOT NULL DEFAULT true
);
CREATE TABLE title_bodies (
    title_body_id serial PRIMARY KEY,
    code text NOT NULL UNIQUE,
    description text NOT NULL
);
CREATE TABLE brand_codes (
    brand_code_id serial PRIMARY KEY,
    code text NOT NULL UNIQUE,
    description text NOT NULL,
    active boolean NOT NULL DEFAULT true
);
CREATE TABLE titles (
    title_id serial PRIMARY KEY,
    title_number text NOT NULL,
    title_type text,
    vin text,
    vehicle_year integer,
    make_code text,
    model text,
    body text,
    owner_name text,
    issue_date timestamp,
    vin_return_code integer NOT NULL DEFAULT 0,
    vin_checked_date timestamp
);
CREATE TABLE title_brands (
    title_id integer NOT NULL REFERENCES titles,
    brand_code_id integer NOT NULL REFERENCES brand_codes,
    PRIMARY KEY (title_id, brand_code_id)
);
CREATE TABLE title_liens (
    title_lien_id serial PRIMARY KEY,
    title_id integer NOT NULL REFERENCES titles,
    lien_holder text NOT NULL,
    lien_amount numeric(12,2) NOT NULL DEFAULT 0,
    document_id integer NOT NULL,
    release_document_id integer,
    release_date timestamp
);

-- Liens show the number and date of the documents that recorded them.
CREATE TABLE IF NOT EXISTS documents (document_id serial PRIMARY KEY);
ALTER TABLE documents ADD COLUMN IF NOT EXISTS document_number text, ADD COLUMN IF NOT EXISTS record_date timestamp;

-- Reference data.
INSERT INTO title_bodies (code, description) VALUES
    ('2D', 'Two door'),
    ('4D', 'Four door'),
    ('CV', 'Convertible'),
    ('PK', 'Pickup'),
    ('SW', 'Station wagon'),
    ('VN', 'Van'),
    ('MC', 'Motorcycle'),
    ('TL', 'Trailer');
INSERT INTO brand_codes (code, description) VALUES
    ('SAL', 'Salvage'),
    ('REB', 'Rebuilt'),
    ('FLD', 'Flood damage'),
    ('JNK', 'Junk'),
    ('ODO', 'Odometer not actual');
