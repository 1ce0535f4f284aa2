' Holds state shared by the whole job: the executable's folder, command-line arguments, connection
' providers and their strings, error counters, and the mail body that Generate_Docm appends errors
' to. PrintOut prefixes a message with a yyyyMMddHHmmss timestamp and passes it, with an entry
' type, to PrintLog.
Imports System.IO
Imports EDKB16.edokadb
Imports System.Reflection

Module Globals

	''' <summary>
	''' The path ends with a backslash so file names can be appended directly, as DB_Connection does
	''' with its cfg files.
	''' </summary>
	Public appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location) & "\"
	Public args As String() = System.Environment.GetCommandLineArgs
	Public conn_edoka As New clsConnectionProvider
	Public conn_journale As New clsConnectionProvider
	Public conn_journale_Mail As New clsConnectionProvider
	Public oread As StreamReader

	Public DivFnkt As New clsDivFnkt

	Public xFehler As Integer = 0
	Public Warning As Integer = 0

	Public Applikationsdaten As DataTable
	Public AppldataRow As Integer
	Public sConnectionString_edoka As String
	Public sConnectionString_journale As String
	Public sConnectionString_journale_Mail As String
	Public sConnectionstring_Avaloq As String

	Public MailBody As String
	Public Params As New ClsParameters

	Public DokumentID As String
	Public ColdDokumentID As String
	Public KeyNr As Long

	Public ApplData As New DataTable
	Public temp_indexdaten As DataTable

	Dim EVLog As New System.Diagnostics.EventLog("Log_EDKB08")

	Public Sub PrintOut(ByVal s As String)
		PrintLog(Format(Now, "yyyyMMddHHmmss") & ": " & s, EventLogEntryType.Information)
	End Sub


	Public Sub PrintOut(ByVal s As String, ByVal LogEntryType As EventLogEntryType)
		PrintLog(Format(Now, "yyyyMMddHHmmss") & ": " & s, LogEntryType)
	End Sub

	Public Sub PrintLog(ByVal message As String, Optional ByVal eventmessage As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)
	End Sub

End Module
