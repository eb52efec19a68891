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

-- The format families and formats of the projects below (ApifmtFamilyList, ApifmtFormatList; a project names its
-- family and format by id, 0 for none): the bank statements and reports, the transfers; the formats by the codes
-- the statement import (camt.053, camt.054, pain.002, MT940) and the anti-fraud workflows (CFONB 160 transfers,
-- VIR_160) give them. Ids from 2, clear of the tester's start data (scripts/data/client.sql).
INSERT INTO FMTFAMTYPE (ID, NAME, DESCRIPTION) VALUES (2, 'STMT', 'Bank statements and reports'), (3, 'VIR', 'Transfers');
INSERT INTO FMTFORMAT (ID, NAME, DESCRIPTION) VALUES (2, 'CAMT053', 'camt.053 bank to customer statement'),
  (3, 'CAMT054', 'camt.054 debit / credit notification'), (4, 'PAIN002', 'pain.002 payment status report'),
  (5, 'MT940', 'MT940 customer statement'), (6, 'VIR_160', 'CFONB 160 transfers');

-- The works that the DTS server and its workers run: product DTS (statement imports of camt.053 / camt.054 /
-- pain.002, statement reports, exports and editions) and RALMEDEX (payment requests of PayPostTrn to payment_list XML).
INSERT INTO FMTPRODUCT (ID, NAME, DESCRIPTION) VALUES (2, 'DTS', 'DTS'), (3, 'RALMEDEX', 'RALMEDEX');
INSERT INTO FMTPROJECT (ID, PRODUCTID, NAME, DESCRIPTION, FAMILYID, FORMATID) VALUES (1, 2, 'XML_CAMT053', 'XML_CAMT053', 2, 2),
  (2, 2, 'XML_CAMT054', 'XML_CAMT054', 2, 3), (3, 2, 'XMLB2C', 'XMLB2C', 2, 4), (4, 2, 'STMT_REPORT', 'STMT_REPORT', 2, 0),
  (5, 2, 'XML', 'XML', 2, 0), (6, 2, 'MT940', 'MT940', 2, 5), (7, 2, 'RDC_EDITION', 'RDC_EDITION', 2, 0), (8, 3, 'DTSPAY', 'DTSPAY', 3, 0);
INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) VALUES (1, 'CAMT053_2_NEXTBKMVT', 'CAMT053_2_NEXTBKMVT'),
  (2, 'CAMT054_2_NEXTBKMVT', 'CAMT054_2_NEXTBKMVT'), (3, 'PAIN002_2_NEXTBKMVT', 'PAIN002_2_NEXTBKMVT'),
  (4, 'ACCOUNT_VISU_CTRL', 'ACCOUNT_VISU_CTRL'), (4, 'ACCOUNT_VISU_DET', 'ACCOUNT_VISU_DET'),
  (4, 'COMP_VISU_CTRL', 'COMP_VISU_CTRL'), (4, 'BIC_VISU_CTRL', 'BIC_VISU_CTRL'), (4, 'COMP_VISU_DET', 'COMP_VISU_DET'),
  (4, 'BIC_VISU_DET', 'BIC_VISU_DET'), (4, 'RELOP_VISU_DET', 'RELOP_VISU_DET'),
  (5, 'DBDTSACCTSTMT_TO_XML', 'DBDTSACCTSTMT_TO_XML'), (5, 'DBDTSACCTRPT_TO_XML', 'DBDTSACCTRPT_TO_XML'),
  (5, 'DBDTSACCTNTF_TO_XML', 'DBDTSACCTNTF_TO_XML'), (6, 'DBDTSACCTSTMT_TO_MT940', 'DBDTSACCTSTMT_TO_MT940'),
  (7, 'RDC_MOVEMENT_EDITION', 'RDC_MOVEMENT_EDITION'), (7, 'RDC_STATEMENT_EDITION', 'RDC_STATEMENT_EDITION'),
  (7, 'INT_MOVEMENT_EDITION', 'INT_MOVEMENT_EDITION'), (7, 'RELOP_MOVEMENT_EDITION', 'RELOP_MOVEMENT_EDITION'),
  (7, 'RELOP_STATEMENT_EDITION', 'RELOP_STATEMENT_EDITION'), (8, 'JSONPYSXA_TO_XMLPYDTS', 'JSONPYSXA_TO_XMLPYDTS');

-- Product U2 of the apifmt console (/PRD:U2) with its file generation work; fixed ids clear of those the start and
-- test data give.
INSERT INTO FMTPRODUCT (ID, NAME, DESCRIPTION) VALUES (100, 'U2', 'U2');
INSERT INTO FMTPROJECT (ID, PRODUCTID, NAME, DESCRIPTION) VALUES (100, 100, 'FILES', 'U2 files');
INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) VALUES (100, 'FILE_GENERATION', 'File generation for U2');

-- The anti-fraud bank files (product RALMEDEX, one project per format): the work DEMAT reads the transactions of a
-- bank file of the format (AfTasks.ExecDematBankFile), DelRejet writes a link file of some of them (MANAGEFILE), here
-- for the CFONB 160 transfers (VIR_160).
INSERT INTO FMTPROJECT (ID, PRODUCTID, NAME, DESCRIPTION, FAMILYID, FORMATID) VALUES (301, 3, 'VIR_160', 'VIR_160', 3, 6);
INSERT INTO FMTWORK (ID, PROJECTID, NAME, DESCRIPTION) VALUES (301, 301, 'DEMAT', 'DEMAT'), (302, 301, 'DelRejet', 'DelRejet');

-- The same format under product DTS (ZALDALIN MANAGEFILE): the printed edition of a bank file (PayManageFileEdition),
-- the work that TorsaTo.Service/config/dts_editions.xml names for the format, EDITION, and DelRejet, the link file
-- of the transfers whose execution date was changed, one run per date (PayManageGenLinkFile).
INSERT INTO FMTPROJECT (ID, PRODUCTID, NAME, DESCRIPTION, FAMILYID, FORMATID) VALUES (302, 2, 'VIR_160', 'VIR_160', 3, 6);
INSERT INTO FMTWORK (ID, PROJECTID, NAME, DESCRIPTION) VALUES (303, 302, 'EDITION', 'EDITION'), (304, 302, 'DelRejet', 'DelRejet');

-- The works of the payment file generation (ZALDALIN CONSTITUTE.GeneratePayFile; stand-in: PayFileWork): per payment
-- type the intermediate file of the transactions, DTS/DTSPAY/DB_TO_PAYFILE_<type> (DOM and INT: treasury, VDOM, VINT,
-- PREL), and the payment file of an intermediate file, DTS/DTSPAY/PAYFILE, that a payment profile names (variables
-- Vtformatproject / Vtformatwork, Vdformat..., Viformat..., Prformat...).
INSERT INTO FMTPROJECT (ID, PRODUCTID, NAME, DESCRIPTION, FAMILYID) VALUES (9, 2, 'DTSPAY', 'Payment files', 3);
INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) VALUES
  (9, 'DB_TO_PAYFILE_DOM', 'Domestic treasury transfers to generate'),
  (9, 'DB_TO_PAYFILE_INT', 'International treasury transfers to generate'),
  (9, 'DB_TO_PAYFILE_VDOM', 'Domestic transfers to generate'),
  (9, 'DB_TO_PAYFILE_VINT', 'International transfers to generate'),
  (9, 'DB_TO_PAYFILE_PREL', 'Direct debits to generate'),
  (9, 'PAYFILE', 'Payment file');
