-- eRecording: vendors, rejection reasons, packages with their pages and rejections.
CREATE TABLE e_vendors (
    e_vendor_id serial PRIMARY KEY,
    code text NOT NULL UNIQUE,
    name text NOT NULL
);
CREATE TABLE standard_e_vendors (
    code text PRIMARY KEY,
    name text NOT NULL
);
CREATE TABLE e_rejection_reasons (
    e_rejection_reason_id serial PRIMARY KEY,
    reason text NOT NULL,
    active boolean NOT NULL DEFAULT true
);
CREATE TABLE e_packages (
    e_package_id serial PRIMARY KEY,
    package_number text NOT NULL,
    e_vendor_id integer NOT NULL REFERENCES e_vendors,
    status_id integer NOT NULL DEFAULT 1,
    workflow_task_id integer,
    received_date timestamp NOT NULL DEFAULT localtimestamp
);
CREATE TABLE e_package_images (
    e_package_image_id serial PRIMARY KEY,
    e_package_id integer NOT NULL REFERENCES e_packages,
    document_sequence integer NOT NULL,
    page_number integer NOT NULL,
    image_type integer NOT NULL,
    user_added boolean NOT NULL DEFAULT false,
    file_path text
);
CREATE TABLE e_package_rejections (
    e_package_rejection_id serial PRIMARY KEY,
    e_package_id integer NOT NULL REFERENCES e_packages,
    e_rejection_reason_id integer NOT NULL REFERENCES e_rejection_reasons,
    rejected_by_user_id integer NOT NULL,
    rejection_date timestamp NOT NULL
);

INSERT INTO standard_e_vendors (code, name) VALUES
    ('CSC', 'CSC eRecording'), ('EPN', 'ePN'), ('SIMP', 'Simplifile');
