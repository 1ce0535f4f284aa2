' Runs the stored-procedure calls of a batch job against the edoka connection and sends its
' closing mail. Get_Edoka_data reads rows from sp_avaloq_document_docm with function code 1 into
' EDOKA_Data. Get_AVQ_Data fills AVQ_Data for one document number and id from sp_avaloq_docm.
' Set_Status writes a status back through sp_avaloq_document_docm with function code 2. Errors
' reported by sp_avaloq_docm are collected in Globals.MailBody, and Sendmail puts that text into
' the error mail. Exceptions are written with Writelog and rethrown wrapped, except in Sendmail,
' which returns False instead.
Imports System.Data.SqlClient


Public Class clsDB
    ''' <summary>
    ''' Filled by Get_Edoka_data and never cleared in this class, so each further call adds its rows
    ''' to those already held.
    ''' </summary>
    Public EDOKA_Data As DataTable = New DataTable
    ''' <summary>
    ''' Cleared at the start of Get_AVQ_Data and Set_Status, so it holds at most the result of the
    ''' latest fetch.
    ''' </summary>
    Public AVQ_Data As DataTable = New DataTable
    ''' <summary>
    ''' Used here only through Writelog, which writes to the debug file when debug mode is on.
    ''' </summary>
    Private m_log As clsLog = New clsLog

    Public Sub Get_Edoka_data()

        Dim sqlCmp_Commands As New SqlCommand  'läuft auf edoka (Stucklistengenerierung)
        Dim sqlCon As SqlConnection = New SqlConnection(sConnectionString_edoka)
        Dim sqlDap As SqlDataAdapter = New SqlDataAdapter(sqlCmp_Commands)

        sqlCmp_Commands.CommandText = "sp_avaloq_document_docm"
        sqlCmp_Commands.CommandType = CommandType.StoredProcedure
        sqlCmp_Commands.Connection = sqlCon

        Try
            ' Function code 1 selects the read branch of the procedure; document number and status
            ' are passed as 0. The last constructor argument is the parameter value.
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@dokument_docmnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@status", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
            ' Fill opens the closed connection itself and closes it again afterwards, so no
            ' explicit Open is needed here.
            sqlDap.Fill(EDOKA_Data)
        Catch ex As Exception
            m_log.Writelog("SP_Avaloq_Dokument_Docm 1: " & ex.Message)
            ' The original exception is kept as the inner exception, and its message is also added
            ' to the new text.
            Throw New Exception("sp_avaloq_dokument_docm::" & sqlCmp_Commands.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            sqlCmp_Commands.Dispose()
            sqlDap.Dispose()
        End Try

    End Sub
    Public Function Get_AVQ_Data(ByVal dokument_docmnr As Integer, ByVal Dokumentid As String) As Boolean
        AVQ_Data.Rows.Clear()
        Dim sqlCmp_Commands As New SqlCommand  'läuft auf edoka (Stucklistengenerierung)
        Dim sqlDap As SqlDataAdapter = New SqlDataAdapter(sqlCmp_Commands)
        Dim sqlCon As SqlConnection = New SqlConnection(sConnectionString_edoka)

        sqlCmp_Commands.CommandText = "sp_avaloq_docm"
        sqlCmp_Commands.CommandType = CommandType.StoredProcedure
        sqlCmp_Commands.Connection = sqlCon

        Try
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@dokument_docmnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokument_docmnr))
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@dokumentid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Dokumentid))
            ' Output parameter in which the procedure reports a per-document error; it is read
            ' only after Fill has finished.
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@oreturn", SqlDbType.VarChar, 255, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, ""))
            sqlDap.Fill(AVQ_Data)

            ' A non-empty @oreturn counts as failure even when rows were returned. For example,
            ' document 5 with an error text yields one MailBody line and False.
            If sqlCmp_Commands.Parameters("@oreturn").Value.ToString <> "" Then
                ' Lines appended here are what Sendmail includes when it is called with msg = 1.
                Globals.MailBody = Globals.MailBody & vbCrLf & "Dokument_docmnr: " & dokument_docmnr.ToString & " Dokumentid:" & Dokumentid & " Fehler:" & sqlCmp_Commands.Parameters("@oreturn").Value.ToString
                m_log.Writelog("SP_Avaloq_Docm: Dokument_docmnr: " & dokument_docmnr.ToString & " Dokumentid:" & Dokumentid & " Fehler:" & sqlCmp_Commands.Parameters("@oreturn").Value.ToString)
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            m_log.Writelog("sp_avaloq_docm: " & ex.Message)
            Throw New Exception("Get_AVQ_Data::" & sqlCmp_Commands.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            sqlCmp_Commands.Dispose()
        End Try


    End Function
    Public Sub Set_Status(ByVal dokument_docmnr As Integer, ByVal Status As Integer)

        AVQ_Data.Rows.Clear()
        Dim sqlCmp_Commands As New SqlCommand  'läuft auf edoka (Stucklistengenerierung)
        Dim sqlCon As SqlConnection = New SqlConnection(sConnectionString_edoka)

        sqlCmp_Commands.CommandText = "sp_avaloq_document_docm"
        sqlCmp_Commands.CommandType = CommandType.StoredProcedure
        sqlCmp_Commands.Connection = sqlCon

        Try
            ' Same procedure as Get_Edoka_data, but function code 2 with the real document number
            ' and status selects the update branch.
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@fnkt", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 2))
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@dokument_docmnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokument_docmnr))
            sqlCmp_Commands.Parameters.Add(New SqlParameter("@status", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Status))
            ' ExecuteNonQuery, unlike Fill, needs an open connection, so it is opened here and
            ' closed straight after.
            sqlCon.Open()
            sqlCmp_Commands.ExecuteNonQuery()
            sqlCon.Close()
        Catch ex As Exception
            m_log.Writelog("sp_avaloq_docm 2: " & ex.Message)
            Throw New Exception("sp_avaloq_dokument_docm::" & sqlCmp_Commands.CommandText & "::Error occured." & ex.Message, ex)
        Finally
            sqlCmp_Commands.Dispose()
            sqlCon.Dispose()
        End Try

    End Sub
    Public Function Sendmail(ByVal email As String, ByVal msg As Integer, ByVal counter As Integer) As Boolean

        Dim betreff As String = ""
        Dim meldung As String = ""

        ' msg 0 builds the success mail ("Return 0") and msg 1 the error mail ("Return 16") with
        ' the MailBody text. Any other value leaves both strings as initialized, and the mail is
        ' still sent.
        Select Case msg
            Case Is = 0
                betreff = "EDKB16 - Return 0: EDOKA/DOCM-Generierung durchgeführt / " & Format(Now, "yyyyMMddHHmmss")
                meldung = "Die Verarbeitung EDKB16 wurde ordnungsgemäss durchgeführt:" & vbCrLf & vbCrLf & "Anzahl korrekt verarbeitet: " & counter.ToString & vbCrLf & vbCrLf & "Dieses Mail wurde durch den Job EDKB16 ausgelöst" & vbCrLf & "------------------------------------------------"
            Case Is = 1
                betreff = "EDKB16 - Return 16: Fehler bei der Verarbeitung EDKB16 / " & Format(Now, "yyyyMMddHHmmss")
                meldung = "Die Verarbeitung EDKB16 wurde nicht ordnungsgemäss durchgeführt:" & vbCrLf & vbCrLf & "Anzahl korrekt verarbeitet: " & counter.ToString & vbCrLf & vbCrLf & Globals.MailBody & vbCrLf & vbCrLf & "Dieses Mail wurde durch den Job EDKB16 ausgelöst" & vbCrLf & "------------------------------------------------"
        End Select

        Dim sqlCmp_Commands As New SqlCommand

        sqlCmp_Commands.CommandText = "dbo.SP_SendMail"
        sqlCmp_Commands.CommandType = CommandType.StoredProcedure

        sqlCmp_Commands.Parameters.Add(New SqlParameter("@email", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, email))
        sqlCmp_Commands.Parameters.Add(New SqlParameter("@betreff", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, betreff))
        ' The body parameter has size 1024, so a longer text, such as one with a long collected
        ' MailBody, is cut to that length when sent.
        sqlCmp_Commands.Parameters.Add(New SqlParameter("@meldung", SqlDbType.VarChar, 1024, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, meldung))

        ' Uses the shared conn_edoka connection rather than a new one, and closes it in the
        ' Finally block below.
        sqlCmp_Commands.Connection = conn_edoka.scoDBConnection

        Try
            ' A failure to open is ignored here. A connection that is not open then makes
            ' ExecuteNonQuery fail, which is reported only as False.
            conn_edoka.OpenConnection()
        Catch

        End Try

        Dim ireturn As Boolean = True

        Try
            sqlCmp_Commands.ExecuteNonQuery()
        Catch ex As Exception
            ireturn = False
        Finally
            sqlCmp_Commands.Dispose()
            conn_edoka.CloseConnection(True)
        End Try

        Return ireturn

    End Function

End Class
