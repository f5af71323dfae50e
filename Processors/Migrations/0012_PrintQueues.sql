-- Print queues and dashboards. The documents area reads the print queues too, hence their shared form.
CREATE TABLE IF NOT EXISTS print_queues (print_queue_id serial PRIMARY KEY);
ALTER TABLE print_queues
    ADD COLUMN IF NOT EXISTS is_public boolean NOT NULL DEFAULT false,
    ADD COLUMN IF NOT EXISTS user_id integer,
    ADD COLUMN IF NOT EXISTS workstation text,
    ADD COLUMN IF NOT EXISTS customer_name text,
    ADD COLUMN IF NOT EXISTS created_date timestamp,
    ADD COLUMN IF NOT EXISTS is_open boolean NOT NULL DEFAULT true;
CREATE TABLE IF NOT EXISTS print_queue_items (print_queue_item_id serial PRIMARY KEY);
ALTER TABLE print_queue_items
    ADD COLUMN IF NOT EXISTS print_queue_id integer,
    ADD COLUMN IF NOT EXISTS document_id integer,
    ADD COLUMN IF NOT EXISTS pages text,
    ADD COLUMN IF NOT EXISTS copies integer NOT NULL DEFAULT 1,
    ADD COLUMN IF NOT EXISTS fee numeric(12,2) NOT NULL DEFAULT 0;
-- Public printing fees read department_instruments and fee_items (0002, 0003); the fee area adds is_active too.
ALTER TABLE fee_items ADD COLUMN IF NOT EXISTS is_active boolean NOT NULL DEFAULT true;

CREATE TABLE dashboards (
    dashboard_id bigserial PRIMARY KEY,
    name text NOT NULL,
    dashboard_type integer NOT NULL,
    user_id integer
);
CREATE TABLE widget_categories (widget_category_id serial PRIMARY KEY, name text NOT NULL);
CREATE TABLE widgets (
    widget_id serial PRIMARY KEY,
    widget_category_id integer NOT NULL REFERENCES widget_categories,
    name text NOT NULL UNIQUE,
    internal_key integer NOT NULL UNIQUE,
    view_security_key_id text
);
CREATE TABLE user_dashboard_widgets (
    user_dashboard_widget_id bigserial PRIMARY KEY,
    dashboard_id bigint NOT NULL REFERENCES dashboards ON DELETE CASCADE,
    user_id integer,
    widget_id integer NOT NULL REFERENCES widgets,
    name text,
    "row" integer NOT NULL,
    "column" integer NOT NULL
);
INSERT INTO widget_categories VALUES (1, 'Documents'), (2, 'Receipts'), (3, 'Workflow');
INSERT INTO widgets (widget_category_id, name, internal_key, view_security_key_id) VALUES
    (1, 'Recent Documents', 1, NULL),
    (1, 'Restricted Documents', 2, 'view_res'),
    (1, 'Documents Not Validated', 3, 'view_nonvalidated'),
    (2, 'Receipts Today', 4, NULL),
    (3, 'Workflow Queue', 5, NULL);
