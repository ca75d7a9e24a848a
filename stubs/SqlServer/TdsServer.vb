' Stand-in for SQL Server: a small TDS server on 127.0.0.1 (port from the command line) that speaks
' enough of the protocol for Mono's SqlClient (prelogin without encryption, login, RPC calls with
' named parameters, output parameters, one result set) and carries out the five hp_sys_image_*
' procedures on an in-memory store.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class TdsServer
    Private Class Parameter
        Public Name As String
        Public IsOutput As Boolean
        Public TypeCode As Byte
        ''' <summary>The type info after the type code, which an output value is sent back with.</summary>
        Public TypeInfo As Byte()
        Public Value As Object
    End Class

    Private Class Record
        Public DocumentKey As Long
        Public Description As String
        Public FileName As String
    End Class

    ''' <summary>
    ''' Documents and records are kept only in this process's memory and are lost when it ends,
    ''' unlike SQL Server, which keeps them in the database.
    ''' </summary>
    Private ReadOnly Documents As New Dictionary(Of Long, Byte())
    Private ReadOnly Records As New Dictionary(Of String, Record)
    Private NextKey As Long = 1
    Private ReadOnly Listener As TcpListener

    Shared Sub Main(ByVal args() As String)
        Dim server As New TdsServer(CInt(args(0)))
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening; port 0 takes a free one.</summary>
    Public Sub New(ByVal port As Integer)
        Listener = New TcpListener(IPAddress.Loopback, port)
        Listener.Start()
        Dim acceptor As New Threading.Thread(AddressOf AcceptClients)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub AcceptClients()
        Do
            Dim client As TcpClient = Listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message() As Byte = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' prelogin: version 16, encryption not supported, no MARS
                            Send(stream, New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0})
                        ' Any login is acknowledged without checking the user name or password,
                        ' unlike SQL Server, which refuses wrong credentials.
                        Case &H10 ' login: acknowledged as TDS 7.4
                            Dim reply As New MemoryStream()
                            Dim w As New BinaryWriter(reply)
                            Dim name() As Byte = Encoding.Unicode.GetBytes("stand-in")
                            w.Write(CByte(&HAD))
                            w.Write(CUShort(10 + name.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
                            w.Write(name)
                            w.Write(New Byte() {16, 0, 0, 0})
                            ' The default collation, which the client sends with its text parameters.
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                            WriteDone(w, &HFD, 0, 0)
                            Send(stream, reply.ToArray())
                        Case 3 ' RPC
                            Send(stream, CallProcedure(message))
                    End Select
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads packets until the one marked end of message and joins their data.</summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            ReadExactly(stream, header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            ReadExactly(stream, data)
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Sub ReadExactly(ByVal stream As Stream, ByVal buffer() As Byte)
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
    End Sub

    ''' <summary>Sends a reply as tabular result packets of at most 4096 bytes.</summary>
    Private Shared Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Buffer.BlockCopy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal rows As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(rows)
    End Sub

    ''' <summary>Reads an RPC request, carries out the procedure and returns the reply's tokens.</summary>
    Private Function CallProcedure(ByVal message() As Byte) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim procedure As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16()
        Dim parameters As New List(Of Parameter)
        While r.BaseStream.Position < message.Length
            parameters.Add(ReadParameter(r))
        End While
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p As Parameter In parameters
            args(p.Name) = p.Value
        Next
        Dim outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim row() As Byte = Nothing
        SyncLock Me
            ' A procedure name not listed here runs nothing, and the call still succeeds with null
            ' output values, unlike SQL Server, which reports an error for a procedure that does
            ' not exist.
            Select Case procedure
                Case "hp_sys_image_save"
                    outputs("@PrimaryKey") = NextKey
                    Documents(NextKey) = CType(args("@Image"), Byte())
                    NextKey += 1
                Case "hp_sys_image_save_info"
                    Records(RecordId(args("@PrimaryKey_Npp"), args("@PrimaryKey_Ncolumn"), args("@PrimaryKey_DepData"))) =
                        New Record With {.DocumentKey = CLng(args("@PrimaryKey_ENP")),
                                         .Description = CStr(args("@DescriptionImage")), .FileName = CStr(args("@PhotoFileName"))}
                Case "hp_sys_image_get_info"
                    Dim found As Record = Nothing
                    If Records.TryGetValue(RecordId(args("@PrimaryKey_Npp"), args("@PrimaryKey_Ncolumn"), args("@PrimaryKey_DepData")), found) Then
                        outputs("@DescriptionImage") = found.Description
                        outputs("@PhotoFileName") = found.FileName
                        outputs("@HideNumber") = found.DocumentKey
                    End If
                Case "hp_sys_image_get"
                    Documents.TryGetValue(CLng(args("@PrimaryKey_ENP")), row)
                Case "hp_sys_image_del"
                    Dim id As String = RecordId(args("@PrimaryKey_ENP"), args("@ColumnImage"), args("@PrimaryKey_DepData"))
                    Dim found As Record = Nothing
                    If Records.TryGetValue(id, found) Then
                        Documents.Remove(found.DocumentKey)
                        Records.Remove(id)
                    End If
            End Select
        End SyncLock

        Dim reply As New MemoryStream()
        Dim w As New BinaryWriter(reply)
        If row IsNot Nothing Then
            ' One result set: a single varbinary(max) column ImageData and one row.
            w.Write(New Byte() {&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HA5, &HFF, &HFF, 9})
            w.Write(Encoding.Unicode.GetBytes("ImageData"))
            w.Write(CByte(&HD1))
            w.Write(CLng(row.Length))
            If row.Length > 0 Then
                w.Write(row.Length)
                w.Write(row)
            End If
            w.Write(0)
            WriteDone(w, &HFF, &H11, 1)
        End If
        w.Write(CByte(&H79))
        w.Write(0)
        For i As Integer = 0 To parameters.Count - 1
            Dim p As Parameter = parameters(i)
            If Not p.IsOutput Then Continue For
            Dim value As Object = Nothing
            outputs.TryGetValue(p.Name, value)
            w.Write(CByte(&HAC))
            w.Write(CUShort(i))
            w.Write(CByte(p.Name.Length))
            w.Write(Encoding.Unicode.GetBytes(p.Name))
            w.Write(CByte(1))
            w.Write(0)
            w.Write(CUShort(0))
            w.Write(p.TypeCode)
            w.Write(p.TypeInfo)
            If p.TypeCode = &H26 Then
                If value Is Nothing Then
                    w.Write(CByte(0))
                ElseIf p.TypeInfo(0) = 8 Then
                    w.Write(CByte(8))
                    w.Write(CLng(value))
                Else
                    w.Write(CByte(4))
                    w.Write(CInt(value))
                End If
            ElseIf value Is Nothing Then
                w.Write(UShort.MaxValue)
            Else
                Dim text() As Byte = Encoding.Unicode.GetBytes(CStr(value))
                w.Write(CUShort(text.Length))
                w.Write(text)
            End If
        Next
        WriteDone(w, &HFE, 0, 0)
        Return reply.ToArray()
    End Function

    Private Shared Function RecordId(ByVal npp As Object, ByVal column As Object, ByVal key As Object) As String
        Return CLng(npp) & "|" & CLng(column) & "|" & CLng(key)
    End Function

    ''' <summary>Reads one RPC parameter: its name, status, type info and value. The calls send
    ''' bigint and int (INTN), nvarchar and image parameters.</summary>
    Private Shared Function ReadParameter(ByVal r As BinaryReader) As Parameter
        Dim p As New Parameter
        p.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
        p.IsOutput = (r.ReadByte() And 1) = 1
        p.TypeCode = r.ReadByte()
        Select Case p.TypeCode
            Case &H26
                p.TypeInfo = New Byte() {r.ReadByte()}
                Dim size As Integer = r.ReadByte()
                If size > 0 Then
                    Dim number(7) As Byte
                    r.Read(number, 0, size)
                    If (number(size - 1) And &H80) <> 0 Then
                        For i As Integer = size To 7
                            number(i) = &HFF
                        Next
                    End If
                    p.Value = BitConverter.ToInt64(number, 0)
                End If
            Case &H22
                r.ReadInt32()
                Dim size As Integer = r.ReadInt32()
                If size >= 0 Then p.Value = r.ReadBytes(size)
            Case &HE7
                p.TypeInfo = r.ReadBytes(7)
                Dim size As Integer = r.ReadUInt16()
                If size <> &HFFFF Then p.Value = Encoding.Unicode.GetString(r.ReadBytes(size))
            Case Else
                Throw New NotSupportedException("parameter type " & p.TypeCode)
        End Select
        Return p
    End Function
End Class
