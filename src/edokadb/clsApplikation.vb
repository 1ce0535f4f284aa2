Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb

	''' <summary>
	''' Data access for one application row through the pr_Applikation_* stored procedures.
	''' </summary>
	Public Class clsApplikation
		Inherits clsDBInteractionBase

#Region "Member Variables"

		''' <summary>
		''' Key of the row: both procedures receive it, and SelectOne overwrites it with the value
		''' from the row it reads.
		''' </summary>
		Private m_iApplikationnr As SqlInt32
		''' <summary>
		''' Null stands for a row whose lastrun column is DBNull.
		''' </summary>
		Private m_daLastrun As SqlDateTime

#End Region


#Region "Methods"

		' Update method
		Public Overrides Function Update() As Boolean

			Dim cmdToExecute As SqlCommand = New SqlCommand

			cmdToExecute.CommandText = "dbo.[pr_Applikation_Update]"
			cmdToExecute.CommandType = CommandType.StoredProcedure
			cmdToExecute.Connection = m_scoMainConnection

			Try
				cmdToExecute.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iApplikationnr))
				cmdToExecute.Parameters.Add(New SqlParameter("@dalastrun", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daLastrun))
				' The value passed in is ignored because the direction is Output; the procedure
				' writes its status here, and only 0 counts as success.
				cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))
				' A local connection is opened and closed within each call; a shared one must
				' already be open. The command joins the provider's pending transaction, because
				' SqlClient refuses to run a command without it on a connection that has a local
				' transaction in progress.
				If m_bMainConnectionIsCreatedLocal Then
					m_scoMainConnection.Open()
				Else
					If m_cpMainConnectionProvider.bIsTransactionPending = True Then
						cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
					End If
				End If
				cmdToExecute.ExecuteNonQuery()
				Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32)

				If Not (m_iErrorCode.Equals(New SqlInt32(0))) Then
					' This Throw is caught by the Catch below and wrapped, so the caller gets
					' "clsApplikation::Update::Error occured." with, for code 5, "...reported the
					' ErrorCode: 5" as the inner exception.
					Throw New Exception("Stored Procedure 'pr_Applikation_Update' reported the ErrorCode: " & m_iErrorCode.ToString)
				Else
					Return True
				End If

			Catch ex As Exception
				Throw New Exception("clsApplikation::Update::Error occured.", ex)

			Finally
				' Only a connection this object owns is closed; a shared one stays open for the
				' provider to close.
				If m_bMainConnectionIsCreatedLocal Then
					m_scoMainConnection.Close()
				End If
				cmdToExecute.Dispose()
			End Try

		End Function 'Update

		' SelectOne method
		Public Overrides Function SelectOne() As DataTable

			Dim cmdToExecute As SqlCommand = New SqlCommand

			' Loads the row keyed by m_iApplikationnr into the fields and also returns it as a
			' table.
			cmdToExecute.CommandText = "dbo.[pr_Applikation_SelectOne]"
			cmdToExecute.CommandType = CommandType.StoredProcedure
			Dim toReturn As DataTable = New DataTable("Applikation")
			Dim adapter As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)
			cmdToExecute.Connection = m_scoMainConnection

			Try
				cmdToExecute.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iApplikationnr))
				cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))
				If m_bMainConnectionIsCreatedLocal Then
					m_scoMainConnection.Open()
				Else
					If m_cpMainConnectionProvider.bIsTransactionPending = True Then
						cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
					End If
				End If
				adapter.Fill(toReturn)
				' Read after Fill, because an output parameter is set only once the reader for the
				' result has been closed.
				Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32)

				If Not (m_iErrorCode.Equals(New SqlInt32(0))) Then
					Throw New Exception("Stored Procedure 'pr_Applikation_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString)
				End If
				' When no row matches, the fields keep their old values and an empty table comes
				' back without an error, so callers check Rows.Count.
				If toReturn.Rows.Count > 0 Then
					m_iApplikationnr = New SqlInt32(CType(toReturn.Rows(0)("applikationnr"), Integer))
					' DBNull is tested first because converting it to Date would throw.
					If toReturn.Rows(0)("lastrun") Is DBNull.Value Then
						m_daLastrun = SqlDateTime.Null
					Else
						m_daLastrun = New SqlDateTime(CType(toReturn.Rows(0)("lastrun"), Date))
					End If
				End If
				Return toReturn
			Catch ex As Exception
				Throw New Exception("clsApplikation::SelectOne::Error occured.", ex)

			Finally
				If m_bMainConnectionIsCreatedLocal Then
					m_scoMainConnection.Close()
				End If
				cmdToExecute.Dispose()
				adapter.Dispose()
			End Try

		End Function 'SelectOne

#End Region


#Region "Properties"

		Public Property iApplikationnr() As SqlInt32
			Get
				Return m_iApplikationnr
			End Get
			Set(ByVal Value As SqlInt32)
				m_iApplikationnr = Value
			End Set
		End Property

		Public Property daLastrun() As SqlDateTime
			Get
				Return m_daLastrun
			End Get
			Set(ByVal Value As SqlDateTime)
				m_daLastrun = Value
			End Set
		End Property

#End Region

	End Class

End Namespace
