-- Schema of the web log analyser, for PostgreSQL. Safe to load again: nothing here drops data.

CREATE TABLE IF NOT EXISTS Sites (
    SiteID      uuid PRIMARY KEY,
    MachineName text NOT NULL,
    SiteIndex   smallint NOT NULL,
    SiteName    text NOT NULL,
    TableName   text NOT NULL,
    Registered  boolean NOT NULL DEFAULT FALSE
);

CREATE TABLE IF NOT EXISTS LogSources (
    SiteID   uuid NOT NULL REFERENCES Sites,
    FilePath text NOT NULL
);

-- The stored reports. Each reads the site's log table, named by Sites.TableName, which holds at
-- least the columns LogTime timestamp, ClientIP text, UserAgent text and UriStem text; only rows
-- with LogTime from StartDate to EndDate count.

CREATE OR REPLACE FUNCTION HitsByClient("TableName" text, "StartDate" timestamp, "EndDate" timestamp)
RETURNS TABLE ("Client IP" text, "Client Domain" text, "Hits" bigint) LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT ClientIP::text, ''''::text, count(*) FROM %I
        WHERE LogTime BETWEEN $1 AND $2 GROUP BY ClientIP ORDER BY 3 DESC, 1', "TableName")
        USING "StartDate", "EndDate";
END $$;

CREATE OR REPLACE FUNCTION HitsByUserAgent("TableName" text, "StartDate" timestamp, "EndDate" timestamp)
RETURNS TABLE ("User Agent" text, "Hits" bigint) LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT UserAgent::text, count(*) FROM %I
        WHERE LogTime BETWEEN $1 AND $2 GROUP BY UserAgent ORDER BY 2 DESC, 1', "TableName")
        USING "StartDate", "EndDate";
END $$;

CREATE OR REPLACE FUNCTION RequestsForExecutables("TableName" text, "StartDate" timestamp, "EndDate" timestamp)
RETURNS TABLE ("Time" timestamp, "Client IP" text, "URI Stem" text) LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT LogTime, ClientIP::text, UriStem::text FROM %I
        WHERE LogTime BETWEEN $1 AND $2 AND (UriStem ILIKE ''%%.exe'' OR UriStem ILIKE ''%%.dll'')
        ORDER BY LogTime', "TableName")
        USING "StartDate", "EndDate";
END $$;

CREATE OR REPLACE FUNCTION PageHitsByFrequency("TableName" text, "StartDate" timestamp, "EndDate" timestamp)
RETURNS TABLE ("Page" text, "Hits" bigint) LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT UriStem::text, count(*) FROM %I
        WHERE LogTime BETWEEN $1 AND $2 GROUP BY UriStem ORDER BY 2 DESC, 1', "TableName")
        USING "StartDate", "EndDate";
END $$;
