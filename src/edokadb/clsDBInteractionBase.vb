Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb

	''' <summary>
	''' Base of the data-access classes. An object works on a connection of its own, which each
	''' method opens and closes, until cpMainConnectionProvider hands it a shared one.
	''' </summary>
	Public MustInherit Class clsDBInteractionBase
		Implements ICommonDBAccess

#Region "Member Variables"

		Protected m_scoMainConnection As SqlConnection = New SqlConnection
		Protected m_bMainConnectionIsCreatedLocal As Boolean = True
		Protected m_cpMainConnectionProvider As clsConnectionProvider
		Protected m_iErrorCode As SqlInt32

#End Region


#Region "Methods"

		Public Overridable Function Insert() As Boolean Implements ICommonDBAccess.Insert
			Return False
		End Function

		Public Overridable Function Update() As Boolean Implements ICommonDBAccess.Update
			Return False
		End Function

		Public Overridable Function Delete() As Boolean Implements ICommonDBAccess.Delete
			Return False
		End Function

		Public Overridable Function SelectOne() As DataTable Implements ICommonDBAccess.SelectOne
			Return New DataTable
		End Function

		Public Overridable Function SelectAll() As DataTable Implements ICommonDBAccess.SelectAll
			Return New DataTable
		End Function

#End Region


#Region "Properties"

		''' <summary>
		''' From here on the object runs on the provider's connection, and its own is dropped.
		''' </summary>
		Public WriteOnly Property cpMainConnectionProvider() As clsConnectionProvider
			Set(ByVal Value As clsConnectionProvider)
				If m_bMainConnectionIsCreatedLocal Then
					m_scoMainConnection.Dispose()
					m_bMainConnectionIsCreatedLocal = False
				End If
				m_cpMainConnectionProvider = Value
				m_scoMainConnection = Value.scoDBConnection
			End Set
		End Property

#End Region

	End Class

End Namespace
