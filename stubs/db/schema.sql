-- Stand-in for the store system's database, which is not part of this project: only the tables and
-- columns that csReplication names, plus MXPRDCFI, a plain table to replicate. The same script makes
-- the store's database (cs_cardapio) and the replica (cs_replica, run as maxrpl so that it owns the
-- tables), as a restored backup of the store would be. Every table ends with SR_RECNO UNIQUE.
DROP TABLE IF EXISTS MXRPLCFI, MXCTRCFI, MXCFGCFI, MXDICCFI, MXEMRCFI, MXLISCFI, MXIMACFI, MXRFSCFI, MXTRSCFI, MXPRDCFI;

-- The change log: table, its row's SR_RECNO, I/U/D/T, 'P' once replayed, and when (DD/MM/YYYY HH24:MI:SS).
CREATE TABLE MXRPLCFI (CFITABRPL varchar(8) NOT NULL DEFAULT '', CFIKEYRPL varchar(15) NOT NULL DEFAULT '',
  CFIOPERPL char(1) NOT NULL DEFAULT '', CFISTARPL char(1) NOT NULL DEFAULT '', CFIDTPRPL varchar(19) NOT NULL DEFAULT '',
  SR_RECNO serial UNIQUE);
-- The store's control row: number, name, serial, and the replica's host, port and database.
CREATE TABLE MXCTRCFI (CFINLJCTR integer NOT NULL DEFAULT 0, CFINOMCTR varchar(40) NOT NULL DEFAULT '',
  CFISERCTR varchar(20) NOT NULL DEFAULT '', CFIRENCTR varchar(60) NOT NULL DEFAULT '', CFIRPOCTR integer NOT NULL DEFAULT 0,
  CFIRBDCTR varchar(40) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);
-- Settings: CFIURPCFG marks a database that takes replication, CFIRPLCFG is the switch (S/N).
CREATE TABLE MXCFGCFI (CFICMPCFG varchar(9) NOT NULL DEFAULT '', CFIVALCFG varchar(60) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);
-- The data dictionary: field, type (C, N, D, M, B), size, decimals, and '2' for a field in use.
CREATE TABLE MXDICCFI (CFINOMDIC varchar(9) NOT NULL DEFAULT '', CFITIPDIC char(1) NOT NULL DEFAULT '',
  CFITAMDIC integer NOT NULL DEFAULT 0, CFIDECDIC integer NOT NULL DEFAULT 0, CFISTADIC char(1) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);
CREATE TABLE MXEMRCFI (CFIQTREMR integer NOT NULL DEFAULT 0, CFIQUPEMR integer NOT NULL DEFAULT 0, SR_RECNO serial UNIQUE);
CREATE TABLE MXLISCFI (CFICODLIS varchar(10) NOT NULL DEFAULT '', CFIESPLIS varchar(60) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);
CREATE TABLE MXIMACFI (CFICODIMA varchar(10) NOT NULL DEFAULT '', CFIBINIMA bytea, SR_RECNO serial UNIQUE);
CREATE TABLE MXRFSCFI (CFICODRFS varchar(10) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);
CREATE TABLE MXTRSCFI (CFICODTRS varchar(10) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);
CREATE TABLE MXPRDCFI (CFICODPRD varchar(10) NOT NULL DEFAULT '', CFIDESPRD varchar(60) NOT NULL DEFAULT '',
  CFIPREPRD numeric(12,2) NOT NULL DEFAULT 0, CFIOBSPRD varchar(40) NOT NULL DEFAULT '', SR_RECNO serial UNIQUE);

INSERT INTO MXCTRCFI (CFINLJCTR, CFINOMCTR, CFISERCTR, CFIRENCTR, CFIRPOCTR, CFIRBDCTR)
  VALUES (7, 'Loja Centro', 'CS-000123', '127.0.0.1', 5432, 'cs_replica');
INSERT INTO MXCFGCFI (CFICMPCFG, CFIVALCFG) VALUES ('CFIURPCFG', 'S'), ('CFIRPLCFG', 'N');
INSERT INTO MXDICCFI (CFINOMDIC, CFITIPDIC, CFITAMDIC, CFIDECDIC, CFISTADIC) VALUES ('CFICODPRD', 'C', 10, 0, '2'),
  ('CFIDESPRD', 'C', 60, 0, '2'), ('CFIPREPRD', 'N', 12, 2, '2'), ('CFIOBSPRD', 'C', 40, 0, '2');
INSERT INTO MXEMRCFI (CFIQTREMR, CFIQUPEMR) VALUES (10, 2), (5, 1);
