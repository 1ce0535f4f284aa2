Imports System.IO
Imports Xunit

''' <summary>Runs mono EDKB16.exe against the stand-in, as the scheduler does, and reads the databases.</summary>
Public Class BatchRunTests
    Private Const Known As String = "INSERT INTO applikation (applikationnr, bezeichnung) VALUES (16, 'EDKB16'); INSERT INTO avq_objekt (obj_nr) VALUES (1001), (1002);"
    ''' <summary>
    ''' Rows come back as their columns joined by "|", as the expectations show, so each expected
    ''' string is one avq_sst row, in the order it was sent.
    ''' </summary>
    Private Const Sent As String = "SELECT obj_nr, obj_type_id, trig_obj_id, dok_status_id, dok_typ_id, script_id, instructions FROM avq_sst ORDER BY sstnr"
    ''' <summary>
    ''' The subject is cut before its first colon, so "EDKB16 - Return 16: ..." becomes "EDKB16 -
    ''' Return 16". Line feeds in the body become spaces.
    ''' </summary>
    Private Const Mail As String = "SELECT email, substr(betreff, 1, instr(betreff, ':') - 1), replace(meldung, char(10), ' ') FROM mail"
    Private Const Statuses As String = "SELECT dokument_docmnr, status FROM dokument_docm"

    <Fact>
    Public Sub Accepted_documents_are_sent_journaled_mailed_and_logged_with_passwords_masked()
        Using server As New StandIn(Known & "
            INSERT INTO dokument_docm VALUES (1, 'DOK1', 0), (2, 'DOK2', 0), (3, 'DOK3', 2);
            INSERT INTO avq_schnittstelle VALUES (1, 1001, 5, 'T-1', 2, 310, 7, 'drucken'), (2, 1002, 6, 'T-2', 3, 320, 8, 'archivieren'),
                                                 (3, 1001, 5, 'T-3', 2, 310, 7, 'drucken');")
            Assert.Equal(0, server.RunProgram(debugMode:=True))

            ' Documents 1 and 2 start at 0 and end at 2. Document 3 already stands at 2, and its
            ' row T-3 is not sent, so it is not taken up again.
            Assert.Equal({"1|2", "2|2", "3|2"}, server.Query(Statuses))
            Assert.Equal({"1001|5|T-1|2|310|7|drucken", "1002|6|T-2|3|320|8|archivieren"}, server.Query(Sent))
            Assert.Equal({"16|1"}, server.Query("SELECT j.applikationnr, a.lastrun IS NOT NULL FROM journal j JOIN applikation a USING (applikationnr)"))
            Dim entries = server.Query("SELECT eintrag FROM journaleintrag ORDER BY journaleintragnr")
            ' Each entry lists obj_nr, obj_type_id, trig_obj_id, dok_status_id, script_id and
            ' instructions without dok_typ_id, so row 1 reads "1001 / 5 / T-1/ 2 / 7 / drucken"
            ' with no 310.
            Assert.Equal({"Start EDKB16", "Send_Data OK: Call_Params: 1001 / 5 / T-1/ 2 / 7 / drucken",
                          "Send_Data OK: Call_Params: 1002 / 6 / T-2/ 3 / 8 / archivieren", "Stop EDKB16"}, entries)
            OnlyMail(server, "Return 0", 2)

            Dim debugLog = File.ReadAllText(Path.Combine(server.Folder, "EDKB16_debug.txt"))
            Assert.Contains("EDOKA-Connection: Data Source=127.0.0.1," & server.Port, debugLog)
            ' The connection string is logged with its password masked, and the literal checked
            ' below must not appear anywhere in the log.
            Assert.Contains("Password=*****", debugLog)
            Assert.DoesNotContain("geheim", debugLog)
            Assert.Contains("Send_Data OK: Call_Params: 1002", debugLog)
        End Using
    End Sub

    <Fact>
    Public Sub A_refused_document_and_one_without_interface_data_stay_at_1_while_the_others_go_on()
        Using server As New StandIn(Known & "
            INSERT INTO dokument_docm VALUES (1, 'DOK1', 0), (2, 'DOK2', 0), (3, 'DOK3', 0);
            INSERT INTO avq_schnittstelle VALUES (1, 999, 5, 'T-1', 2, 310, 7, 'drucken'), (3, 1002, 5, 'T-3', 2, 310, 7, 'drucken');")
            Assert.Equal(0, server.RunProgram(debugMode:=False))

            ' Document 1 is refused by the host and document 2 has no interface row, so both stay
            ' at 1; document 3 still reaches 2 and is the one counted as correct.
            Assert.Equal({"1|1", "2|1", "3|2"}, server.Query(Statuses))
            Assert.Equal({"1002|5|T-3|2|310|7|drucken"}, server.Query(Sent))
            ' The entry spans lines, so line feeds are replaced before the checks on the call
            ' parameters and the host's message.
            Dim refused = server.Query("SELECT replace(eintrag, char(10), ' ') FROM journaleintrag WHERE eintrag LIKE 'Errror AVQ Send_Data%'")
            Assert.Single(refused)
            Assert.Contains("999 / 5 / T-1", refused(0))
            Assert.Contains("FOREIGN KEY constraint failed", refused(0))
            Dim mail = OnlyMail(server, "Return 16", 1)
            Assert.Contains("AVQ-Error: SQLite Error 19: 'FOREIGN KEY constraint failed'", mail)
            Assert.Contains("Dokument_docmnr: 2 Dokumentid:DOK2 Fehler:Keine Schnittstellendaten", mail)
        End Using
    End Sub

    <Fact>
    Public Sub A_lookup_error_is_mailed_as_a_failure_and_a_document_without_rows_is_skipped()
        Using server As New StandIn(Known & "
            INSERT INTO dokument_docm VALUES (1, 'DOK1', 0), (2, 'DOK2', 0), (3, 'DOK3', 0);
            INSERT INTO avq_schnittstelle VALUES (3, 1001, 5, 'T-3', 2, 310, 7, 'drucken');
-- procedure sp_avaloq_docm
SELECT obj_nr AS ""@i_obj_nr"", obj_type_id AS ""@i_obj_type_id"", trig_obj_id AS ""@i_trig_obj_id"", dok_status_id AS ""@i_dok_status_id"",
       dok_typ_id AS ""@i_dok_typ_id"", script_id AS ""@i_script_id"", instructions AS ""@i_instructions""
  FROM avq_schnittstelle WHERE dokument_docmnr = @dokument_docmnr;
SELECT CASE WHEN @dokumentid = 'DOK1' THEN 'Dokument gesperrt' ELSE '' END AS ""@oreturn"";")
            Assert.Equal(0, server.RunProgram(debugMode:=False))

            Assert.Equal({"1|1", "2|1", "3|2"}, server.Query(Statuses))
            Dim mail = OnlyMail(server, "Return 16", 1)
            Assert.Contains("Dokument_docmnr: 1 Dokumentid:DOK1 Fehler:Dokument gesperrt", mail)
        End Using
    End Sub

    ''' <summary>Asserts that the run sent one mail to the operators, with the given return and count, and returns it.</summary>
    Private Shared Function OnlyMail(server As StandIn, returnText As String, correct As Integer) As String
        Dim mails = server.Query(Mail)
        Assert.Single(mails)
        Assert.StartsWith("edoka-betrieb@localhost|EDKB16 - " & returnText & "|", mails(0))
        Assert.Contains("Anzahl korrekt verarbeitet: " & correct, mails(0))
        Return mails(0)
    End Function
End Class
