' Stand-in for SQL Server and the registrar's stored procedures: the TDS side of one client
' connection, as much as Mono's SqlClient needs (../shared/NOTES.md has the layouts).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

' A stored procedure refuses the call: the client gets a TDS error and SqlClient throws.
Public Class ProcedureError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class TdsSession
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    ' Latin1_General, code page 1252: varchar parameters arrive in it.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const MaxPacket As Integer = 4096

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Using client
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 : Send(PreloginAnswer())
                        ' Any login is accepted without reading its user or password; SQL Server
                        ' checks them and refuses a bad one with an error token.
                        Case &H10 : Send(LoginAnswer())
                        Case &H3 : Send(RpcAnswer(message))
                        Case &H6 : Send(Done(&HFD, &H20, 0, 0))
                        ' A SQL batch, like any other message type, gets only an empty DONE here,
                        ' whereas SQL Server would run its statements.
                        Case Else : Send(Done(&HFD, 0, 0, 0))
                    End Select
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ' One message, over as many packets as it spans; Nothing when the client has gone.
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body = ReadExactly((CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ' Sends a reply as tabular-result packets of at most 4096 bytes.
    Private Sub Send(ByVal payload As Byte())
        Dim offset = 0
        Dim packetId = 1
        Do
            ' Packets stay at 4096 bytes whatever size the client's login asks for, and no
            ' packet-size change is announced, unlike SQL Server.
            Dim size = Math.Min(MaxPacket - 8, payload.Length - offset)
            Dim last = offset + size = payload.Length
            Dim length = size + 8
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, CByte(packetId And &HFF), 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreloginAnswer() As Byte()
        ' VERSION at 26 (6 bytes), ENCRYPTION at 32 (not supported), INSTOPT at 33, THREADID at 34
        ' (empty), MARS at 34; then the terminator and the data.
        Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    Private Function LoginAnswer() As Byte()
        Dim w = NewWriter()
        Dim database As New MemoryStream
        database.WriteByte(1)
        WriteBVarChar(New BinaryWriter(database), "LorveRix")
        WriteBVarChar(New BinaryWriter(database), "master")
        WriteToken(w, &HE3, database.ToArray())
        Dim collationChange As New List(Of Byte) From {7, 5}
        collationChange.AddRange(Collation)
        collationChange.Add(0)
        WriteToken(w, &HE3, collationChange.ToArray())
        Dim ack As New MemoryStream
        ack.Write({1, &H74, 0, 0, 4}, 0, 5)
        WriteBVarChar(New BinaryWriter(ack), "SQL Server stand-in")
        ack.Write({15, 0, 7, &HD0}, 0, 4)
        WriteToken(w, &HAD, ack.ToArray())
        w.Write(Done(&HFD, 0, 0, 0))
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Function RpcAnswer(ByVal message As Byte()) As Byte()
        Dim w = NewWriter()
        Dim name As String = ""
        Try
            Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
            r.BaseStream.Position = r.ReadUInt32()
            Dim nameLength = r.ReadUInt16()
            ' A call by procedure id is refused here; SQL Server also accepts its well-known ids,
            ' such as that of sp_executesql.
            If nameLength = &HFFFF Then Throw New ProcedureError(2812, "Procedures are called by name here.")
            name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)).Trim()
            r.ReadUInt16()
            Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim parameterName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).Trim().TrimStart("@"c)
                ' The parameter's status flags are skipped, so output parameters never come back,
                ' while SQL Server returns them as RETURNVALUE tokens.
                r.ReadByte()
                parameters(parameterName) = ReadValue(r)
            End While
            For Each table In Procedures.Run(name, New Params(parameters))
                WriteTable(w, table)
            Next
            ' The return status is always 0 here; SQL Server sends the value the procedure
            ' returned.
            w.Write(CByte(&H79))
            w.Write(0)
            w.Write(Done(&HFE, 0, 0, 0))
        Catch ex As Exception
            Dim number = If(TypeOf ex Is ProcedureError, CType(ex, ProcedureError).Number, 50000)
            Program.Log("error " & number & " in " & name & ": " & ex.Message)
            w = NewWriter()
            Dim body As New MemoryStream
            Dim bw As New BinaryWriter(body)
            bw.Write(number)
            bw.Write(CByte(1))
            bw.Write(CByte(16))
            bw.Write(CUShort(ex.Message.Length))
            bw.Write(Encoding.Unicode.GetBytes(ex.Message))
            WriteBVarChar(bw, "stand-in")
            WriteBVarChar(bw, name)
            bw.Write(1)
            WriteToken(w, &HAA, body.ToArray())
            w.Write(Done(&HFE, 2, 0, 0))
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' The value of one RPC parameter, by the types SqlClient sends for this code.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HA7, &HAF, &HE7, &HEF
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                Dim text = If(type >= &HE7, Encoding.Unicode, Ansi)
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
                    Dim chunks As New MemoryStream
                    Do
                        Dim chunk = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        chunks.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    Return text.GetString(chunks.ToArray())
                End If
                Dim length = r.ReadUInt16()
                If length = &HFFFF Then Return Nothing
                Return text.GetString(r.ReadBytes(length))
            Case &H26, &H6D, &H6F, &H68
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Select Case type
                    Case &H26 : Return If(length = 8, r.ReadInt64(), If(length = 4, r.ReadInt32(), If(length = 2, CLng(r.ReadInt16()), CLng(r.ReadByte()))))
                    Case &H6D : Return If(length = 8, r.ReadDouble(), CDbl(r.ReadSingle()))
                    Case &H68 : Return r.ReadByte() <> 0
                    Case Else
                        If length = 4 Then Return New Date(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                        Return New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10.0 / 3)
                End Select
            Case Else
                ' Only the types above are read; SQL Server takes many more, such as decimal and
                ' varbinary.
                Throw New ProcedureError(8016, "Parameter type 0x" & type.ToString("X2") & " is not supported here.")
        End Select
    End Function

    ' A result set: every column NVARCHAR, every value its text.
    Private Sub WriteTable(ByVal w As BinaryWriter, ByVal table As DataTable)
        w.Write(CByte(&H81))
        w.Write(CUShort(table.Columns.Count))
        For Each column As DataColumn In table.Columns
            w.Write(0)
            w.Write(CUShort(9))
            w.Write(CByte(&HE7))
            w.Write(CUShort(8000))
            w.Write(Collation)
            WriteBVarChar(w, column.ColumnName)
        Next
        For Each row As DataRow In table.Rows
            w.Write(CByte(&HD1))
            For Each value In row.ItemArray
                If value Is Nothing OrElse IsDBNull(value) Then
                    w.Write(CUShort(&HFFFF))
                Else
                    Dim text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                    Dim bytes = Encoding.Unicode.GetBytes(If(text.Length > 4000, text.Substring(0, 4000), text))
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
                End If
            Next
        Next
        w.Write(Done(&HFF, &H11, &HC1, table.Rows.Count))
    End Sub

    Private Shared Function Done(ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long) As Byte()
        Dim body As New MemoryStream
        Dim w As New BinaryWriter(body)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
        Return body.ToArray()
    End Function

    Private Shared Function NewWriter() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Private Shared Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal body As Byte())
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Class
