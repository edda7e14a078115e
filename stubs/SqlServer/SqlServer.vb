' A plain stand-in for SQL Server, not a database server. It speaks enough TDS 7.4 on 127.0.0.1 for
' System.Data.SqlClient to log in and call the paging procedures of src/DataLayer/SqlPaging.sql,
' whose count and page it computes on an in-memory SQLite database.
' Start: dotnet run --project stubs/SqlServer -- PORT FILE.sql ...
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

''' <summary>
''' Serves TDS on the loopback port named by the first argument, after running each SQL file named
''' after it on one in-memory SQLite connection. Each accepted client gets a background thread that
''' reads whole messages, answers prelogin and login with fixed tokens, and answers an RPC for
''' either of the two paging procedures with a count query and a page query. Those two queries run
''' under a lock on the shared connection.
''' </summary>
Module SqlServer
    Private ReadOnly Database As New SqliteConnection("Data Source=:memory:")
    ' Latin1_General_CI_AS, sent as the default collation and with each NVARCHAR column.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Database.Open()
        For Each file In args.Skip(1)
            Using command = Database.CreateCommand()
                command.CommandText = IO.File.ReadAllText(file)
                command.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim stream = client.GetStream()
        Dim packetSize = 4096
        Using client
            Do
                Dim type As Byte
                Dim message = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New MemoryStream()
                Dim writer As New BinaryWriter(reply)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION (not supported), then the terminator.
                        writer.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is taken.
                        packetSize = BitConverter.ToInt32(message, 8)
                        Token(writer, &HAD, Sub(body)
                                                body.Write(CByte(1))
                                                body.Write(New Byte() {&H74, 0, 0, 4})
                                                BVarChar(body, "SQL Server stand-in")
                                                body.Write(New Byte() {15, 0, 7, &HD0})
                                            End Sub)
                        Token(writer, &HE3, Sub(body)
                                                body.Write(CByte(4))
                                                BVarChar(body, packetSize.ToString())
                                                BVarChar(body, "4096")
                                            End Sub)
                        Token(writer, &HE3, Sub(body)
                                                body.Write(New Byte() {7, 5})
                                                body.Write(Collation)
                                                body.Write(CByte(0))
                                            End Sub)
                        Done(writer, &HFD, 0, 0)
                    Case &H3
                        Rpc(New BinaryReader(New MemoryStream(message), Encoding.Unicode), writer)
                End Select
                Send(stream, reply.ToArray(), packetSize)
            Loop
        End Using
    End Sub

    ' Reads the packets of one message up to the one marked end of message; Nothing once the client has gone.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, data) Then Return Nothing
            message.Write(data)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Try
            stream.ReadExactly(buffer)
            Return True
        Catch ex As Exception When TypeOf ex Is EndOfStreamException OrElse TypeOf ex Is IOException
            Return False
        End Try
    End Function

    ' Sends a tabular result in packets no larger than the negotiated size.
    Private Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim length = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + length = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((length + 8) >> 8), CByte((length + 8) And 255), 0, 51, packetId, 0})
            stream.Write(data, offset, length)
            offset += length
            packetId = CByte((packetId + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    ' Answers an RPC request: the paging procedures by name, and SQL Server's error for any other.
    Private Sub Rpc(request As BinaryReader, writer As BinaryWriter)
        request.BaseStream.Position = request.ReadInt32() ' ALL_HEADERS
        Dim name = New String(request.ReadChars(request.ReadUInt16()))
        request.ReadUInt16()
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ordinals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Do While request.BaseStream.Position < request.BaseStream.Length
            Dim parameter = New String(request.ReadChars(request.ReadByte()))
            ordinals(parameter) = ordinals.Count
            Dim isDefault = (request.ReadByte() And 2) = 2
            Dim value As String = Nothing
            ' Only NVARCHAR and INTN parameters are read here. Any other type throws
            ' NotSupportedException instead of being answered, whereas SQL Server accepts every
            ' parameter type.
            Select Case request.ReadByte()
                Case &HE7 ' NVARCHAR
                    request.ReadBytes(7)
                    Dim length = request.ReadUInt16()
                    If length <> &HFFFF Then value = Encoding.Unicode.GetString(request.ReadBytes(length))
                Case &H26 ' INTN
                    request.ReadByte()
                    Dim length = request.ReadByte()
                    If length > 0 Then value = request.ReadInt32().ToString()
                Case Else
                    Throw New NotSupportedException("parameter type of " & parameter)
            End Select
            If Not isDefault Then values(parameter) = value
        Loop

        Dim argument = Function(parameter As String, fallback As String) If(values.ContainsKey(parameter), values(parameter), fallback)
        Dim table = argument("@Table", Nothing)
        Dim key = argument("@PrimaryKeyField", Nothing)
        Dim field = argument("@Field", "*")
        Dim where = argument("@Where", "")
        Dim groupBy = argument("@GroupBy", "")
        Dim orderBy = argument("@OrderBy", "")
        Dim filter = If(where = "", "", " WHERE " & where)
        Dim group = If(groupBy = "", "", " GROUP BY " & groupBy)
        Dim order = " ORDER BY " & If(orderBy = "", key, orderBy)
        Dim page As String
        If name.Equals("sys_QuickSortPaging", StringComparison.OrdinalIgnoreCase) Then
            page = "SELECT " & field & " FROM " & table & " WHERE " & If(where = "", "", "(" & where & ") AND ") & key &
                " NOT IN (SELECT " & key & " FROM " & table & filter & group & order & " LIMIT $Skip)" & group & order & " LIMIT $PageSize"
        ElseIf name.Equals("sys_SortDataPager", StringComparison.OrdinalIgnoreCase) Then
            page = "SELECT * FROM (SELECT " & field & ", ROW_NUMBER() OVER (" & order & ") AS RowNumber FROM " & table & filter & group &
                ") AS Numbered WHERE RowNumber > $Skip AND RowNumber <= $Skip + $PageSize ORDER BY RowNumber"
        Else
            [Error](writer, 2812, "Could not find stored procedure '" & name & "'.")
            Return
        End If

        Try
            SyncLock Database
                Dim pageSize = CInt(values("@PageSize"))
                Dim command = Database.CreateCommand()
                command.CommandText = "SELECT COUNT(*) FROM (SELECT 1 AS One FROM " & table & filter & group & ") AS Matched"
                Dim recordCount = CInt(CLng(command.ExecuteScalar()))
                command.CommandText = page
                command.Parameters.AddWithValue("$Skip", (CInt(values("@PageNumber")) - 1) * pageSize)
                command.Parameters.AddWithValue("$PageSize", pageSize)
                Using reader = command.ExecuteReader()
                    Rows(writer, reader)
                End Using
                writer.Write(CByte(&H79)) ' RETURNSTATUS
                writer.Write(0)
                writer.Write(CByte(&HAC)) ' RETURNVALUE: @RecordCount, an output INTN of 4 bytes
                writer.Write(CUShort(ordinals("@RecordCount")))
                BVarChar(writer, "@RecordCount")
                writer.Write(CByte(1))
                writer.Write(0)
                writer.Write(New Byte() {1, 0, &H26, 4, 4})
                writer.Write(recordCount)
                Done(writer, &HFE, 0, 0)
            End SyncLock
        Catch ex As SqliteException
            writer.BaseStream.SetLength(0)
            [Error](writer, 50000, ex.Message)
        End Try
    End Sub

    ' COLMETADATA with an NVARCHAR column for each of the reader's, a ROW for each row, and DONEINPROC.
    Private Sub Rows(writer As BinaryWriter, reader As SqliteDataReader)
        ' Every column is described as NVARCHAR, and each value is sent as its invariant-culture
        ' text. Numbers therefore reach the client as strings, unlike SQL Server, which sends each
        ' column in its own type.
        writer.Write(CByte(&H81))
        writer.Write(CUShort(reader.FieldCount))
        For column = 0 To reader.FieldCount - 1
            writer.Write(0)
            writer.Write(New Byte() {1, 0, &HE7, &H40, &H1F})
            writer.Write(Collation)
            BVarChar(writer, reader.GetName(column))
        Next
        Dim count = 0L
        Do While reader.Read()
            writer.Write(CByte(&HD1))
            For column = 0 To reader.FieldCount - 1
                If reader.IsDBNull(column) Then
                    writer.Write(UShort.MaxValue)
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(column), CultureInfo.InvariantCulture))
                    writer.Write(CUShort(text.Length))
                    writer.Write(text)
                End If
            Next
            count += 1
        Loop
        Done(writer, &HFF, &H11, count)
    End Sub

    Private Sub [Error](writer As BinaryWriter, number As Integer, message As String)
        Token(writer, &HAA, Sub(body)
                                body.Write(number)
                                body.Write(New Byte() {1, 16})
                                body.Write(CUShort(message.Length))
                                body.Write(Encoding.Unicode.GetBytes(message))
                                BVarChar(body, "127.0.0.1")
                                BVarChar(body, "")
                                body.Write(1)
                            End Sub)
        Done(writer, &HFE, 2, 0)
    End Sub

    ' DONE, DONEPROC or DONEINPROC: status, current command, row count.
    Private Sub Done(writer As BinaryWriter, type As Byte, status As UShort, count As Long)
        writer.Write(type)
        writer.Write(status)
        writer.Write(CUShort(If(type = &HFF, &HC1, 0)))
        writer.Write(count)
    End Sub

    ' A token whose body follows its length.
    Private Sub Token(writer As BinaryWriter, type As Byte, write As Action(Of BinaryWriter))
        Dim body As New MemoryStream()
        write(New BinaryWriter(body))
        writer.Write(type)
        writer.Write(CUShort(body.Length))
        writer.Write(body.ToArray())
    End Sub

    Private Sub BVarChar(writer As BinaryWriter, text As String)
        writer.Write(CByte(text.Length))
        writer.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
