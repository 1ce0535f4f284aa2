-- The tables and stored procedures of EDKB16's three databases (documents, run journal and the
-- host system) for the SQL Server stand-in; see Program.vb for how a procedure block is run.

-- documents database
CREATE TABLE dokument_docm (dokument_docmnr INTEGER PRIMARY KEY, dokumentid VARCHAR(50) NOT NULL, status INT NOT NULL DEFAULT 0);
CREATE TABLE avq_schnittstelle (dokument_docmnr INTEGER PRIMARY KEY REFERENCES dokument_docm, obj_nr INT, obj_type_id INT, trig_obj_id VARCHAR(50), dok_status_id INT, dok_typ_id INT, script_id INT, instructions VARCHAR(4000));
CREATE TABLE mail (mailnr INTEGER PRIMARY KEY, email VARCHAR(255), betreff VARCHAR(255), meldung VARCHAR(1024), zeit DATETIME);

-- journal database
CREATE TABLE applikation (applikationnr INTEGER PRIMARY KEY, bezeichnung VARCHAR(50), lastrun DATETIME);
CREATE TABLE journal (journalnr INTEGER PRIMARY KEY, applikationnr INT NOT NULL REFERENCES applikation, start DATETIME, fehlerhaft BIT, fehlerbeschreibung VARCHAR(2048));
CREATE TABLE journaleintrag (journaleintragnr INTEGER PRIMARY KEY, journalnr INT NOT NULL REFERENCES journal, eintrag VARCHAR(2048), datumzeit DATETIME);

-- host system: the objects it knows, and what it has received
CREATE TABLE avq_objekt (obj_nr INTEGER PRIMARY KEY, bezeichnung VARCHAR(50));
CREATE TABLE avq_sst (sstnr INTEGER PRIMARY KEY, obj_nr INT NOT NULL REFERENCES avq_objekt, obj_type_id INT NOT NULL, trig_obj_id VARCHAR(50) NOT NULL, dok_status_id INT NOT NULL, dok_typ_id INT NOT NULL, script_id INT NOT NULL, instructions VARCHAR(4000), empfangen DATETIME);

-- procedure sp_avaloq_document_docm
SELECT dokument_docmnr, dokumentid FROM dokument_docm WHERE @fnkt = 1 AND status = @status ORDER BY dokument_docmnr;
UPDATE dokument_docm SET status = @status WHERE @fnkt = 2 AND dokument_docmnr = @dokument_docmnr;

-- procedure sp_avaloq_docm
SELECT obj_nr AS "@i_obj_nr", obj_type_id AS "@i_obj_type_id", trig_obj_id AS "@i_trig_obj_id", dok_status_id AS "@i_dok_status_id",
       dok_typ_id AS "@i_dok_typ_id", script_id AS "@i_script_id", instructions AS "@i_instructions"
  FROM avq_schnittstelle WHERE dokument_docmnr = @dokument_docmnr;
SELECT CASE WHEN EXISTS (SELECT 1 FROM avq_schnittstelle WHERE dokument_docmnr = @dokument_docmnr) THEN ''
       ELSE 'Keine Schnittstellendaten zu Dokument ' || @dokumentid END AS "@oreturn";

-- procedure SP_SendMail
INSERT INTO mail (email, betreff, meldung, zeit) VALUES (@email, @betreff, @meldung, datetime('now', 'localtime'));

-- procedure pr_Applikation_SelectOne
SELECT applikationnr, bezeichnung, lastrun FROM applikation WHERE applikationnr = @iapplikationnr;
SELECT 0 AS "@iErrorCode";

-- procedure pr_Applikation_Update
UPDATE applikation SET lastrun = @dalastrun WHERE applikationnr = @iapplikationnr;
SELECT 0 AS "@iErrorCode";

-- procedure pr_Journal_Insert
INSERT INTO journal (applikationnr, start, fehlerhaft, fehlerbeschreibung) VALUES (@iapplikationnr, @dastart, @bfehlerhaft, @sfehlerbeschreibung);
SELECT last_insert_rowid() AS "@ijournalnr", 0 AS "@iErrorCode";

-- procedure pr_Journaleintrag_Insert
INSERT INTO journaleintrag (journalnr, eintrag, datumzeit) VALUES (@ijournalnr, @seintrag, @dadatumzeit);
SELECT last_insert_rowid() AS "@ijournaleintragnr", 0 AS "@iErrorCode";

-- procedure pr_Journaleintrag_Update
UPDATE journaleintrag SET journalnr = @ijournalnr, eintrag = @seintrag, datumzeit = @dadatumzeit WHERE journaleintragnr = @ijournaleintragnr;
SELECT 0 AS "@iErrorCode";

-- procedure pr_Journaleintrag_Delete
DELETE FROM journaleintrag WHERE journaleintragnr = @ijournaleintragnr;
SELECT 0 AS "@iErrorCode";

-- procedure pr_Journaleintrag_SelectOne
SELECT journaleintragnr, journalnr, eintrag, datumzeit FROM journaleintrag WHERE journaleintragnr = @ijournaleintragnr;
SELECT 0 AS "@iErrorCode";

-- procedure pr_Journaleintrag_SelectAll
SELECT journaleintragnr, journalnr, eintrag, datumzeit FROM journaleintrag ORDER BY journaleintragnr;
SELECT 0 AS "@iErrorCode";

-- procedure sp_avaloq_sst
INSERT INTO avq_sst (obj_nr, obj_type_id, trig_obj_id, dok_status_id, dok_typ_id, script_id, instructions, empfangen)
VALUES (@i_obj_nr, @i_obj_type_id, @i_trig_obj_id, @i_dok_status_id, @i_dok_typ_id, @i_script_id, @i_instructions, datetime('now', 'localtime'));
