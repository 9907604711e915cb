-- The booking kiosk's databases, plain PostgreSQL. The sites database holds sites and stations;
-- each site's own database holds the people deposits are booked to, the pending cash loads and the
-- registry of settings. One database may hold all of them.
CREATE TABLE IF NOT EXISTS sites (
    site_id integer PRIMARY KEY,
    name text NOT NULL,
    db_name text NOT NULL
);

CREATE TABLE IF NOT EXISTS stations (
    station_id integer PRIMARY KEY,
    name text NOT NULL
);

CREATE TABLE IF NOT EXISTS entities (
    entity_id integer PRIMARY KEY,
    name text NOT NULL
);

CREATE TABLE IF NOT EXISTS pending_cash_loads (
    pending_cash_load_id serial PRIMARY KEY,
    entity_id integer NOT NULL,
    station_id integer NOT NULL,
    qty1 integer NOT NULL,
    qty2 integer NOT NULL,
    qty5 integer NOT NULL,
    qty10 integer NOT NULL,
    qty20 integer NOT NULL,
    qty50 integer NOT NULL,
    qty100 integer NOT NULL,
    qty1_cent integer NOT NULL,
    qty5_cent integer NOT NULL,
    qty10_cent integer NOT NULL,
    qty25_cent integer NOT NULL,
    qty50_cent integer NOT NULL,
    qty100_cent integer NOT NULL,
    cash_drawer_id integer NOT NULL,
    add_date timestamp NOT NULL,
    processed boolean NOT NULL DEFAULT false,
    item_guid uuid NOT NULL
);

-- Named settings, kept per site, application, station and user.
CREATE TABLE IF NOT EXISTS registry (
    site_id integer NOT NULL,
    app_id integer NOT NULL,
    station_id integer NOT NULL,
    user_id integer NOT NULL,
    name text NOT NULL,
    value text NOT NULL,
    PRIMARY KEY (site_id, app_id, station_id, user_id, name)
);
