Imports System.Data.SqlClient

Namespace Avaloq

	''' <summary>
	''' Hands one document to the host system: SendData calls the host's procedure over
	''' sConnectionstring_Avaloq with the seven values. It never throws; a failure, a refusal by
	''' the host included, sets hasErrors and Error_Description.
	''' </summary>
	Public Class SST
		''' <summary>
		''' These fields are passed to the host exactly as they are set, so callers fill all seven
		''' before calling SendData.
		''' </summary>
		Public obj_nr As Object
		Public Obj_Type_ID As Object
		Public Trig_Obj_ID As Object
		Public Dok_Status_ID As Object
		Public Dok_typ_id As Object
		Public Script_ID As Object
		Public Instructions As Object
		Public hasErrors As Boolean
		Public Error_Description As String = ""

		''' <summary>
		''' Each call reads the fields and sConnectionstring_Avaloq as they stand at that moment, so
		''' callers set them first and check hasErrors afterwards.
		''' </summary>
		Public Sub SendData()
			Dim sqlCmp_Commands As New SqlCommand
			Dim sqlCon As SqlConnection = New SqlConnection(sConnectionstring_Avaloq)

			' Reset first, so that a failure from an earlier call does not remain on the object
			' after a call that succeeds.
			hasErrors = False
			Error_Description = ""
			sqlCmp_Commands.CommandText = "sp_avaloq_sst"
			sqlCmp_Commands.CommandType = CommandType.StoredProcedure
			sqlCmp_Commands.Connection = sqlCon

			Try
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_obj_nr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, obj_nr))
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_obj_type_id", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Obj_Type_ID))
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_trig_obj_id", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Trig_Obj_ID))
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_dok_status_id", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Dok_Status_ID))
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_dok_typ_id", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Dok_typ_id))
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_script_id", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Script_ID))
				sqlCmp_Commands.Parameters.Add(New SqlParameter("@i_instructions", SqlDbType.VarChar, 4000, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Instructions))
				' Opened inside Try and after the parameters, so a connection failure is caught
				' and reported the same way as a refusal by the host.
				sqlCon.Open()
				sqlCmp_Commands.ExecuteNonQuery()
			Catch ex As Exception
				hasErrors = True
				Error_Description = ex.Message
			Finally
				' Close does nothing on a connection that never opened, so it runs whether or not
				' Open succeeded.
				sqlCon.Close()
				sqlCmp_Commands.Dispose()
			End Try
		End Sub
	End Class

End Namespace
