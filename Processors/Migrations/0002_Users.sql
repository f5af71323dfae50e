-- Users, departments, checkouts and field options.
ALTER TABLE users ADD COLUMN IF NOT EXISTS track_prints boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS is_public_printing_user boolean NOT NULL DEFAULT false;

CREATE TABLE IF NOT EXISTS departments (department_id serial PRIMARY KEY);
ALTER TABLE departments ADD COLUMN IF NOT EXISTS name text,
    ADD COLUMN IF NOT EXISTS uses_incremental_numbering boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS next_available_document_number integer NOT NULL DEFAULT 1,
    ADD COLUMN IF NOT EXISTS reset_incremental_annually boolean NOT NULL DEFAULT false;

CREATE TABLE IF NOT EXISTS user_departments (user_department_id serial PRIMARY KEY);
ALTER TABLE user_departments ADD COLUMN IF NOT EXISTS user_id integer, ADD COLUMN IF NOT EXISTS department_id integer;

CREATE TABLE user_email_addresses (
    email_address_id serial PRIMARY KEY,
    user_id integer NOT NULL,
    address text NOT NULL
);
CREATE TABLE checkouts (
    checkout_id serial PRIMARY KEY,
    item_id integer NOT NULL,
    item_type integer NOT NULL,
    user_id integer NOT NULL,
    workstation text,
    application_id text,
    check_out_date timestamp NOT NULL,
    UNIQUE (item_id, item_type)
);
CREATE TABLE field_options (
    field_option_id serial PRIMARY KEY,
    form_id integer NOT NULL,
    field_name text NOT NULL,
    is_required boolean NOT NULL,
    is_visible boolean NOT NULL,
    default_value text,
    UNIQUE (form_id, field_name)
);
