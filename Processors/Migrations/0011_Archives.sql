-- Historical index and book vault: trees of named items holding scanned page images. Within each
-- tree, items and images share one id sequence, so an id names one item of either kind.
CREATE SEQUENCE historical_index_id_seq;
CREATE TABLE historical_index_listings (
    historical_index_id integer PRIMARY KEY DEFAULT nextval('historical_index_id_seq'),
    parent_id integer,
    name text NOT NULL,
    removed boolean NOT NULL DEFAULT false,
    restricted boolean NOT NULL DEFAULT false
);
CREATE TABLE historical_index_images (
    historical_index_id integer PRIMARY KEY DEFAULT nextval('historical_index_id_seq'),
    parent_id integer NOT NULL,
    name text NOT NULL,
    file_name text,
    page_number integer NOT NULL DEFAULT 0,
    removed boolean NOT NULL DEFAULT false,
    restricted boolean NOT NULL DEFAULT false
);
CREATE INDEX historical_index_listings_parent ON historical_index_listings (parent_id);
CREATE INDEX historical_index_images_parent ON historical_index_images (parent_id);

CREATE SEQUENCE book_vault_id_seq;
CREATE TABLE book_vaults (
    book_vault_id integer PRIMARY KEY DEFAULT nextval('book_vault_id_seq'),
    parent_id integer,
    name text NOT NULL,
    removed boolean NOT NULL DEFAULT false,
    restricted boolean NOT NULL DEFAULT false
);
CREATE TABLE book_vault_images (
    book_vault_id integer PRIMARY KEY DEFAULT nextval('book_vault_id_seq'),
    parent_id integer NOT NULL,
    name text NOT NULL,
    file_name text,
    page_number integer NOT NULL DEFAULT 0,
    removed boolean NOT NULL DEFAULT false,
    restricted boolean NOT NULL DEFAULT false
);
CREATE INDEX book_vaults_parent ON book_vaults (parent_id);
CREATE INDEX book_vault_images_parent ON book_vault_images (parent_id);
