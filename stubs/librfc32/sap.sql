-- Stand-in for the SAP system behind the librfc32 stand-in: its data, as an SQLite script. The
-- stand-in builds its database from this script when the database file (RFC_STUB_DB) is missing.

-- The system itself and its users (PWDSTATE 1: the password has expired).
CREATE TABLE SYSTEM (SYSID TEXT, SYSNR TEXT, RELEASE TEXT);
INSERT INTO SYSTEM VALUES ('NSP', '00', '620');
CREATE TABLE USR02 (MANDT TEXT, BNAME TEXT, PASSCODE TEXT, PWDSTATE INTEGER);
INSERT INTO USR02 VALUES ('100', 'DEVELOPER', 'Secret1', 0), ('100', 'EXPIRED', 'Old1', 1),
                         ('200', 'DEVELOPER', 'Other2', 0);

-- Data dictionary: tables (TRANSP) and structures (INTTAB), and their fields. INTLEN and OFFSET
-- follow from INTTYPE and LENG (packed: LENG digits in LENG / 2 + 1 bytes; integers and floats
-- aligned to their size).
CREATE TABLE DD02L (TABNAME TEXT PRIMARY KEY, TABCLASS TEXT);
CREATE TABLE DD03L (TABNAME TEXT, FIELDNAME TEXT, POSITION INTEGER, KEYFLAG TEXT, INTTYPE TEXT,
                    LENG INTEGER, DECIMALS INTEGER DEFAULT 0, CHECKTABLE TEXT DEFAULT '',
                    DOMNAME TEXT DEFAULT '', ROLLNAME TEXT DEFAULT '', MEMORYID TEXT DEFAULT '',
                    LOWERCASE TEXT DEFAULT '', FIELDTEXT TEXT DEFAULT '');
INSERT INTO DD02L VALUES ('MARA', 'TRANSP'), ('MAKT', 'TRANSP'), ('ZRFC_TYPES', 'TRANSP'),
  ('T002', 'TRANSP'), ('FUNCT', 'TRANSP'), ('TCPIC', 'TRANSP'), ('RFC_FINT_P', 'INTTAB'),
  ('DFIES', 'INTTAB'), ('DDFIXVALUES', 'INTTAB'), ('RFC_DB_OPT', 'INTTAB'), ('RFC_DB_FLD', 'INTTAB'),
  ('TAB512', 'INTTAB'), ('BAPIRET2', 'INTTAB'), ('RFCTEST', 'INTTAB'), ('ABAPTEXT', 'INTTAB');
INSERT INTO DD03L (TABNAME, FIELDNAME, POSITION, KEYFLAG, INTTYPE, LENG, DECIMALS, CHECKTABLE, DOMNAME, ROLLNAME, MEMORYID, LOWERCASE, FIELDTEXT) VALUES
  ('MARA', 'MANDT', 1, 'X', 'C', 3, 0, 'T000', 'MANDT', 'MANDT', '', '', 'Client'),
  ('MARA', 'MATNR', 2, 'X', 'C', 18, 0, '', 'MATNR', 'MATNR', 'MAT', '', 'Material Number'),
  ('MARA', 'ERSDA', 3, '', 'D', 8, 0, '', 'DATUM', 'ERSDA', '', '', 'Created On'),
  ('MARA', 'MTART', 4, '', 'C', 4, 0, 'T134', 'MTART', 'MTART', 'MTA', '', 'Material Type'),
  ('MARA', 'MEINS', 5, '', 'C', 3, 0, 'T006', 'MEINS', 'MEINS', '', '', 'Base Unit of Measure'),
  ('MARA', 'BRGEW', 6, '', 'P', 13, 3, '', 'MENG13', 'BRGEW', '', '', 'Gross Weight'),
  ('MAKT', 'MANDT', 1, 'X', 'C', 3, 0, 'T000', 'MANDT', 'MANDT', '', '', 'Client'),
  ('MAKT', 'MATNR', 2, 'X', 'C', 18, 0, 'MARA', 'MATNR', 'MATNR', 'MAT', '', 'Material Number'),
  ('MAKT', 'SPRAS', 3, 'X', 'C', 1, 0, 'T002', 'SPRAS', 'SPRAS', '', '', 'Language Key'),
  ('MAKT', 'MAKTX', 4, '', 'C', 40, 0, '', 'TEXT40', 'MAKTX', '', 'X', 'Material Description'),
  ('ZRFC_TYPES', 'MANDT', 1, 'X', 'C', 3, 0, 'T000', 'MANDT', 'MANDT', '', '', 'Client'),
  ('ZRFC_TYPES', 'ID', 2, 'X', 'N', 4, 0, '', 'NUMC4', '', '', '', 'Entry Number'),
  ('ZRFC_TYPES', 'ENTRY_DATE', 3, '', 'D', 8, 0, '', 'DATUM', '', '', '', 'Entry Date'),
  ('ZRFC_TYPES', 'ENTRY_TIME', 4, '', 'T', 6, 0, '', 'UZEIT', '', '', '', 'Entry Time'),
  ('ZRFC_TYPES', 'AMOUNT', 5, '', 'P', 15, 2, '', 'WERT8', '', '', '', 'Amount'),
  ('ZRFC_TYPES', 'QUANTITY', 6, '', 'I', 10, 0, '', 'INT4', '', '', '', 'Quantity'),
  ('ZRFC_TYPES', 'RATE', 7, '', 'F', 16, 0, '', 'FLTP', '', '', '', 'Rate'),
  ('ZRFC_TYPES', 'HASH', 8, '', 'X', 4, 0, '', 'RAW4', '', '', '', 'Checksum'),
  ('ZRFC_TYPES', 'NOTE', 9, '', 'C', 20, 0, '', 'TEXT20', '', '', 'X', 'Note'),
  ('T002', 'SPRAS', 1, 'X', 'C', 1, 0, '', 'SPRAS', 'SPRAS', '', '', 'Language Key'),
  ('T002', 'LAISO', 2, '', 'C', 2, 0, '', 'LAISO', 'LAISO', '', '', 'ISO Language'),
  ('FUNCT', 'SPRAS', 1, 'X', 'C', 1, 0, 'T002', 'SPRAS', 'SPRAS', '', '', 'Language Key'),
  ('FUNCT', 'FUNCNAME', 2, 'X', 'C', 30, 0, '', 'RS38L_FNAM', '', '', '', 'Function Module'),
  ('FUNCT', 'PARAMETER', 3, 'X', 'C', 30, 0, '', 'RS38L_PAR_', '', '', '', 'Parameter'),
  ('FUNCT', 'KIND', 4, 'X', 'C', 1, 0, '', 'RS38L_KIND', '', '', '', 'Parameter Kind'),
  ('FUNCT', 'STEXT', 5, '', 'C', 79, 0, '', 'TEXT79', '', '', 'X', 'Short Text'),
  ('TCPIC', 'MANDT', 1, 'X', 'C', 3, 0, 'T000', 'MANDT', 'MANDT', '', '', 'Client'),
  ('TCPIC', 'LINE', 2, 'X', 'C', 72, 0, '', 'TEXT72', '', '', 'X', 'Line'),
  ('RFC_FINT_P', 'PARAMCLASS', 1, '', 'C', 1, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'PARAMETER', 2, '', 'C', 30, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'TABNAME', 3, '', 'C', 30, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'FIELDNAME', 4, '', 'C', 30, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'EXID', 5, '', 'C', 1, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'POSITION', 6, '', 'N', 4, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'OFFSET', 7, '', 'N', 6, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'INTLENGTH', 8, '', 'N', 6, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'DECIMALS', 9, '', 'N', 6, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'DEFAULT', 10, '', 'C', 21, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'PARAMTEXT', 11, '', 'C', 79, 0, '', '', '', '', '', ''),
  ('RFC_FINT_P', 'OPTIONAL', 12, '', 'C', 1, 0, '', '', '', '', '', ''),
  ('DDFIXVALUES', 'LOW', 1, '', 'C', 10, 0, '', '', '', '', '', ''),
  ('DDFIXVALUES', 'HIGH', 2, '', 'C', 10, 0, '', '', '', '', '', ''),
  ('DDFIXVALUES', 'OPTION', 3, '', 'C', 2, 0, '', '', '', '', '', ''),
  ('DDFIXVALUES', 'DDLANGUAGE', 4, '', 'C', 1, 0, '', '', '', '', '', ''),
  ('DDFIXVALUES', 'DDTEXT', 5, '', 'C', 60, 0, '', '', '', '', '', ''),
  ('RFC_DB_OPT', 'TEXT', 1, '', 'C', 72, 0, '', 'SO_TEXT', '', '', 'X', 'Text'),
  ('RFC_DB_FLD', 'FIELDNAME', 1, '', 'C', 30, 0, '', '', '', '', '', 'Field Name'),
  ('RFC_DB_FLD', 'OFFSET', 2, '', 'N', 6, 0, '', '', '', '', '', 'Offset'),
  ('RFC_DB_FLD', 'LENGTH', 3, '', 'N', 6, 0, '', '', '', '', '', 'Length'),
  ('RFC_DB_FLD', 'TYPE', 4, '', 'C', 1, 0, '', '', '', '', '', 'ABAP Type'),
  ('RFC_DB_FLD', 'FIELDTEXT', 5, '', 'C', 60, 0, '', '', '', '', 'X', 'Short Text'),
  ('TAB512', 'WA', 1, '', 'C', 512, 0, '', '', '', '', 'X', 'Work Area'),
  ('BAPIRET2', 'TYPE', 1, '', 'C', 1, 0, '', '', '', '', '', 'Message Type'),
  ('BAPIRET2', 'ID', 2, '', 'C', 20, 0, '', '', '', '', '', 'Message Class'),
  ('BAPIRET2', 'NUMBER', 3, '', 'N', 3, 0, '', '', '', '', '', 'Message Number'),
  ('BAPIRET2', 'MESSAGE', 4, '', 'C', 220, 0, '', '', '', '', 'X', 'Message Text'),
  ('RFCTEST', 'RFCFLOAT', 1, '', 'F', 16, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCCHAR1', 2, '', 'C', 1, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCINT2', 3, '', 's', 5, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCINT1', 4, '', 'b', 3, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCICHAR4', 5, '', 'C', 4, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCINT4', 6, '', 'I', 10, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCHEX3', 7, '', 'X', 3, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCCHAR2', 8, '', 'C', 2, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCTIME', 9, '', 'T', 6, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCDATE', 10, '', 'D', 8, 0, '', '', '', '', '', ''),
  ('RFCTEST', 'RFCDATA1', 11, '', 'C', 50, 0, '', '', '', '', 'X', ''),
  ('RFCTEST', 'RFCDATA2', 12, '', 'C', 50, 0, '', '', '', '', 'X', ''),
  ('ABAPTEXT', 'LINE', 1, '', 'C', 72, 0, '', '', '', '', 'X', 'Line');
INSERT INTO DD03L (TABNAME, FIELDNAME, POSITION, INTTYPE, LENG)
  SELECT 'DFIES', name, pos, type, leng FROM (SELECT 'TABNAME' AS name, 1 AS pos, 'C' AS type, 30 AS leng
  UNION ALL SELECT 'FIELDNAME', 2, 'C', 30 UNION ALL SELECT 'LANGU', 3, 'C', 1 UNION ALL SELECT 'POSITION', 4, 'N', 4
  UNION ALL SELECT 'OFFSET', 5, 'N', 6 UNION ALL SELECT 'DOMNAME', 6, 'C', 30 UNION ALL SELECT 'ROLLNAME', 7, 'C', 30
  UNION ALL SELECT 'CHECKTABLE', 8, 'C', 30 UNION ALL SELECT 'LENG', 9, 'N', 6 UNION ALL SELECT 'INTLEN', 10, 'N', 6
  UNION ALL SELECT 'OUTPUTLEN', 11, 'N', 6 UNION ALL SELECT 'DECIMALS', 12, 'N', 6 UNION ALL SELECT 'DATATYPE', 13, 'C', 4
  UNION ALL SELECT 'INTTYPE', 14, 'C', 1 UNION ALL SELECT 'REFTABLE', 15, 'C', 30 UNION ALL SELECT 'REFFIELD', 16, 'C', 30
  UNION ALL SELECT 'PRECFIELD', 17, 'C', 30 UNION ALL SELECT 'AUTHORID', 18, 'C', 3 UNION ALL SELECT 'MEMORYID', 19, 'C', 20
  UNION ALL SELECT 'LOGFLAG', 20, 'C', 1 UNION ALL SELECT 'MASK', 21, 'C', 20 UNION ALL SELECT 'MASKLEN', 22, 'N', 4
  UNION ALL SELECT 'CONVEXIT', 23, 'C', 5 UNION ALL SELECT 'HEADLEN', 24, 'N', 2 UNION ALL SELECT 'SCRLEN1', 25, 'N', 2
  UNION ALL SELECT 'SCRLEN2', 26, 'N', 2 UNION ALL SELECT 'SCRLEN3', 27, 'N', 2 UNION ALL SELECT 'FIELDTEXT', 28, 'C', 60
  UNION ALL SELECT 'REPTEXT', 29, 'C', 55 UNION ALL SELECT 'SCRTEXT_S', 30, 'C', 10 UNION ALL SELECT 'SCRTEXT_M', 31, 'C', 20
  UNION ALL SELECT 'SCRTEXT_L', 32, 'C', 40 UNION ALL SELECT 'KEYFLAG', 33, 'C', 1 UNION ALL SELECT 'LOWERCASE', 34, 'C', 1
  UNION ALL SELECT 'MAC', 35, 'C', 1 UNION ALL SELECT 'GENKEY', 36, 'C', 1 UNION ALL SELECT 'NOFORKEY', 37, 'C', 1
  UNION ALL SELECT 'VALEXI', 38, 'C', 1 UNION ALL SELECT 'NOAUTHCH', 39, 'C', 1 UNION ALL SELECT 'SIGN', 40, 'C', 1
  UNION ALL SELECT 'DYNPFLD', 41, 'C', 1 UNION ALL SELECT 'F4AVAILABL', 42, 'C', 1 UNION ALL SELECT 'COMPTYPE', 43, 'C', 1
  UNION ALL SELECT 'LFIELDNAME', 44, 'C', 132);

-- Table contents. Packed values are decimal text, raw values hex text.
CREATE TABLE MARA (MANDT TEXT, MATNR TEXT, ERSDA TEXT, MTART TEXT, MEINS TEXT, BRGEW TEXT);
INSERT INTO MARA VALUES ('100', 'PUMP-100', '20240131', 'FERT', 'PC', '12.500'),
  ('100', 'VALVE-200', '20231115', 'HALB', 'PC', '0.750'), ('100', 'PIPE-300', '20220701', 'ROH', 'M', '3.000'),
  ('200', 'PUMP-100', '20210505', 'FERT', 'PC', '99.000');
CREATE TABLE MAKT (MANDT TEXT, MATNR TEXT, SPRAS TEXT, MAKTX TEXT);
INSERT INTO MAKT VALUES ('100', 'PUMP-100', 'D', 'Pumpe'), ('100', 'PUMP-100', 'E', 'Pump'),
  ('100', 'VALVE-200', 'D', 'Ventil'), ('100', 'VALVE-200', 'E', 'Valve'), ('200', 'PUMP-100', 'D', 'Pumpe alt');
CREATE TABLE ZRFC_TYPES (MANDT TEXT, ID TEXT, ENTRY_DATE TEXT, ENTRY_TIME TEXT, AMOUNT TEXT,
                         QUANTITY INTEGER, RATE REAL, HASH TEXT, NOTE TEXT);
INSERT INTO ZRFC_TYPES VALUES ('100', '0001', '20240229', '235959', '-1234.56', 42, 0.5, 'DEADBEEF', 'first'),
  ('100', '0002', '19991231', '000001', '7.00', -7, 1.25E3, '00FF10A0', 'second');
CREATE TABLE T002 (SPRAS TEXT, LAISO TEXT);
INSERT INTO T002 VALUES ('D', 'DE'), ('E', 'EN'), ('F', 'FR');
CREATE TABLE TCPIC (MANDT TEXT, LINE TEXT);

-- Function modules: the directory (HANDLER names the stand-in's implementation), their
-- interfaces (PARAMCLASS I import, E export, T table, X exception; EXID u for a structure) and
-- the texts of their exceptions.
CREATE TABLE TFDIR (FUNCNAME TEXT PRIMARY KEY, HANDLER TEXT);
INSERT INTO TFDIR VALUES ('RFCPING', 'PING'), ('RFC_GET_FUNCTION_INTERFACE_P', 'INTERFACE'),
  ('DDIF_FIELDINFO_GET', 'FIELDINFO'), ('RFC_READ_TABLE', 'READ_TABLE'), ('Z_PELDEZA_RFC_READ_TABLE', 'READ_TABLE'),
  ('BAPI_TRANSACTION_COMMIT', 'COMMIT'), ('BAPI_TRANSACTION_ROLLBACK', 'ROLLBACK'),
  ('SUSR_LOGIN_CHECK_RFC', 'LOGIN_CHECK'), ('STFC_CONNECTION', 'CONNECTION'), ('STFC_STRUCTURE', 'STRUCTURE'),
  ('STFC_WRITE_TO_TCPIC', 'WRITE_TO_TCPIC');
CREATE TABLE FUPARAREF (FUNCNAME TEXT, PARAMCLASS TEXT, PARAMETER TEXT, TABNAME TEXT DEFAULT '',
                        EXID TEXT DEFAULT '', LENG INTEGER DEFAULT 0, DECIMALS INTEGER DEFAULT 0,
                        "DEFAULT" TEXT DEFAULT '', OPTIONAL TEXT DEFAULT '', PARAMTEXT TEXT DEFAULT '');
INSERT INTO FUPARAREF (FUNCNAME, PARAMCLASS, PARAMETER, TABNAME, EXID, LENG, "DEFAULT", OPTIONAL, PARAMTEXT) VALUES
  ('RFC_READ_TABLE', 'I', 'QUERY_TABLE', '', 'C', 30, '', '', 'Table read'),
  ('RFC_READ_TABLE', 'I', 'DELIMITER', '', 'C', 1, 'SPACE', 'X', 'Sign for indicating field limits in DATA'),
  ('RFC_READ_TABLE', 'I', 'NO_DATA', '', 'C', 1, 'SPACE', 'X', 'If <> SPACE, only FIELDS is filled'),
  ('RFC_READ_TABLE', 'I', 'ROWSKIPS', '', 'I', 10, '0', 'X', 'Rows to skip'),
  ('RFC_READ_TABLE', 'I', 'ROWCOUNT', '', 'I', 10, '0', 'X', 'Rows to read'),
  ('RFC_READ_TABLE', 'T', 'OPTIONS', 'RFC_DB_OPT', 'u', 0, '', 'X', 'Selection entries, "WHERE clauses"'),
  ('RFC_READ_TABLE', 'T', 'FIELDS', 'RFC_DB_FLD', 'u', 0, '', 'X', 'Names (in) and structure (out) of fields read'),
  ('RFC_READ_TABLE', 'T', 'DATA', 'TAB512', 'u', 0, '', '', 'Data read (out)'),
  ('RFC_READ_TABLE', 'X', 'TABLE_NOT_AVAILABLE', '', '', 0, '', '', 'Table not available'),
  ('RFC_READ_TABLE', 'X', 'OPTION_NOT_VALID', '', '', 0, '', '', 'Selection entries not valid'),
  ('RFC_READ_TABLE', 'X', 'FIELD_NOT_VALID', '', '', 0, '', '', 'Field not valid'),
  ('BAPI_TRANSACTION_COMMIT', 'I', 'WAIT', '', 'C', 1, 'SPACE', 'X', 'Wait for update'),
  ('BAPI_TRANSACTION_COMMIT', 'E', 'RETURN', 'BAPIRET2', 'u', 0, '', '', 'Return messages'),
  ('BAPI_TRANSACTION_ROLLBACK', 'E', 'RETURN', 'BAPIRET2', 'u', 0, '', '', 'Return messages'),
  ('SUSR_LOGIN_CHECK_RFC', 'I', 'BNAME', '', 'C', 12, 'SY-UNAME', 'X', 'User name'),
  ('SUSR_LOGIN_CHECK_RFC', 'X', 'WAIT', '', '', 0, '', '', ''),
  ('SUSR_LOGIN_CHECK_RFC', 'X', 'USER_LOCKED', '', '', 0, '', '', ''),
  ('SUSR_LOGIN_CHECK_RFC', 'X', 'PASSWORD_EXPIRED', '', '', 0, '', '', ''),
  ('STFC_CONNECTION', 'I', 'REQUTEXT', '', 'C', 255, '', '', 'Request text'),
  ('STFC_CONNECTION', 'E', 'ECHOTEXT', '', 'C', 255, '', '', 'Request text, echoed'),
  ('STFC_CONNECTION', 'E', 'RESPTEXT', '', 'C', 255, '', '', 'Response text'),
  ('STFC_STRUCTURE', 'I', 'IMPORTSTRUCT', 'RFCTEST', 'u', 0, '', '', 'Structure sent'),
  ('STFC_STRUCTURE', 'E', 'ECHOSTRUCT', 'RFCTEST', 'u', 0, '', '', 'Structure sent, echoed'),
  ('STFC_STRUCTURE', 'E', 'RESPTEXT', '', 'C', 255, '', '', 'Response text'),
  ('STFC_STRUCTURE', 'T', 'RFCTABLE', 'RFCTEST', 'u', 0, '', '', 'Rows sent, with the echo appended'),
  ('STFC_WRITE_TO_TCPIC', 'I', 'RESTART_QNR', '', 'C', 1, 'SPACE', 'X', 'Restart flag'),
  ('STFC_WRITE_TO_TCPIC', 'T', 'TCPICDAT', 'ABAPTEXT', 'u', 0, '', '', 'Lines written to TCPIC');
-- The custom read-table function that the library calls by default has RFC_READ_TABLE's interface.
INSERT INTO FUPARAREF SELECT 'Z_PELDEZA_RFC_READ_TABLE', PARAMCLASS, PARAMETER, TABNAME, EXID, LENG, DECIMALS,
  "DEFAULT", OPTIONAL, PARAMTEXT FROM FUPARAREF WHERE FUNCNAME = 'RFC_READ_TABLE' ORDER BY rowid;
CREATE TABLE FUNCT (SPRAS TEXT, FUNCNAME TEXT, PARAMETER TEXT, KIND TEXT, STEXT TEXT);
INSERT INTO FUNCT VALUES ('E', 'SUSR_LOGIN_CHECK_RFC', 'PASSWORD_EXPIRED', 'X', 'Password has expired'),
  ('E', 'SUSR_LOGIN_CHECK_RFC', 'USER_LOCKED', 'X', 'User is locked'),
  ('E', 'RFC_READ_TABLE', 'TABLE_NOT_AVAILABLE', 'X', 'Table not available');
