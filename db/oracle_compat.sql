-- Oracle functions the parts' SQL calls that MariaDB 10.11 (sql_mode=ORACLE) lacks, as stored functions.
-- Loaded first by db/server. The constructs that cannot be functions are rewritten in stubs/ADODB (SqlRewriter).
DELIMITER //

-- TRUNC(date): the day, at 00:00:00.
CREATE OR REPLACE FUNCTION TRUNC(p_date DATE) RETURN DATE DETERMINISTIC AS
BEGIN
  RETURN DATE(p_date);
END;
//

-- TO_DATE(text, Oracle format): the formats the parts use (YYYY, MM, DD, HH24, MI, SS).
CREATE OR REPLACE FUNCTION TO_DATE(p_text VARCHAR2, p_format VARCHAR2) RETURN DATE DETERMINISTIC AS
BEGIN
  RETURN STR_TO_DATE(p_text,
    REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(p_format,
      'YYYY', '%Y'), 'MM', '%m'), 'DD', '%d'), 'HH24', '%H'), 'MI', '%i'), 'SS', '%s'));
END;
//

-- TO_NCHAR(value): a value as text; a decimal number without trailing zeros (Oracle's 'TM' form; stubs/ADODB drops
-- the 'TM' argument).
CREATE OR REPLACE FUNCTION TO_NCHAR(p_value VARCHAR2) RETURN VARCHAR2 DETERMINISTIC AS
BEGIN
  IF p_value REGEXP '^-?[0-9]*\\.[0-9]+$' THEN
    RETURN TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM p_value));
  END IF;
  RETURN p_value;
END;
//

DELIMITER ;
