' A stand-in for SQL Server, for running and testing EDKB16 where no SQL Server can be had. It
' speaks as much of the TDS protocol as the program's SqlClient uses (pre-login, login and calls of
' stored procedures) and keeps the data in SQLite. A procedure is a block of SQLite statements in
' a SQL file, headed "-- procedure <name>", that uses the call's parameter names. A statement
' whose columns all name output parameters sets them; any other statement with columns is a
' result set; an SQLite error is the procedure's error.
' Usage: sqlserver <port, 0 for a free one> <database file> <sql file>...
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Dim Db As SqliteConnection
    ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Const PacketSize As Integer = 4096

    Class Param
        Public Name As String, Output As Boolean, TypeInfo As Byte(), Value As Object
    End Class

    Sub Main(args As String())
        Db = New SqliteConnection("Data Source=" & args(1) & ";Foreign Keys=True")
        Db.Open()
        For Each file In args.Skip(2)
            Load(file)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on " & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ' Runs the statements before the first "-- procedure" line and keeps each procedure's block.
    Sub Load(path As String)
        Dim name As String = Nothing, body As New StringBuilder
        For Each line In File.ReadLines(path).Append("-- procedure ")
            If line.StartsWith("-- procedure ") Then
                If name Is Nothing Then
                    Using cmd As New SqliteCommand(body.ToString(), Db)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    Procedures(name) = body.ToString()
                End If
                name = line.Substring(13).Trim()
                body.Clear()
            Else
                body.AppendLine(line)
            End If
        Next
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(s, type)
                    If message Is Nothing Then Return
                    Select Case type
                        Case &H12 : Send(s, PreLoginReply())
                        ' The login is accepted whatever the user and password, and the reply is
                        ' fixed, whereas SQL Server checks the credentials and refuses a wrong
                        ' login.
                        Case &H10 : Send(s, LoginReply())
                        Case &H3 : Send(s, RpcReply(message))
                        ' Only pre-login, login and RPC requests are served; a SQL batch or a
                        ' transaction-manager request gets this error, where SQL Server would
                        ' carry it out.
                        Case Else : Send(s, ErrorReply("The stand-in serves no request of type " & type & "."))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' One message, joined from its packets; Nothing when the client has gone.
    Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If s.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body)
            message.Write(body)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Sub Send(s As Stream, data As Byte())
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + n = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id Mod 256), 0})
            s.Write(data, offset, n)
            offset += n
            id += 1
            If last Then Return
        Loop
    End Sub

    ' Version, encryption (not supported), instance (valid) and MARS (off).
    Function PreLoginReply() As Byte()
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                           15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    Function LoginReply() As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(1)) : BVarChar(b, "EDKB16") : BVarChar(b, "master")
                       End Sub)
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(7)) : b.Write(CByte(5)) : b.Write(Collation) : b.Write(CByte(0))
                       End Sub)
        Token(w, &HAD, Sub(b)
                           b.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(b, "SQL Server stand-in") : b.Write(New Byte() {15, 0, 0, 0})
                       End Sub)
        Token(w, &HE3, Sub(b)
                           b.Write(CByte(4)) : BVarChar(b, PacketSize.ToString()) : BVarChar(b, PacketSize.ToString())
                       End Sub)
        Done(w, &HFD, 0, 0)
        Return m.ToArray()
    End Function

    Function ErrorReply(text As String) As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        Token(w, &HAA, Sub(b)
                           b.Write(50000) : b.Write(CByte(1)) : b.Write(CByte(16))
                           b.Write(CUShort(text.Length)) : b.Write(Encoding.Unicode.GetBytes(text))
                           BVarChar(b, "stand-in") : BVarChar(b, "") : b.Write(1)
                       End Sub)
        Done(w, &HFE, 2, 0)
        Return m.ToArray()
    End Function

    Function RpcReply(m As Byte()) As Byte()
        Dim p = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(m, p)
        Dim name = Encoding.Unicode.GetString(m, p + 2, nameLength * 2).Split("."c).Last().Trim("["c, "]"c)
        p += 4 + nameLength * 2
        Dim params As New List(Of Param)
        Do While p < m.Length
            params.Add(ReadParam(m, p))
        Loop
        Dim out As New MemoryStream, w As New BinaryWriter(out)
        SyncLock Db
            ' A call's changes are rolled back on any error, and only the error is returned, with
            ' no result sets or output values. In SQL Server, by default, a failing statement
            ' leaves the earlier statements of the procedure in effect.
            Using tx = Db.BeginTransaction()
                Try
                    Using cmd As New SqliteCommand(Procedures(name), Db, tx)
                        For Each prm In params
                            cmd.Parameters.AddWithValue(prm.Name, If(prm.Value, DBNull.Value))
                        Next
                        Using r = cmd.ExecuteReader()
                            Do
                                If r.FieldCount = 0 Then Continue Do
                                Dim columns = Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToList()
                                Dim outputs = params.Where(Function(x) x.Output).ToDictionary(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                                If columns.All(AddressOf outputs.ContainsKey) Then
                                    If r.Read() Then
                                        For i = 0 To columns.Count - 1
                                            outputs(columns(i)).Value = r.GetValue(i)
                                        Next
                                    End If
                                Else
                                    ResultSet(w, r)
                                End If
                            Loop While r.NextResult()
                        End Using
                    End Using
                    tx.Commit()
                Catch ex As Exception
                    Return ErrorReply(If(TypeOf ex Is KeyNotFoundException, "Could not find stored procedure '" & name & "'.", ex.Message))
                End Try
            End Using
        End SyncLock
        For i = 0 To params.Count - 1
            If Not params(i).Output Then Continue For
            w.Write(CByte(&HAC)) : w.Write(CUShort(i)) : BVarChar(w, params(i).Name) : w.Write(CByte(1))
            w.Write(0) : w.Write(CUShort(0)) : w.Write(params(i).TypeInfo)
            WriteValue(w, params(i).TypeInfo, params(i).Value)
        Next
        Done(w, &HFE, 0, 0)
        Return out.ToArray()
    End Function

    Function ReadParam(m As Byte(), ByRef p As Integer) As Param
        Dim prm As New Param With {.Name = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)}
        p += 1 + m(p) * 2
        prm.Output = (m(p) And 1) <> 0
        Dim type = m(p + 1), text = type = &HA7 OrElse type = &HE7
        prm.TypeInfo = m.Skip(p + 1).Take(If(text, 8, 2)).ToArray()
        p += 1 + prm.TypeInfo.Length
        If text Then
            Dim length As Integer = BitConverter.ToUInt16(m, p)
            p += 2
            If length = &HFFFF Then Return prm
            prm.Value = If(type = &HA7, Encoding.Latin1, Encoding.Unicode).GetString(m, p, length)
            p += length
            Return prm
        End If
        Dim size = m(p)
        p += 1
        If size = 0 Then Return prm
        Select Case type
            Case &H26 : prm.Value = If(size = 8, BitConverter.ToInt64(m, p), CLng(BitConverter.ToInt32(m, p)))
            Case &H68 : prm.Value = CLng(m(p))
            Case &H6F : prm.Value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, p)).AddMilliseconds(BitConverter.ToUInt32(m, p + 4) / 0.3)
            ' Parameters of types other than int, bit, datetime, varchar and nvarchar are refused
            ' here, though SQL Server accepts them.
            Case Else : Throw New NotSupportedException("The stand-in takes no parameter of type " & type & ".")
        End Select
        p += size
        Return prm
    End Function

    ' Columns are typed by their declared SQLite type: int, bit, datetime, or else nvarchar.
    Sub ResultSet(w As BinaryWriter, r As SqliteDataReader)
        Dim types As New List(Of Byte())
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            Dim declared = r.GetDataTypeName(i).ToUpperInvariant()
            types.Add(If(declared.Contains("INT"), New Byte() {&H26, 4},
                      If(declared.Contains("BIT"), New Byte() {&H68, 1},
                      If(declared.Contains("DATE"), New Byte() {&H6F, 8},
                      New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray()))))
            w.Write(0) : w.Write(CUShort(1)) : w.Write(types(i)) : BVarChar(w, r.GetName(i))
        Next
        Dim rows = 0L
        While r.Read()
            w.Write(CByte(&HD1))
            For i = 0 To r.FieldCount - 1
                WriteValue(w, types(i), If(r.IsDBNull(i), Nothing, If(types(i)(0) = &H6F, r.GetDateTime(i), r.GetValue(i))))
            Next
            rows += 1
        End While
        Done(w, &HFF, &H11, rows)
    End Sub

    Sub WriteValue(w As BinaryWriter, typeInfo As Byte(), v As Object)
        Dim type = typeInfo(0)
        If v Is Nothing OrElse v Is DBNull.Value Then
            If type = &HA7 OrElse type = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case &H26
                w.Write(typeInfo(1))
                If typeInfo(1) = 8 Then w.Write(CLng(v)) Else w.Write(CInt(v))
            Case &H68
                w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case &H6F
                Dim d = If(TypeOf v Is DateTime, CDate(v), DateTime.Parse(CStr(v)))
                w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Min((d - d.Date).TotalMilliseconds * 0.3, 25919999)))
            Case Else
                Dim bytes = If(type = &HA7, Encoding.Latin1, Encoding.Unicode).GetBytes(CStr(v))
                w.Write(CUShort(bytes.Length)) : w.Write(bytes)
        End Select
    End Sub

    Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim m As New MemoryStream
        body(New BinaryWriter(m))
        w.Write(type) : w.Write(CUShort(m.Length)) : w.Write(m.ToArray())
    End Sub

    Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Done(w As BinaryWriter, type As Byte, status As UShort, rows As Long)
        w.Write(type) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
