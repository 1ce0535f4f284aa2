Imports System.IO

''' <summary>
''' Starts the SQL Server stand-in on a free port with schema.sql and a seed of the test's own,
''' runs EDKB16.exe against it and reads its database with sqlite3.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Each instance gets its own temporary folder, named with a GUID, that holds the seed, the
    ''' SQLite database and the program's copy.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "edkb16-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process
    ''' <summary>
    ''' Found once by walking up from the test assembly's folder, and shared by the stub and program
    ''' paths.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Takes the name of the parent of the assembly's folder, so a test built in bin/Debug/net10.0
    ''' gives "Debug", which then picks the matching build of the stub and the program.
    ''' </summary>
    Private Shared ReadOnly Configuration As String = New DirectoryInfo(Path.GetDirectoryName(GetType(StandIn).Assembly.Location)).Parent.Name

    Sub New(seed As String)
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "seed.sql"), seed)
        Dim stub = Path.Combine(Root, "stubs", "sqlserver")
        ' Port 0 is passed as the stub's first argument; the database is created inside Folder.
        server = Start("dotnet", Quote(Path.Combine(stub, "bin", Configuration, "net10.0", "sqlserver.dll")) & " 0 " & Quote(Path.Combine(Folder, "db.sqlite")) & " " &
                       Quote(Path.Combine(stub, "schema.sql")) & " " & Quote(Path.Combine(Folder, "seed.sql")), Folder)
        ' Blocks until the stub prints its first line, then takes the last space-separated word as
        ' the port, so a line ending in " 51234" gives 51234.
        Port = CInt(server.StandardOutput.ReadLine().Split(" "c).Last())
    End Sub

    Public Function ConnectionString() As String
        ' The password ends with the port, so it differs between instances.
        Return "Data Source=127.0.0.1," & Port & ";Initial Catalog=edkb16;User ID=edkb16;Password=geheim" & Port
    End Function

    ''' <summary>Runs EDKB16.exe from a copy of its folder, with DebugMode as given; returns the exit code.</summary>
    Public Function RunProgram(debugMode As Boolean) As Integer
        Dim exeFolder = Path.Combine(Root, "src", "bin", Configuration, "net48")
        ' Overwrites earlier copies, so repeated runs in one instance reuse the folder.
        For Each f In Directory.GetFiles(exeFolder)
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)), True)
        Next
        For Each name In {"edokaconn.cfg", "journaleconn.cfg", "avqconn.cfg"}
            File.WriteAllText(Path.Combine(Folder, name), ConnectionString() & vbLf)
        Next
        Dim config = Path.Combine(Folder, "EDKB16.exe.config")
        ' Every "<value>False</value>" is replaced, and the Boolean concatenates as "True" or
        ' "False".
        File.WriteAllText(config, File.ReadAllText(config).Replace("<value>False</value>", "<value>" & debugMode & "</value>"))
        Using program = Start("mono", "EDKB16.exe", Folder)
            ' Output is drained before WaitForExit, so a full pipe cannot stall the child.
            program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return program.ExitCode
        End Using
    End Function

    ''' <summary>The rows of a query, one line each, columns split by "|".</summary>
    Public Function Query(sql As String) As String()
        Using sqlite = Start("sqlite3", Quote(Path.Combine(Folder, "db.sqlite")) & " " & Quote(sql), Folder)
            ' Carriage returns are stripped and blank lines dropped, so an empty result gives an
            ' empty array.
            Dim rows = sqlite.StandardOutput.ReadToEnd().Replace(vbCr, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            sqlite.WaitForExit()
            Return rows
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before the folder holding its database is deleted.
        server.Kill()
        server.WaitForExit()
        server.Dispose()
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function Start(command As String, arguments As String, workingDirectory As String) As Process
        Dim info As New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = workingDirectory}
        ' Set for every process started here.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Shared Function Quote(s As String) As String
        Return """" & s & """"
    End Function

    Private Shared Function FindRoot() As String
        Dim folder = Path.GetDirectoryName(GetType(StandIn).Assembly.Location)
        Do Until File.Exists(Path.Combine(folder, "EDKB16.slnx"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function
End Class
