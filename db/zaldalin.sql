-- Payments library (002_ZALDALIN): the tables of its "bare" family (ENTITE, MANDAT, VIR_RECCUR ...) that its list, recurrence
-- and settings jobs read and write, and the settings tables its helpers (TOOLS) read: profile variables, list
-- options, entity modules, notifications, base URLs, the BIC directory, filters, export models and distribution
-- schemas. The DTSPAY* / DTSAF* tables of the DTS server are in dts.sql, DTSPAYPARTIES / DTSPAYCPTE in dallemex.sql,
-- UM_* in umapi.sql, XC_* in transco.sql, FMT* in fmt.sql.

-- entities (VPNAME), their central entity (NAME_CP), partner type and calendar
CREATE TABLE ENTITE (
  VPNAME VARCHAR(128) NOT NULL PRIMARY KEY,
  NOM VARCHAR(255),
  NAME_CP VARCHAR(128),
  TYPE_PARTENAIRE INT,
  CAL VARCHAR(50)
);

-- modules an entity holds (PAYMDTE: the mandates)
CREATE TABLE ENTITEMODULE (
  VPNAME VARCHAR(128) NOT NULL,
  MODULE VARCHAR(32) NOT NULL,
  PRIMARY KEY (VPNAME, MODULE)
);

-- display options of a list of a service for an entity (1 = on)
CREATE TABLE OPTVIEWLIST (
  SERVICE VARCHAR(32) NOT NULL,
  LIST VARCHAR(32) NOT NULL,
  VPNAME VARCHAR(128) NOT NULL,
  DIRTYREAD SMALLINT DEFAULT 0 NOT NULL,
  ONLYSEARCH SMALLINT DEFAULT 0 NOT NULL,
  PRIMARY KEY (SERVICE, LIST, VPNAME)
);

-- variables of the payment profiles (PROFIL_PAY.PROFORMNAME): Viformatproject, Vicset ...
CREATE TABLE PROFIL_PAY_VAR (
  PROFORMNAME VARCHAR(128) NOT NULL,
  VARNAME VARCHAR(128) NOT NULL,
  VARVALUE VARCHAR(2000),
  PRIMARY KEY (PROFORMNAME, VARNAME)
);

-- notifications an entity can attach to its automatic procedures
CREATE TABLE NOTIFICATION (
  IDNOTIF BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LABEL VARCHAR(255),
  VPNAME VARCHAR(128) NOT NULL
);

-- base URLs of a service for an entity (PARAMETERS)
CREATE TABLE URL (
  IDURL BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  URLBASE VARCHAR(1024) NOT NULL,
  SERVICE VARCHAR(32) NOT NULL,
  VPNAME VARCHAR(128) NOT NULL
);

-- bank directory: a BIC, its country and the bank identifier its IBANs carry
CREATE TABLE BIC (
  BIC VARCHAR(11) NOT NULL PRIMARY KEY,
  CODEPAYS CHAR(2),
  IDBANK VARCHAR(20)
);

-- list filters of an entity (per data type and level) and their conditions
CREATE TABLE FILTERPAY (
  IDFILTER BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LABEL VARCHAR(255),
  VPNAME VARCHAR(128) NOT NULL,
  TYPETRANS VARCHAR(10),
  FILTERLEVEL VARCHAR(10)
);

CREATE TABLE ELEMENTPAY (
  IDFILTER BIGINT NOT NULL,
  SELECTION VARCHAR(4000),
  NATURE VARCHAR(50),
  TYPE VARCHAR(50)
);

-- export models of an entity
CREATE TABLE PATTERNEXP (
  PID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LABEL VARCHAR(255),
  VPNAME VARCHAR(128) NOT NULL,
  TYPEDATA INT,
  TYPETRANS INT,
  DEFAULTPATTERN SMALLINT DEFAULT 0,
  DATE_TIME_CREAT DATETIME,
  RANDOM BIGINT
);

-- distribution schemas of an entity
CREATE TABLE RP_SCHEMA (
  IDSCH BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LIBELLE VARCHAR(255),
  VPNAME VARCHAR(128) NOT NULL,
  VIR_TYPE INT
);

-- direct-debit mandates
CREATE TABLE MANDAT (
  IDMANDAT BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  VPNAME VARCHAR(128) NOT NULL,
  REFERENCE VARCHAR(35),
  IDCREAN VARCHAR(35),
  PAYE VARCHAR(128),
  PAYEUR VARCHAR(128)
);

-- recurrent transactions and their due dates
CREATE TABLE VIR_RECCUR (
  IDTRSVIRRECCUR BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  VPNAME VARCHAR(128) NOT NULL,
  VIR_TYPE INT,
  PAYE VARCHAR(128),
  ACCT_FROM VARCHAR(64),
  BENEF_NAME VARCHAR(128),
  IDMANDAT BIGINT,
  REFERENCE VARCHAR(35),
  AMOUNT DECIMAL(18,3),
  CURRENCY_AMOUNT CHAR(3),
  REC_TYPE INT,
  REC_INTERVAL INT,
  REC_START_DATE DATETIME,
  REC_END_DATE DATETIME,
  STOPVIR INT
);

CREATE TABLE ECHEANCE (
  IDTRSVIRRECCUR BIGINT NOT NULL,
  IDTRSVIR BIGINT,
  RANK INT,
  DATE_ECHEANCE DATETIME,
  STATUS INT,
  VPNAME VARCHAR(128)
);

-- DTSPAYSetTabEnv(type, where, rule, entity, ''): the text of the subquery of the transactions a remittance is made of
-- (CONSTITUTE.CreateRemise splices it as "(<text>) TABENV ... VIR.IDTRSVIR = TABENV.IDTRSVIR"): the IDTRSVIR of the
-- entity's transactions of that type (1 vts .. 6 prelev) left ready by the import check (status 1), filtered by the
-- caller's where text on the aliases VIR (DTSPAYVIR) and CPTE (DTSPAYCPTE, the debited account).
DELIMITER //
CREATE FUNCTION DTSPAYSetTabEnv(p_type INT, p_where VARCHAR2, p_req INT, p_vpname VARCHAR2, p_other VARCHAR2) RETURN VARCHAR2 DETERMINISTIC AS
BEGIN
  RETURN 'SELECT VIR.IDTRSVIR FROM DTSPAYVIR VIR, DTSPAYCPTE CPTE ' || p_where || ' AND VIR.VPNAME = ''' ||
    REPLACE(p_vpname, '''', '''''') || ''' AND VIR.VIR_TYPE = ' || p_type || ' AND VIR.STATUS = 1';
END;
//
DELIMITER ;

-- The library reads the DTS tables under their bare names too (VIR for DTSPAYVIR, BENEF for DTSPAYBENEF, ...):
-- each bare name is a view of its DTS table, so both show the same rows.
CREATE VIEW VIR AS SELECT * FROM DTSPAYVIR;
CREATE VIEW BENEF AS SELECT * FROM DTSPAYBENEF;
