Imports System.Data.SqlClient

Namespace edokadb

	''' <summary>
	''' One shared SqlConnection for several data-access objects, with the transaction that is
	''' pending on it, if any.
	''' </summary>
	Public Class clsConnectionProvider

#Region "Member Variables"

		Private m_scoDBConnection As SqlConnection = New SqlConnection
		Private m_bIsTransactionPending As Boolean
		Private m_stCurrentTransaction As SqlTransaction

#End Region


#Region "Methods"

		''' <summary>
		''' Opens the connection unless it is open already.
		''' </summary>
		Public Function OpenConnection() As Boolean
			If m_scoDBConnection.State <> ConnectionState.Open Then
				m_scoDBConnection.Open()
			End If
			Return True
		End Function

		''' <summary>
		''' Commits a pending transaction when asked to, then closes the connection.
		''' </summary>
		Public Function CloseConnection(ByVal bCommitPendingTransaction As Boolean) As Boolean
			If m_bIsTransactionPending And bCommitPendingTransaction Then
				m_stCurrentTransaction.Commit()
				m_bIsTransactionPending = False
			End If
			m_scoDBConnection.Close()
			Return True
		End Function

#End Region


#Region "Properties"

		Public ReadOnly Property scoDBConnection() As SqlConnection
			Get
				Return m_scoDBConnection
			End Get
		End Property

		Public WriteOnly Property sConnectionString() As String
			Set(ByVal Value As String)
				m_scoDBConnection.ConnectionString = Value
			End Set
		End Property

		Public ReadOnly Property bIsTransactionPending() As Boolean
			Get
				Return m_bIsTransactionPending
			End Get
		End Property

		Public ReadOnly Property stCurrentTransaction() As SqlTransaction
			Get
				Return m_stCurrentTransaction
			End Get
		End Property

#End Region

	End Class

End Namespace
