-- Historical index and book vault: trees of items holding page images; in each tree items and
-- images share one id sequence.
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
