-- Anti-fraud bank files (TorsaTo AfTasks, ZALDALIN ImplMANAGEFILE): the transactions of a bank file taken into the link file
-- made without them (GenLinkFile), read by the manage-file lists and purged with their file (AfTasks.DeleteBankFile).
-- (DTSAFBANKFILE and the other DTSAF* tables are in dts.sql.)
CREATE TABLE DTSAFBANKFILEREJ (
  FILE_ID VARCHAR(37) NOT NULL,
  REJ_FILE_ID VARCHAR(37),
  HPNUM INT,
  POSITION INT,
  NO_ERR VARCHAR(64),
  MESS VARCHAR(2000)
);
