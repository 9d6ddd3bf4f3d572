-- SQL Server stand-in: what PostgreSQL lacks of the T-SQL that the data layer sends.
-- Run in each database that the stand-in creates, before the database script.
-- SQL Server's default collation compares and sorts without regard to case (but not to accents);
-- the stand-in gives it to each character column of CREATE TABLE
CREATE COLLATION vsd_ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);

CREATE FUNCTION getdate() RETURNS timestamp(3) LANGUAGE sql VOLATILE
  AS $$ SELECT clock_timestamp()::timestamp(3) $$;

-- Dates as CONVERT writes them (113: '16 Dec 2026 14:05:09:123', 106: '16 Dec 2026'), or '01/01/1910'
CREATE FUNCTION vsd_date(s varchar) RETURNS timestamp(3) LANGUAGE sql IMMUTABLE STRICT
  AS $$ SELECT regexp_replace(s COLLATE "C", '(\d+:\d+:\d+):(\d+)', '\1.\2')::text::timestamp(3) $$;
CREATE CAST (varchar AS timestamp) WITH FUNCTION vsd_date(varchar) AS IMPLICIT;

CREATE FUNCTION vsd_convert(t timestamp, style int) RETURNS varchar LANGUAGE sql STABLE STRICT
  AS $$ SELECT CASE style WHEN 113 THEN to_char(t, 'DD Mon YYYY HH24:MI:SS:MS')
                          WHEN 106 THEN to_char(t, 'DD Mon YYYY') END $$;

-- DATEDIFF(mi, a, b): minute boundaries crossed from a to b
CREATE FUNCTION datediff(unit text, a timestamp, b timestamp) RETURNS int LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
  IF lower(unit) NOT IN ('mi', 'n', 'minute') THEN
    RAISE EXCEPTION 'DATEDIFF unit % is not supported', unit;
  END IF;
  RETURN (extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60;
END $$;

-- string + string
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);

-- After SET IDENTITY_INSERT t OFF: new ids continue above the highest one
CREATE FUNCTION vsd_reseed(t text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE col name; seq text; m bigint;
BEGIN
  SELECT attname INTO col FROM pg_attribute WHERE attrelid = lower(t)::regclass AND attidentity <> '';
  IF col IS NULL THEN RETURN; END IF;
  seq := pg_get_serial_sequence(lower(t), col);
  EXECUTE format('SELECT max(%I) FROM %I', col, lower(t)) INTO m;
  IF m >= 1 AND m > coalesce(pg_sequence_last_value(seq::regclass), 0) THEN
    PERFORM setval(seq, m);
  END IF;
END $$;
