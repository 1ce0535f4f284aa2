''' <summary>
''' Records the run of an application in a journal database through conn_journale and keeps a
''' separate debug text log. Startlog reads the application record and inserts a journal row that
''' starts now with no error. It stores the new journal number in m_journalid. InsertJournale uses
''' that number, so Startlog must run first. InsertJournale also echoes each message to the console.
''' StopLog sets the application's last-run time. Each database write opens and closes conn_journale
''' around itself. Writelog does not touch the database: it appends to the file named by
''' My.Settings.DebugFile, but only while the DebugMode setting is the string "True".
''' </summary>
Public Class clsLog
    Private m_journalid As Long
    Private m_applikationid As Long
    Private m_applikation As New EDKB16.edokadb.clsApplikation
    Private m_journal As New EDKB16.edokadb.clsJournal
    Private m_journaleintrag As New EDKB16.edokadb.clsJournaleintrag
    Sub Startlog(ByVal ApplicationID As Integer)

        m_applikation.iApplikationnr = New SqlTypes.SqlInt32(ApplicationID)
        m_applikation.cpMainConnectionProvider = conn_journale
        m_applikation.SelectOne()
        ' The id is taken from the record after SelectOne rather than from the argument, and is
        ' later copied into the journal row.
        m_applikationid = m_applikation.iApplikationnr.Value

        m_journal.daStart = New SqlTypes.SqlDateTime(Now)
        m_journal.iApplikationnr = New SqlTypes.SqlInt32(CInt(m_applikationid))
        m_journal.bFehlerhaft = New SqlTypes.SqlBoolean(False)
        m_journal.sFehlerbeschreibung = New SqlTypes.SqlString("")
        m_journal.cpMainConnectionProvider = conn_journale
        conn_journale.OpenConnection()
        m_journal.Insert()
        m_journalid = m_journal.iJournalnr.Value
        conn_journale.CloseConnection(True)

    End Sub

    Sub InsertJournale(ByVal Message As String)
        m_journaleintrag.iJournalnr = New SqlTypes.SqlInt32(CInt(m_journalid))
        m_journaleintrag.daDatumzeit = New SqlTypes.SqlDateTime(Now)
        m_journaleintrag.sEintrag = New SqlTypes.SqlString(Message)
        m_journaleintrag.cpMainConnectionProvider = conn_journale
        System.Console.WriteLine(Message)
        conn_journale.OpenConnection()
        m_journaleintrag.Insert()
        conn_journale.CloseConnection(True)
    End Sub

    Sub StopLog(ByVal applicationid As Integer)
        m_applikation.iApplikationnr = New SqlTypes.SqlInt32(applicationid)
        m_applikation.cpMainConnectionProvider = conn_journale
        m_applikation.SelectOne()
        m_applikation.daLastrun = New SqlTypes.SqlDateTime(Now)
        conn_journale.OpenConnection()
        m_applikation.Update()
        conn_journale.CloseConnection(True)
    End Sub

    Sub Writelog(ByVal Inhalt As String)

        ' DebugMode is compared as text, not as a Boolean, so only the exact string "True" turns
        ' file logging on.
        If My.Settings.DebugMode = "True" Then
            FileOpen(99, My.Settings.DebugFile, OpenMode.Append)
            ' Each entry is written as one line: the current time, a tab, then the message.
            WriteLine(99, Now.ToString & vbTab & Inhalt)
            FileClose(99)
        End If


    End Sub
End Class
