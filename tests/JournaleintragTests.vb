Imports System.Data.SqlTypes
Imports EDKB16.edokadb
Imports Xunit

Public Class JournaleintragTests
    ''' <summary>
    ''' Journals 1 and 2 exist for application 16, so an entry for journal 99 breaks the foreign
    ''' key.
    ''' </summary>
    Private Const Seed As String = "INSERT INTO applikation (applikationnr) VALUES (16); INSERT INTO journal (journalnr, applikationnr) VALUES (1, 16), (2, 16);"

    Private Shared Function OpenProvider(server As StandIn) As clsConnectionProvider
        ' The connection is opened once here. Entries given the provider through
        ' cpMainConnectionProvider drop their own connection and neither open nor close this one,
        ' so it must be open before they run.
        Dim provider As New clsConnectionProvider With {.sConnectionString = server.ConnectionString()}
        provider.OpenConnection()
        Return provider
    End Function

    <Fact>
    Public Sub Insert_SelectOne_Update_SelectAll_and_Delete_reach_the_journal_database()
        Using server As New StandIn(Seed)
            Dim provider = OpenProvider(server)
            Dim entry As New clsJournaleintrag With {.cpMainConnectionProvider = provider, .iJournalnr = New SqlInt32(1),
                .sEintrag = New SqlString("Start EDKB16"), .daDatumzeit = New SqlDateTime(New DateTime(2026, 12, 1, 8, 30, 0))}
            Assert.True(entry.Insert())
            ' Insert fills in the new entry's key, which the later steps use.
            Dim key = entry.iJournaleintragnr.Value

            Dim reread As New clsJournaleintrag With {.cpMainConnectionProvider = provider, .iJournaleintragnr = New SqlInt32(key)}
            Assert.Equal(1, reread.SelectOne().Rows.Count)
            Assert.Equal(1, reread.iJournalnr.Value)
            Assert.Equal("Start EDKB16", reread.sEintrag.Value)
            Assert.Equal(New DateTime(2026, 12, 1, 8, 30, 0), reread.daDatumzeit.Value)

            reread.iJournalnr = New SqlInt32(2)
            reread.sEintrag = New SqlString("Stop EDKB16")
            Assert.True(reread.Update())
            Assert.Equal({key & "|2|Stop EDKB16"}, server.Query("SELECT journaleintragnr, journalnr, eintrag FROM journaleintrag"))
            ' The first object still holds journal 1 in its fields, but SelectAll reads the table,
            ' so it sees the update made through reread.
            Assert.Equal("Stop EDKB16", entry.SelectAll().Rows(0)("eintrag"))

            Assert.True(entry.Delete())
            Assert.Empty(server.Query("SELECT * FROM journaleintrag"))
            provider.CloseConnection(True)
        End Using
    End Sub

    <Fact>
    Public Sub A_procedure_error_reaches_the_caller_wrapped()
        Using server As New StandIn(Seed)
            Dim entry As New clsJournaleintrag With {.cpMainConnectionProvider = OpenProvider(server), .iJournalnr = New SqlInt32(99), .sEintrag = New SqlString("x")}
            Dim ex = Assert.Throws(Of Exception)(Function() entry.Insert())
            ' The procedure's error arrives as the inner exception, under a message that names the
            ' class and method.
            Assert.Equal("clsJournaleintrag::Insert::Error occured.", ex.Message)
            Assert.Contains("FOREIGN KEY constraint failed", ex.InnerException.Message)
        End Using
    End Sub
End Class
