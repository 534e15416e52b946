' Stand-in for Microsoft SQL Server (it cannot be had here). It listens on 127.0.0.1, speaks only the part of
' TDS 7.4 that System.Data.SqlClient under Mono uses, and serves one database from a plain data file whose
' tab-separated lines are: database <name>, language <default>, message <module> <type> <code> <lg> <text>,
' param <module> <code> [<value>].
' Start: mono SqlServer.exe <port> <data file>
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class SqlServerStandIn
    Private ReadOnly databaseName As String
    Private ReadOnly defaultLanguage As String
    Private ReadOnly messages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly cabinetParams As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub Main(ByVal args As String())
        Dim server As New SqlServerStandIn(args(1))
        server.Start(CInt(args(0)))
        Console.WriteLine("SQL Server stand-in: database {0} on 127.0.0.1,{1}", server.databaseName, args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal dataFile As String)
        For Each line In File.ReadAllLines(dataFile)
            Dim f As String() = line.Split(ControlChars.Tab)
            Select Case f(0)
                Case "database"
                    databaseName = f(1)
                Case "language"
                    defaultLanguage = f(1)
                Case "message"
                    messages(String.Join(ControlChars.Tab, f, 1, 4)) = f(5)
                Case "param"
                    cabinetParams(f(1) & ControlChars.Tab & f(2)) = If(f.Length > 3, f(3), Nothing)
            End Select
        Next
    End Sub

    ''' <summary>Accepts connections on a background thread, one thread a connection.</summary>
    Public Sub Start(ByVal port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(Sub()
                                     Do
                                         Dim client As TcpClient = listener.AcceptTcpClient()
                                         Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                         session.Start()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim body As Byte() = ReadMessage(stream, type)
                    If body Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply, Encoding.Unicode)
                    Select Case type
                        Case &H12
                            ' PRELOGIN: VERSION and ENCRYPTION (0x02, not supported), then the terminator.
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10
                            Login(body, w)
                        Case &H3
                            Rpc(body, w)
                        ' Any other message, such as a SQL batch or an attention, ends the session
                        ' here, where SQL Server would run or answer it.
                        Case Else
                            Exit Do
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has closed.</summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, data) Then Return Nothing
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim read As Integer = 0
        While read < buffer.Length
            Dim n As Integer = stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result, split into packets of at most 4096 bytes.</summary>
    Private Shared Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            ' Packets carry at most 4088 data bytes after the 8-byte header, whatever size the
            ' login asked for; SQL Server uses the size agreed at login.
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
        Loop Until offset = data.Length
    End Sub

    ''' <summary>LOGIN7: any login to the served database is accepted; another database is refused.</summary>
    Private Sub Login(ByVal body As Byte(), ByVal w As BinaryWriter)
        Dim database As String = Encoding.Unicode.GetString(body, BitConverter.ToUInt16(body, 68), BitConverter.ToUInt16(body, 70) * 2)
        If Not String.Equals(database, databaseName, StringComparison.OrdinalIgnoreCase) Then
            WriteError(w, 4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database))
            WriteDone(w, &HFD, 2, 0)
            Return
        End If
        ' Only LOGINACK and a collation change are sent; SQL Server also reports the database,
        ' language and packet size in ENVCHANGE tokens.
        WriteToken(w, &HAD, Sub(t)
                                t.Write(New Byte() {1, &H74, 0, 0, 4})
                                WriteBVarChar(t, "SQL Server stand-in")
                                t.Write(New Byte() {15, 0, 7, &HD0})
                            End Sub)
        ' ENVCHANGE 7: the collation (Latin1_General_CI_AS), which the client needs for NVARCHAR parameters.
        WriteToken(w, &HE3, Sub(t) t.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}))
        WriteDone(w, &HFD, 0, 0)
    End Sub

    ''' <summary>RPC: runs one of the served stored procedures and returns its single NVARCHAR value.</summary>
    Private Sub Rpc(ByVal body As Byte(), ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(body), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        ' The procedure must come by name; TDS also lets a client name some system procedures by
        ' id, which is not read here.
        Dim procedure As String = New String(r.ReadChars(r.ReadUInt16()))
        r.ReadUInt16()
        Dim args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < body.Length
            ' Every parameter is read as NVARCHAR with a 2-byte length; SQL Server takes every TDS
            ' type, so another type would be misread.
            Dim name As String = New String(r.ReadChars(r.ReadByte()))
            ' Status, type (0xE7, NVARCHAR), maximum length and collation.
            r.ReadBytes(9)
            Dim length As Integer = r.ReadUInt16()
            args(name) = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End While

        Dim value As String = Nothing
        Select Case procedure.Replace("[", "").Replace("]", "").ToLower()
            Case "dbo.sp_portaltopmessage"
                Dim key As String = String.Join(ControlChars.Tab, args("@cModule"), args("@cType"), args("@cCode"), If(args("@cLg"), defaultLanguage))
                If Not messages.TryGetValue(key, value) Then value = args("@default")
            Case "dbo.sp_cabinetparam"
                cabinetParams.TryGetValue(args("@cModule") & ControlChars.Tab & args("@cCode"), value)
            Case Else
                WriteError(w, 2812, 16, String.Format("Could not find stored procedure '{0}'.", procedure))
                WriteDone(w, &HFE, 2, 0)
                Return
        End Select

        ' COLMETADATA: one nullable NVARCHAR(4000) column with no name, then the ROW and DONEPROC (count).
        w.Write(New Byte() {&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, 0, &HD1})
        If value Is Nothing Then
            w.Write(UShort.MaxValue)
        Else
            w.Write(CUShort(value.Length * 2))
            w.Write(value.ToCharArray())
        End If
        ' No RETURNSTATUS token comes before this DONEPROC; SQL Server sends one after each
        ' procedure.
        WriteDone(w, &HFE, &H10, 1)
    End Sub

    Private Shared Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal write As Action(Of BinaryWriter))
        Dim body As New MemoryStream
        write(New BinaryWriter(body, Encoding.Unicode))
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(text.ToCharArray())
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal number As Integer, ByVal severity As Byte, ByVal message As String)
        WriteToken(w, &HAA, Sub(t)
                                t.Write(number)
                                t.Write(New Byte() {1, severity})
                                t.Write(CUShort(message.Length))
                                t.Write(message.ToCharArray())
                                WriteBVarChar(t, "SQL Server stand-in")
                                WriteBVarChar(t, "")
                                t.Write(1)
                            End Sub)
    End Sub

    ''' <summary>DONE or DONEPROC; the "more" bit is never set, as each is the last token of its reply.</summary>
    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub
End Class
