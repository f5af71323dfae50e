-- Foundation: options, users and their roles and security keys, reference lookups, logs.
CREATE TABLE options (
    option_id serial PRIMARY KEY,
    option_key text NOT NULL,
    option_value text,
    user_id integer
);
CREATE UNIQUE INDEX options_key_user ON options (option_key, coalesce(user_id, 0));

CREATE TABLE users (
    user_id serial PRIMARY KEY,
    user_name text NOT NULL UNIQUE,
    full_name text,
    password_hash text,
    active boolean NOT NULL DEFAULT true
);
CREATE TABLE roles (
    role_id serial PRIMARY KEY,
    name text NOT NULL
);
CREATE TABLE user_roles (
    user_id integer NOT NULL REFERENCES users,
    role_id integer NOT NULL REFERENCES roles,
    PRIMARY KEY (user_id, role_id)
);
CREATE TABLE security_keys (
    security_key_id serial PRIMARY KEY,
    key_name text NOT NULL UNIQUE,
    description text
);
CREATE TABLE role_security_keys (
    role_id integer NOT NULL REFERENCES roles,
    security_key_id integer NOT NULL REFERENCES security_keys,
    PRIMARY KEY (role_id, security_key_id)
);

CREATE TABLE states (
    state_id serial PRIMARY KEY,
    abbreviation text NOT NULL UNIQUE,
    name text NOT NULL
);
CREATE TABLE zip_codes (
    zip_code text PRIMARY KEY,
    city text,
    state text,
    county text
);
CREATE TABLE export_profiles (
    export_profile_id serial PRIMARY KEY,
    name text NOT NULL,
    workstation_name text,
    settings text
);
CREATE TABLE event_logs (
    event_log_id serial PRIMARY KEY,
    title text,
    details text,
    item_id integer NOT NULL,
    item_type integer NOT NULL,
    event_date_time timestamp NOT NULL,
    user_id integer NOT NULL,
    workstation text
);
CREATE TABLE error_logs (
    error_log_id serial PRIMARY KEY,
    error_date timestamp NOT NULL,
    user_id integer,
    workstation text,
    message text,
    stack_trace text,
    emailed boolean NOT NULL DEFAULT false
);
CREATE TABLE workstations (
    name text PRIMARY KEY,
    docu_pro_version text,
    last_updated timestamp NOT NULL
);
CREATE TABLE server_infos (
    server_info_id serial PRIMARY KEY,
    server_name text,
    install_path text,
    docu_pro_version text,
    last_updated timestamp NOT NULL
);
CREATE TABLE default_zooms (
    zoom_type integer NOT NULL,
    workstation text NOT NULL,
    zoom text,
    PRIMARY KEY (zoom_type, workstation)
);
CREATE TABLE registrars (
    registrar_id serial PRIMARY KEY,
    name text NOT NULL,
    start_date timestamp NOT NULL,
    end_date timestamp
);
CREATE TABLE menu_item_shortcuts (
    menu_item_shortcut_id serial PRIMARY KEY,
    description text NOT NULL UNIQUE,
    menu_item_type integer NOT NULL,
    security_key text
);
CREATE TABLE licenses (
    module_key text PRIMARY KEY,
    license_key text
);

-- Reference data.
INSERT INTO users (user_id, user_name, full_name) VALUES (1, 'admin', 'Administrator');
SELECT setval('users_user_id_seq', 1);
INSERT INTO roles (role_id, name) VALUES (1, 'Administrators');
SELECT setval('roles_role_id_seq', 1);
INSERT INTO user_roles (user_id, role_id) VALUES (1, 1);
INSERT INTO security_keys (key_name, description) VALUES
    ('view_res', 'View restricted documents'),
    ('view_nonvalidated', 'View documents that are not validated'),
    ('adj_void_own', 'Void own receipt adjustments'),
    ('adj_void_otheruser', 'Void other users'' receipt adjustments');
INSERT INTO role_security_keys (role_id, security_key_id) SELECT 1, security_key_id FROM security_keys;
INSERT INTO menu_item_shortcuts (description, menu_item_type, security_key) VALUES
    ('Document Entry', 1, NULL),
    ('Document Search', 2, NULL),
    ('Receipting', 3, NULL),
    ('Reports', 4, NULL),
    ('Scanning', 5, NULL),
    ('Workflow', 6, NULL),
    ('eRecording', 7, NULL),
    ('Customers', 8, NULL),
    ('Restricted Documents', 2, 'view_res');
INSERT INTO states (abbreviation, name) VALUES
    ('AL', 'Alabama'),
    ('AK', 'Alaska'),
    ('AZ', 'Arizona'),
    ('AR', 'Arkansas'),
    ('CA', 'California'),
    ('CO', 'Colorado'),
    ('CT', 'Connecticut'),
    ('DE', 'Delaware'),
    ('DC', 'District of Columbia'),
    ('FL', 'Florida'),
    ('GA', 'Georgia'),
    ('HI', 'Hawaii'),
    ('ID', 'Idaho'),
    ('IL', 'Illinois'),
    ('IN', 'Indiana'),
    ('IA', 'Iowa'),
    ('KS', 'Kansas'),
    ('KY', 'Kentucky'),
    ('LA', 'Louisiana'),
    ('ME', 'Maine'),
    ('MD', 'Maryland'),
    ('MA', 'Massachusetts'),
    ('MI', 'Michigan'),
    ('MN', 'Minnesota'),
    ('MS', 'Mississippi'),
    ('MO', 'Missouri'),
    ('MT', 'Montana'),
    ('NE', 'Nebraska'),
    ('NV', 'Nevada'),
    ('NH', 'New Hampshire'),
    ('NJ', 'New Jersey'),
    ('NM', 'New Mexico'),
    ('NY', 'New York'),
    ('NC', 'North Carolina'),
    ('ND', 'North Dakota'),
    ('OH', 'Ohio'),
    ('OK', 'Oklahoma'),
    ('OR', 'Oregon'),
    ('PA', 'Pennsylvania'),
    ('RI', 'Rhode Island'),
    ('SC', 'South Carolina'),
    ('SD', 'South Dakota'),
    ('TN', 'Tennessee'),
    ('TX', 'Texas'),
    ('UT', 'Utah'),
    ('VT', 'Vermont'),
    ('VA', 'Virginia'),
    ('WA', 'Washington'),
    ('WV', 'West Virginia'),
    ('WI', 'Wisconsin'),
    ('WY', 'Wyoming');
