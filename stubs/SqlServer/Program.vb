' Stand-in for the SQL Server instance localhost\DALDARIX that dbAccess connects to: it answers SSRP on
' UDP 127.0.0.1:1434, speaks the part of TDS that Mono's SqlClient uses with dbAccess, and runs each
' statement in SQLite, in garrivia.db in the working folder (made from the schema file given as argument).
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program
    Const TcpPort As Integer = 1433
    Private Db As SqliteConnection
    Private ReadOnly DbLock As New Object
    Private ReadOnly Collation As Byte() = Convert.FromHexString("0904D00001")

    Sub Main(args As String())
        Dim isNew As Boolean = Not IO.File.Exists("garrivia.db")
        Db = New SqliteConnection("Data Source=garrivia.db")
        Db.Open()
        If isNew Then
            Using command As New SqliteCommand(IO.File.ReadAllText(args(0)), Db)
                command.ExecuteNonQuery()
            End Using
        End If
        Dim ssrp As New Threading.Thread(AddressOf AnswerSsrp) With {.IsBackground = True}
        ssrp.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, TcpPort)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ' Each connection gets its own thread, but DbLock in Execute lets only one statement
            ' run at a time, unlike SQL Server, which runs sessions concurrently.
            Dim connection As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            connection.Start()
        Loop
    End Sub

    ' SSRP: 04 "instance" 00 asks for the TCP port of an instance
    Sub AnswerSsrp()
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Do
            Dim sender As IPEndPoint = Nothing
            Dim request As Byte() = udp.Receive(sender)
            Dim instance As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
            If request(0) = 4 AndAlso instance.Equals("DALDARIX", StringComparison.OrdinalIgnoreCase) Then
                Dim text As Byte() = Encoding.ASCII.GetBytes("tcp;" & TcpPort & ";;")
                Dim reply As Byte() = New Byte() {5, text.Length And 255, text.Length >> 8}.Concat(text).ToArray
                udp.Send(reply, reply.Length, sender)
            End If
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' prelogin: version, no encryption
                            WriteMessage(stream, Convert.FromHexString("00000B00060100110001FF0F0007D0000002"))
                        Case &H10 ' login7: any login is accepted
                            WriteMessage(stream, LoginReply())
                        Case &H1 ' SQL batch
                            Dim start As Integer = BitConverter.ToInt32(message, 0)
                            WriteMessage(stream, Execute(Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of SqliteParameter)))
                        Case &H3 ' RPC: sp_executesql
                            WriteMessage(stream, ExecuteRpc(message))
                    End Select
                Loop
            Catch ex As IO.IOException
                ' the client closed the connection
            End Try
        End Using
    End Sub

    Function ReadMessage(stream As IO.Stream, ByRef type As Byte) As Byte()
        Dim message As New IO.MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray
    End Function

    Sub WriteMessage(stream As IO.Stream, data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Dim last As Boolean
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, packetId Mod 256, 0})
            stream.Write(data, offset, size)
            offset += size
            packetId += 1
        Loop Until last
    End Sub

    Function LoginReply() As Byte()
        Dim out As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(out)
        w.Write(Convert.FromHexString("E308000705" & Convert.ToHexString(Collation) & "00"))
        Dim program As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + program.Length))
        w.Write(Convert.FromHexString("0174000004"))
        w.Write(CByte(program.Length \ 2))
        w.Write(program)
        w.Write(Convert.FromHexString("0F0007D0"))
        WriteDone(w, 0, 0, 0)
        Return out.ToArray
    End Function

    Sub WriteDone(w As IO.BinaryWriter, status As Integer, command As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Sub WriteText(w As IO.BinaryWriter, text As String)
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        w.Write(CUShort(bytes.Length))
        w.Write(bytes)
    End Sub

    ' sp_executesql: @stmt, @params, then one NVARCHAR value for each parameter
    Function ExecuteRpc(message As Byte()) As Byte()
        Dim pos As Integer = BitConverter.ToInt32(message, 0) + 6
        Dim values As New List(Of Object)
        Dim parameters As New List(Of SqliteParameter)
        Do While pos < message.Length
            Dim name As String = Encoding.Unicode.GetString(message, pos + 1, message(pos) * 2)
            pos += 1 + message(pos) * 2 + 1 + 8
            Dim length As Integer = BitConverter.ToUInt16(message, pos)
            pos += 2
            Dim value As Object = DBNull.Value
            If length <> &HFFFF Then
                value = Encoding.Unicode.GetString(message, pos, length)
                pos += length
            End If
            If name = "" Then values.Add(value) Else parameters.Add(New SqliteParameter(name, value))
        Loop
        Return Execute(values(0), parameters)
    End Function

    Function Execute(sql As String, parameters As List(Of SqliteParameter)) As Byte()
        Dim out As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(out)
        SyncLock DbLock
            Try
                ' Statements run in SQLite, not SQL Server: only the lowercase text isnull( is
                ' rewritten to ifnull(, and all other text is passed on unchanged.
                Using command As New SqliteCommand(sql.Replace("isnull(", "ifnull("), Db)
                    command.Parameters.AddRange(parameters)
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        If reader.FieldCount = 0 Then
                            Dim verb As Integer = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, sql.TrimStart.Split(" "c)(0).ToUpperInvariant)
                            If verb < 0 Then WriteDone(w, 0, 0, 0) Else WriteDone(w, &H10, &HC3 + verb, reader.RecordsAffected)
                            Return out.ToArray
                        End If
                        w.Write(CByte(&H81))
                        w.Write(CUShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            w.Write(Convert.FromHexString("000000000900E7401F"))
                            w.Write(Collation)
                            w.Write(CByte(reader.GetName(i).Length))
                            w.Write(Encoding.Unicode.GetBytes(reader.GetName(i)))
                        Next
                        Dim rows As Long = 0
                        While reader.Read
                            w.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then
                                    w.Write(CUShort(&HFFFF))
                                Else
                                    ' Every non-null value goes out as invariant-culture text,
                                    ' whatever its SQLite type, whereas SQL Server sends each
                                    ' column in its own type.
                                    WriteText(w, Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                                End If
                            Next
                            rows += 1
                        End While
                        WriteDone(w, &H10, &HC1, rows)
                    End Using
                End Using
            Catch ex As SqliteException
                out.SetLength(0)
                Dim text As Byte() = Encoding.Unicode.GetBytes(ex.Message)
                w.Write(CByte(&HAA))
                w.Write(CUShort(14 + text.Length))
                w.Write(50000)
                w.Write(New Byte() {1, 16})
                w.Write(CUShort(ex.Message.Length))
                w.Write(text)
                w.Write(CUShort(0))
                w.Write(1)
                WriteDone(w, 2, 0, 0)
            End Try
        End SyncLock
        Return out.ToArray
    End Function
End Module
