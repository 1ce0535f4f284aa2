' Supplies the folder of the running executable, with a trailing backslash.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Reflection

Public Class clsDivFnkt
    Function ApplicationPath() As String
        Return Path.GetDirectoryName(Assembly.GetEntryAssembly().Location) & "\"
    End Function
End Class
