-- Catalogue of the format conversion / printing engine, kept by its stand-in stubs/CFFMTMODLib (CFFmtRun):
-- products, format families, formats, projects (per product), works (per project) and the tasks of each work.
CREATE TABLE FMTPRODUCT (
  ID          INT NOT NULL PRIMARY KEY,
  NAME        VARCHAR(64) NOT NULL UNIQUE,
  DESCRIPTION VARCHAR(255)
);

CREATE TABLE FMTFAMTYPE (
  ID          INT NOT NULL PRIMARY KEY,
  NAME        VARCHAR(64) NOT NULL,
  DESCRIPTION VARCHAR(255)
);

CREATE TABLE FMTFORMAT (
  ID          INT NOT NULL PRIMARY KEY,
  NAME        VARCHAR(64) NOT NULL,
  DESCRIPTION VARCHAR(255)
);

CREATE TABLE FMTPROJECT (
  ID          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PRODUCTID   INT NOT NULL,
  NAME        VARCHAR(64) NOT NULL,
  DESCRIPTION VARCHAR(255),
  LICENCE     VARCHAR(64),
  PRJTYPE     INT DEFAULT 0 NOT NULL,
  FAMILYID    INT DEFAULT 0 NOT NULL,
  FORMATID    INT DEFAULT 0 NOT NULL,
  ORIGINID    INT DEFAULT 0 NOT NULL,
  UNIQUE (PRODUCTID, NAME)
);

CREATE TABLE FMTWORK (
  ID          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PROJECTID   INT NOT NULL,
  NAME        VARCHAR(64) NOT NULL,
  DESCRIPTION VARCHAR(255),
  EXENAME     VARCHAR(255),
  ORIGINID    INT DEFAULT 0 NOT NULL,
  WORKTYPE    INT DEFAULT 0 NOT NULL,
  VERSION     VARCHAR(64),
  UNIQUE (PROJECTID, NAME)
);

CREATE TABLE FMTTASK (
  WORKID      INT NOT NULL,
  TASKNUM     INT NOT NULL,
  NAME        VARCHAR(64) NOT NULL,
  PARAM       VARCHAR(4000),
  OPTIONS     VARCHAR(255),
  PRIMARY KEY (WORKID, TASKNUM)
);

-- The works of the payment file generation (ZALDALIN CONSTITUTE.GeneratePayFile; stand-in: PayFileWork): per payment
-- type the intermediate file of the transactions, DTS/DTSPAY/DB_TO_PAYFILE_<type> (DOM and INT: treasury, VDOM, VINT,
-- PREL), and the payment file of an intermediate file, DTS/DTSPAY/PAYFILE, that a payment profile names (variables
-- Vtformatproject / Vtformatwork, Vdformat..., Viformat..., Prformat...).
INSERT INTO FMTPRODUCT (ID, NAME, DESCRIPTION) VALUES (4, 'DTS', 'Data transfer');
INSERT INTO FMTPROJECT (ID, PRODUCTID, NAME, DESCRIPTION) VALUES (100, 4, 'DTSPAY', 'Payment files');
INSERT INTO FMTWORK (ID, PROJECTID, NAME, DESCRIPTION) VALUES
  (100, 100, 'DB_TO_PAYFILE_DOM', 'Domestic treasury transfers to generate'),
  (101, 100, 'DB_TO_PAYFILE_INT', 'International treasury transfers to generate'),
  (102, 100, 'DB_TO_PAYFILE_VDOM', 'Domestic transfers to generate'),
  (103, 100, 'DB_TO_PAYFILE_VINT', 'International transfers to generate'),
  (104, 100, 'DB_TO_PAYFILE_PREL', 'Direct debits to generate'),
  (105, 100, 'PAYFILE', 'Payment file');
