' Runs the EDKB16 batch. It logs the masked connection strings and opens the journal. For each
' pending EDOKA document it sets status 1, fetches the interface rows and sends the first row
' through Avaloq.SST, setting status 2 if that send succeeds. A failure sets JobReturn to 1, and a
' send error is also appended to MailBody. Sendmail then reports JobReturn and the success count
' before the journal log is stopped.
Imports System.Text.RegularExpressions

Module Module1
	Dim clslog As New clsLog
	Dim AVQ_SST As New Avaloq.SST
	Dim db As New clsDB
	Dim conn As New DB_Connection
	Dim JobReturn As Integer = 0
	Dim Counter_Correct As Integer = 0

	Sub Main()
		clslog.Writelog("Start EDKB16")
		clslog.Writelog("EDOKA-Connection: " & HidePassword(sConnectionString_edoka))
		clslog.Writelog("Journale-Connection: " & HidePassword(sConnectionString_journale))
		clslog.Writelog("Avaloq-Connection:" & HidePassword(sConnectionstring_Avaloq))
		clslog.Writelog("----")

		clslog.Writelog("Open Journal")
		clslog.Startlog(16)
		clslog.InsertJournale("Start EDKB16")

		clslog.Writelog("Get Pendenten Dokument_Docm")
		Get_Open_Datarows()

		clslog.Writelog("Mail Versand")
		clslog.InsertJournale("Stop EDKB16")

		db.Sendmail(My.Settings.MailEmpfaenger, JobReturn, Counter_Correct)
		clslog.StopLog(16)

		clslog.Writelog("Ende")
	End Sub

	''' <summary>
	''' Masks each password or pwd value up to the next semicolon, ignoring case and keeping the key
	''' as written. For example, "Server=x;Pwd = abc;Db=y" becomes "Server=x;Pwd=*****;Db=y".
	''' </summary>
	Private Function HidePassword(ByVal s As String) As String
		If s Is Nothing Then Return s
		Return Regex.Replace(s, "(password|pwd)\s*=\s*[^;]*", "$1=*****", RegexOptions.IgnoreCase)
	End Function

	Sub Get_Open_Datarows()
		clslog.Writelog("Get_EDOKA_Data")
		db.Get_Edoka_data()

		For Each dr As DataRow In db.EDOKA_Data.Rows
			clslog.Writelog("Status 1 setzen: " & dr("dokument_docmnr").ToString & " / " & dr("dokumentid").ToString)
			' dr(0), the row's first column, is the key passed to Set_Status. Status 1 is set
			' before the send, so a document whose send fails is left at 1 by this loop.
			db.Set_Status(dr(0), 1)
			clslog.Writelog("EDOKA-Daten für AVQ-SST auselesen")
			If db.Get_AVQ_Data(dr("dokument_docmnr"), dr("dokumentid")) Then
				clslog.Writelog("Anzahl Datensätze: " & db.AVQ_Data.Rows.Count.ToString)
				clslog.Writelog("----")
				' Only the first returned interface row is sent; a document with no row is skipped.
				If db.AVQ_Data.Rows.Count > 0 AndAlso Generate_Docm(db.AVQ_Data.Rows(0)) Then
					db.Set_Status(dr(0), 2)
					Counter_Correct += 1
				End If
			Else
				' A failed lookup marks the whole job as failed, but the loop goes on with the
				' next document.
				JobReturn = 1
			End If
		Next
	End Sub

	Function Generate_Docm(ByVal r As DataRow) As Boolean
		'----------------------------------------------------------------------
		clslog.Writelog("Avaloq-SST befüllen")
		'----------------------------------------------------------------------
		Dim AVQ_SST As New Avaloq.SST
		AVQ_SST.obj_nr = r("@i_obj_nr")
		AVQ_SST.Obj_Type_ID = r("@i_obj_type_id")
		AVQ_SST.Trig_Obj_ID = r("@i_trig_obj_id")
		AVQ_SST.Dok_Status_ID = r("@i_dok_status_id")
		AVQ_SST.Dok_typ_id = r("@i_dok_typ_id")
		AVQ_SST.Script_ID = r("@i_script_id")
		AVQ_SST.Instructions = r("@i_instructions")
		'----------------------------------------------------------------------

		AVQ_SST.SendData()

		Dim tmp_val As String = r("@i_obj_nr").ToString & " / " & r("@i_obj_type_id").ToString & " / " + r("@i_trig_obj_id")
		tmp_val = tmp_val & "/ " & r("@i_dok_status_id").ToString & " / " & r("@i_script_id").ToString & " / " & r("@i_instructions").ToString

		If AVQ_SST.hasErrors Then
			clslog.InsertJournale("Errror AVQ Send_Data: + Call_Params: " & tmp_val & " AVQ-Error: " & AVQ_SST.Error_Description)
			JobReturn = 1
			clslog.Writelog("Errror AVQ Send_Data: Call_Params: " & tmp_val & " AVQ-Error: " & AVQ_SST.Error_Description)
			MailBody = MailBody & vbCrLf & "-Errror AVQ Send_Data: + Call_Params: " & tmp_val & " AVQ-Error: " & AVQ_SST.Error_Description
			Return False
		Else
			clslog.InsertJournale("Send_Data OK: Call_Params: " & tmp_val)
			clslog.Writelog("Send_Data OK: Call_Params: " & tmp_val)
			Return True
		End If

	End Function


	Sub Update_Datarow(ByVal r As DataReceivedEventArgs)

	End Sub

End Module
