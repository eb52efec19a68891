-- Transcoding tables kept by the stand-in stubs/TranscodageLib (CTranscodage): a table, its input (SENS 1) and
-- output (SENS 0) columns numbered from 1, and its correspondences. INPUT and OUTPUT hold the column values joined
-- with '|' in column order (as DALLEMEX reads them directly). Lengths: name 20, description 50, input 255,
-- output 2000 (Sage.SCPSServer Transco.svc.cs).
CREATE TABLE XC_TABLES (
  ID_TABLE       INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  NOM            VARCHAR(20) NOT NULL UNIQUE,
  DESCRIPTION    VARCHAR(50),
  LASTACTIONUSER VARCHAR(50)
);

CREATE TABLE XC_COLUMNS (
  ID_TABLE  INT NOT NULL,
  ID_COLUMN INT NOT NULL,
  NOM       VARCHAR(20) NOT NULL,
  SENS      INT NOT NULL,
  PRIMARY KEY (ID_TABLE, ID_COLUMN)
);

CREATE TABLE XC_TRANSCO (
  ID_TABLE       INT NOT NULL,
  INPUT          VARCHAR(255) NOT NULL,
  OUTPUT         VARCHAR(2000),
  LASTACTIONUSER VARCHAR(50),
  PRIMARY KEY (ID_TABLE, INPUT)
);
