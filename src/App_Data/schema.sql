-- The news manager's database for PostgreSQL: its tables and the four stored procedures that the
-- base page calls through SqlClient (by way of the SQL Server stand-in in stubs/TdsServer), as
-- functions of the same names whose parameters are the procedures' less the @.
-- Loading it again does no harm: tables are kept, functions replaced.

CREATE TABLE IF NOT EXISTS publishers (
  id serial PRIMARY KEY,
  name text NOT NULL DEFAULT '',
  usr text NOT NULL UNIQUE,
  pwd text NOT NULL,
  plevel int NOT NULL DEFAULT 0,            -- 0 Publisher, 1 Editor, 2 Administrator
  permissions text NOT NULL DEFAULT ''      -- a comma list, read by haspermission
);

CREATE TABLE IF NOT EXISTS zones (
  id serial PRIMARY KEY,
  parentid int NOT NULL DEFAULT 0,          -- 0 for a top zone
  name text NOT NULL
);

-- The zones an editor may edit in (edtaccess).
CREATE TABLE IF NOT EXISTS publisherzones (
  publisherid int NOT NULL REFERENCES publishers,
  zoneid int NOT NULL REFERENCES zones,
  PRIMARY KEY (publisherid, zoneid)
);

CREATE TABLE IF NOT EXISTS articles (
  id serial PRIMARY KEY,
  zoneid int NOT NULL REFERENCES zones,
  publisherid int NOT NULL REFERENCES publishers,
  headline text NOT NULL,
  summary text NOT NULL DEFAULT '',
  status int NOT NULL DEFAULT 2,            -- 1 Publish, 2 Pending, 3 Expired, 4 Archived
  posted timestamp NOT NULL DEFAULT now(),
  startdate timestamp NOT NULL DEFAULT now(),
  expiredate timestamp,                     -- none: never expires
  featured boolean NOT NULL DEFAULT false,
  rating int NOT NULL DEFAULT 0,            -- the sum of the votes, shown by getrating
  ratedby int NOT NULL DEFAULT 0,           -- the number of votes
  tags text NOT NULL DEFAULT ''             -- a comma list
);

-- The publisher whose id, user name and password match; no row otherwise.
CREATE OR REPLACE FUNCTION xlaANMsp_app_login(userid text, usr text, pwd text)
RETURNS TABLE (id int, name text, plevel int, permissions text) LANGUAGE sql AS $$
  SELECT p.id, p.name, p.plevel, p.permissions FROM publishers p
  WHERE p.id::text = userid AND p.usr = xlaANMsp_app_login.usr AND p.pwd = xlaANMsp_app_login.pwd
$$;

-- The row of xlaANMsp_load_articles (its parameters' names rule out a RETURNS TABLE).
CREATE OR REPLACE VIEW articlelist AS
  SELECT a.id, a.zoneid, a.publisherid, p.name AS publisher, a.headline, a.summary, a.status,
    a.posted, a.startdate, a.expiredate, a.featured, a.rating, a.ratedby, a.tags, 0 AS totalrecs
  FROM articles a JOIN publishers p ON p.id = a.publisherid;

-- The articles that pass every filter that is not empty, one page of them, each row with totalrecs,
-- the count of all matches.
--   zones        comma list of zone ids; "0" alone: every zone (an id 0 in a list is no zone)
--   subzones     not empty: the zones below those zones count too
--   publisherid  the author; 0: any
--   status       comma list of status numbers
--   fdate        posted on that day; stdate, edate: posted on or between those days (either may be empty)
--   pdate        started on or before it; hdate: not expired by then
--   h            a text the headline contains; tag: one of the article's tags
--   featured     not empty: featured articles only
--   sort, ord    headline, posted, startdate, expiredate or rating; desc, else ascending. No sort: newest first
--   currentpage, pagesize  the page (from 1) of that size; pagesize 0: every row
CREATE OR REPLACE FUNCTION xlaANMsp_load_articles(zones text, publisherid text, status text,
  fdate text, stdate text, edate text, pdate text, hdate text, sort text, ord text,
  featured text, h text, subzones text, currentpage int, pagesize int, tag text)
RETURNS SETOF articlelist LANGUAGE sql AS $$
  WITH RECURSIVE wanted(zid) AS (
    SELECT z FROM unnest(string_to_array(replace(zones, ' ', ''), ',')::int[]) z WHERE z <> 0
    UNION SELECT z.id FROM zones z JOIN wanted w ON z.parentid = w.zid WHERE subzones <> ''
  )
  SELECT a.id, a.zoneid, a.publisherid, a.publisher, a.headline, a.summary, a.status, a.posted,
    a.startdate, a.expiredate, a.featured, a.rating, a.ratedby, a.tags, (count(*) OVER ())::int
  FROM articlelist a
  WHERE (zones = '0' OR a.zoneid IN (SELECT zid FROM wanted))
    AND (xlaANMsp_load_articles.publisherid = '0' OR a.publisherid::text = xlaANMsp_load_articles.publisherid)
    AND (xlaANMsp_load_articles.status = '' OR a.status = ANY (string_to_array(replace(xlaANMsp_load_articles.status, ' ', ''), ',')::int[]))
    AND (fdate = '' OR a.posted::date = NULLIF(fdate, '')::date)
    AND (stdate = '' OR a.posted::date >= NULLIF(stdate, '')::date)
    AND (edate = '' OR a.posted::date <= NULLIF(edate, '')::date)
    AND (pdate = '' OR a.startdate <= NULLIF(pdate, '')::timestamp)
    AND (hdate = '' OR a.expiredate IS NULL OR a.expiredate > NULLIF(hdate, '')::timestamp)
    AND (h = '' OR strpos(lower(a.headline), lower(h)) > 0)
    AND (tag = '' OR lower(trim(tag)) = ANY (regexp_split_to_array(lower(a.tags), '\s*,\s*')))
    AND (xlaANMsp_load_articles.featured = '' OR a.featured)
  ORDER BY
    CASE WHEN sort = 'headline' AND lower(ord) <> 'desc' THEN a.headline END ASC,
    CASE WHEN sort = 'headline' AND lower(ord) = 'desc' THEN a.headline END DESC,
    CASE WHEN sort = 'posted' AND lower(ord) <> 'desc' THEN a.posted END ASC,
    CASE WHEN sort = 'startdate' AND lower(ord) <> 'desc' THEN a.startdate END ASC,
    CASE WHEN sort = 'startdate' AND lower(ord) = 'desc' THEN a.startdate END DESC,
    CASE WHEN sort = 'expiredate' AND lower(ord) <> 'desc' THEN a.expiredate END ASC,
    CASE WHEN sort = 'expiredate' AND lower(ord) = 'desc' THEN a.expiredate END DESC,
    CASE WHEN sort = 'rating' AND lower(ord) <> 'desc' THEN a.rating END ASC,
    CASE WHEN sort = 'rating' AND lower(ord) = 'desc' THEN a.rating END DESC,
    a.posted DESC, a.id DESC
  LIMIT CASE WHEN pagesize > 0 THEN pagesize END
  OFFSET CASE WHEN pagesize > 0 THEN (greatest(currentpage, 1) - 1) * pagesize ELSE 0 END
$$;

-- Archives (status 4) the listed articles (a comma list of ids), or, when articleids is empty,
-- every article not archived yet that expired before expiredate. Returns how many it archived.
CREATE OR REPLACE FUNCTION xlaANMsp_archive_articles(articleids text, expiredate text)
RETURNS int LANGUAGE sql AS $$
  WITH done AS (
    UPDATE articles a SET status = 4
    WHERE CASE WHEN articleids <> ''
      THEN a.id = ANY (string_to_array(replace(articleids, ' ', ''), ',')::int[])
      ELSE a.status <> 4 AND a.expiredate < NULLIF(xlaANMsp_archive_articles.expiredate, '')::timestamp END
    RETURNING 1)
  SELECT count(*)::int FROM done
$$;

-- Whether the article is in a zone that the publisher (an editor) is assigned to.
CREATE OR REPLACE FUNCTION xlaANMsp_iseditable_article(articleid int, publisherid int)
RETURNS boolean LANGUAGE sql AS $$
  SELECT EXISTS (SELECT 1 FROM articles a JOIN publisherzones pz ON pz.zoneid = a.zoneid
    WHERE a.id = articleid AND pz.publisherid = xlaANMsp_iseditable_article.publisherid)
$$;
