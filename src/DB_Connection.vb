' Loads three connection strings, each from the first line of its own cfg file beside the
' executable, into Globals, and gives the EDOKA and journal strings to their connection providers.
Imports EDKB16.edokadb
Imports System.IO

Public Class DB_Connection

	Shared Sub New()
		Try
			oread = File.OpenText(appPath & "edokaconn.cfg")
			sConnectionString_edoka = oread.ReadLine()
			oread.Close()

			oread = File.OpenText(appPath & "journaleconn.cfg")
			sConnectionString_journale = oread.ReadLine()
			oread.Close()

			oread = File.OpenText(appPath & "avqconn.cfg")
			sConnectionstring_Avaloq = oread.ReadLine()
			oread.Close()

			conn_edoka.sConnectionString = sConnectionString_edoka
			conn_journale.sConnectionString = sConnectionString_journale

		Catch ex As Exception
		End Try

	End Sub

End Class
