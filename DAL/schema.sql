-- The Ixmenex database: one row of system settings, the locks taken, and the update versions kept.
CREATE TABLE IF NOT EXISTS system_settings (
  current_version text NOT NULL,
  update_url text NOT NULL,
  versions_folder text NOT NULL
);

CREATE TABLE IF NOT EXISTS locks (
  lock_type text PRIMARY KEY,
  owner text NOT NULL,
  taken_at timestamptz NOT NULL
);

CREATE TABLE IF NOT EXISTS update_versions (
  version text PRIMARY KEY,
  status text NOT NULL
);
