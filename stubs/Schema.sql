-- Stand-in for the host's own database objects: the tables, views and functions the classes' SQL
-- reads that no class defines, in their plainest form. Run by the database setup; every statement
-- can run again.
CREATE SEQUENCE IF NOT EXISTS saf_id_seq;

CREATE TABLE IF NOT EXISTS SAF_Option (
    UserID integer NOT NULL,
    Section varchar(127) NOT NULL,
    Key varchar(127) NOT NULL,
    Value text,
    PRIMARY KEY (UserID, Section, Key)
);

CREATE TABLE IF NOT EXISTS SAF_AuditLevel (
    Section varchar(127) NOT NULL,
    ObjectType varchar(127) NOT NULL,
    Level integer NOT NULL,
    PRIMARY KEY (Section, ObjectType)
);

CREATE TABLE IF NOT EXISTS SAF_Log (
    ID integer PRIMARY KEY DEFAULT nextval('saf_id_seq'),
    LogTime timestamp NOT NULL DEFAULT now(),
    UserID integer,
    Action integer,
    ObjectType varchar(127),
    ObjectID varchar(127),
    Description text,
    Code varchar(127),
    Extra integer
);

-- The general document header every document kind shares.
CREATE TABLE IF NOT EXISTS GDOCUMENT (
    ID integer PRIMARY KEY DEFAULT nextval('saf_id_seq'),
    PARTNERNAME varchar(127),
    PARTNERADDR varchar(127),
    SYS_FLAGS integer NOT NULL DEFAULT 0,
    TS timestamp NOT NULL DEFAULT now(),
    TOTALAMOUNT numeric(19,4),
    TOTALAMOUNTBASE numeric(19,4),
    TOTALAMOUNTREF numeric(19,4),
    TAXAMOUNT numeric(19,4),
    TAXAMOUNTBASE numeric(19,4),
    TAXAMOUNTREF numeric(19,4),
    SOURCEDOCNO varchar(127),
    REXCHANGERATEREF numeric(19,6) NOT NULL DEFAULT 0,
    REXCHANGERATE numeric(19,6) NOT NULL DEFAULT 0,
    REFERENCENO varchar(20),
    PROMPTDATE timestamp,
    PENALTYPERCENT numeric(19,4),
    ISCHANGED boolean,
    ISCERTIFIED boolean,
    ISAPPROXIMATED boolean,
    GROSS_NET boolean,
    EXTERNALID varchar(127),
    EXPLANATION text,
    EXCHANGERATEREF numeric(19,6),
    EXCHANGERATE numeric(19,6),
    DOCSTATE varchar(1),
    DOCNO integer,
    DOCNAME varchar(20),
    DOCGUID uuid NOT NULL DEFAULT gen_random_uuid(),
    DOCDATE timestamp,
    DESCRIPTION text,
    DEALSTATE varchar(1),
    DEALDATE timestamp,
    BOOKSTATE varchar(2),
    APPROXDIFFERENCE numeric(19,4),
    APPROXDIFFERENCEBASE numeric(19,4),
    APPROXDIFFERENCEREF numeric(19,4),
    IDPARTNERBACC integer,
    IDOWNERBACC integer,
    IDGRDOCSERIES integer,
    IDGRDOCTYPE integer,
    IDGAREGISTER1 integer,
    IDGAREGISTER2 integer,
    IDGAREGISTER3 integer,
    IDGAREGISTER4 integer,
    IDGAREGISTER5 integer,
    IDGBREGISTER1 integer,
    IDGBREGISTER2 integer,
    IDGBREGISTER3 integer,
    IDGBREGISTER4 integer,
    IDGBREGISTER5 integer,
    IDDRSTORE integer,
    IDGRDEPARTMENT integer,
    IDGRPROJECT integer,
    IDGRTAX integer,
    IDGRCURRENCY integer,
    IDSAFUSER integer,
    IDOWNER integer,
    IDPARTNER integer,
    IDGRCOMPANY integer,
    IDWORKER integer,
    IDEREMPLOYEE integer,
    IDGDCONTRACT integer,
    IDSAFFILE integer,
    IDBRACCOUNT integer,
    REFTYPE varchar(30)
);

CREATE TABLE IF NOT EXISTS GDocRel (
    ID integer PRIMARY KEY DEFAULT nextval('saf_id_seq'),
    SessionID integer,
    PrevDocName varchar(30),
    NextDocName varchar(30),
    IDPrevDoc integer,
    IDNextDoc integer
);

CREATE TABLE IF NOT EXISTS BRAccountingYear (
    ID integer PRIMARY KEY DEFAULT nextval('saf_id_seq'),
    AccYearBegin timestamp NOT NULL
);

-- The registers the report filters name, their categories and the category links.
DO $$
DECLARE r text;
BEGIN
    FOREACH r IN ARRAY ARRAY['GRCompany', 'GRDepartment', 'DRStore', 'GRProject', 'EREmployee', 'GRArticle',
        'GARegister1', 'GARegister2', 'GARegister3', 'GARegister4', 'GARegister5',
        'GBRegister1', 'GBRegister2', 'GBRegister3', 'GBRegister4', 'GBRegister5'] LOOP
        EXECUTE format('CREATE TABLE IF NOT EXISTS %s (ID integer PRIMARY KEY DEFAULT nextval(''saf_id_seq''), Code varchar(127), Name varchar(127))', r);
        EXECUTE format('CREATE TABLE IF NOT EXISTS %sCat (ID integer PRIMARY KEY DEFAULT nextval(''saf_id_seq''), Category varchar(127))', r);
        EXECUTE format('CREATE TABLE IF NOT EXISTS %1$sCatRel (ID%1$s integer NOT NULL, ID%1$sCat integer NOT NULL, PRIMARY KEY (ID%1$s, ID%1$sCat))', r);
    END LOOP;
END $$;

-- T-SQL's DateAdd and Year.
CREATE OR REPLACE FUNCTION dateadd(part text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
    SELECT d + n * CASE lower(part)
        WHEN 'yy' THEN interval '1 year' WHEN 'yyyy' THEN interval '1 year' WHEN 'year' THEN interval '1 year'
        WHEN 'm' THEN interval '1 month' WHEN 'mm' THEN interval '1 month' WHEN 'month' THEN interval '1 month'
        ELSE interval '1 day' END
$$;

CREATE OR REPLACE FUNCTION year(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT extract(year FROM d)::integer
$$;

-- T-SQL's cast of a date to int: days since 1900-01-01, rounded.
CREATE OR REPLACE FUNCTION days1900(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT round(extract(epoch FROM d - timestamp '1900-01-01') / 86400)::integer
$$;
DO $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = 'timestamp'::regtype AND casttarget = 'integer'::regtype) THEN
        CREATE CAST (timestamp AS integer) WITH FUNCTION days1900(timestamp);
    END IF;
END $$;

-- after the tables
-- Per asset its latest document row, by DocDate then ID.
CREATE OR REPLACE VIEW C_LastCARow AS
    SELECT DISTINCT ON (IDCRCapitalAssets) IDCRCapitalAssets, ID, DocDate
    FROM CADocRow ORDER BY IDCRCapitalAssets, DocDate DESC, ID DESC;
