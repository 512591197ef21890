-- Stand-in for ODP.NET on MariaDB (stubs/Oracle.DataAccess): the Oracle functions that the SQL of the
-- Oracle back-end calls and MariaDB lacks, as Oracle-mode stored functions. Loaded by
-- scripts/start-db.sh after the schema, in sql_mode=ORACLE. Plain statements end with ';', PL/SQL
-- bodies with a line holding only '/'.

-- TO_DATE(text, format): Oracle's format elements mapped to STR_TO_DATE's
-- (YYYY, YY, MONTH, MON, MM, DD, HH24, HH12, HH, MI, SS, AM/PM).
CREATE OR REPLACE FUNCTION TO_DATE(p_text VARCHAR2, p_format VARCHAR2) RETURN DATE DETERMINISTIC AS
  v_format VARCHAR2(200);
BEGIN
  v_format := UPPER(p_format);
  v_format := REPLACE(v_format, 'YYYY', '%Y');
  v_format := REPLACE(v_format, 'YY', '%y');
  v_format := REPLACE(v_format, 'MONTH', '%M');
  v_format := REPLACE(v_format, 'MON', '%b');
  v_format := REPLACE(v_format, 'MM', '%m');
  v_format := REPLACE(v_format, 'DD', '%d');
  v_format := REPLACE(v_format, 'HH24', '%H');
  v_format := REPLACE(v_format, 'HH12', '%h');
  v_format := REPLACE(v_format, 'HH', '%h');
  v_format := REPLACE(v_format, 'MI', '%i');
  v_format := REPLACE(v_format, 'SS', '%s');
  v_format := REPLACE(v_format, 'AM', '%p');
  v_format := REPLACE(v_format, 'PM', '%p');
  RETURN STR_TO_DATE(p_text, v_format);
END;
/

-- NLSSORT(text, 'nls_sort = generic_m_ai'): the sort key of an accent- and case-insensitive
-- comparison. The text itself serves as its key, the database collation (utf8mb4_general_ci, which
-- the stand-in also gives each connection) comparing it without case or accents.
CREATE OR REPLACE FUNCTION NLSSORT(p_text VARCHAR2, p_params VARCHAR2) RETURN VARCHAR2 DETERMINISTIC AS
BEGIN
  RETURN p_text;
END;
/
