-- Part of the Oracle stand-in: Oracle's to_date keeps the time of day, PostgreSQL's drops it.
-- This one is found before pg_catalog's through the database's search_path (public, pg_catalog).
CREATE OR REPLACE FUNCTION public.to_date(text, text) RETURNS timestamp AS
  'SELECT pg_catalog.to_timestamp($1, $2)::timestamp' LANGUAGE sql STABLE;
DO $$ BEGIN
  EXECUTE format('ALTER DATABASE %I SET search_path = public, pg_catalog', current_database());
END $$;
