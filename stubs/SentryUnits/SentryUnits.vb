' Stand-in for Sentry units, which are devices that this machine lacks. "SentryUnits N" runs N units
' on 127.0.0.2, 127.0.0.3, ... (3 when no N is given). Every unit but the last reaches one remote
' ADM. It answers as the program's code expects a unit to:
' - UDP 733 (broadcast): "ID" gives the SID and the name; "STATUS" gives the ADM operation record.
' - UDP 734 on the unit's IP: "GETSIDS:", "SETNAME:", RAM read (F0 00 addr, N zero bytes) and
'   write (0F 00 addr data), with the remote ADM transfer block at 0x04..0x0F.
' - TCP 732 on the unit's IP: the bootloader, which welcomes, echoes every byte and checks each
'   Intel HEX line when its CR LF arrives.
' It prints each name set, and for each upload the number of lines and of bad checksums.
Module StandIn

    Sub Main(ByVal args() As String)
        Dim count As Integer = If(args.Length > 0, CInt(args(0)), 3)
        Dim units As New List(Of SentryUnit)
        For n As Integer = 1 To count
            units.Add(New SentryUnit(n, n < count))
        Next
        Dim broadcasts As New UdpClient()
        broadcasts.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        broadcasts.Client.Bind(New IPEndPoint(IPAddress.Any, 733))
        Console.WriteLine(count & " Sentry units on 127.0.0.2 to 127.0.0." & (count + 1))
        Do
            Dim sender As IPEndPoint = Nothing
            Dim command As String = Text.Encoding.ASCII.GetString(broadcasts.Receive(sender))
            For Each unit As SentryUnit In units
                If command = "ID" Then unit.Reply(unit.Ident(), sender)
                If command = "STATUS" Then unit.Reply(unit.Status(), sender)
            Next
        Loop
    End Sub

    ''' <summary>Hex digits of a tag, last byte first, as the program prints tags.</summary>
    Function TagText(ByVal tag() As Byte) As String
        Dim text As String = ""
        For i As Integer = 7 To 0 Step -1
            text &= tag(i).ToString("X2")
        Next
        Return text
    End Function
End Module

Class SentryUnit
    Private ReadOnly Address As IPAddress
    Private ReadOnly SID(7) As Byte
    Private ReadOnly Master(7) As Byte
    Private Name As String
    Private ReadOnly RAM(255) As Byte
    Private ReadOnly ADMs As New Dictionary(Of String, Byte()) ' each remote ADM's memory, by tag
    Private TransferDue As DateTime ' a transfer started in the block completes at this time
    Private ReadOnly Link As New UdpClient()

    Public Sub New(ByVal number As Integer, ByVal reachesADM As Boolean)
        Address = IPAddress.Parse("127.0.0." & (number + 1))
        Name = "Sentry " & number
        For i As Integer = 0 To 7
            SID(i) = CByte(i * 16 + number)
            Master(i) = CByte(&H80 + i * 8 + number)
        Next
        RAM(7) = 1 ' master count
        If reachesADM Then
            Dim tag() As Byte = {CByte(&HA0 + number), 1, 2, 3, 4, 5, 6, &HAD}
            ADMs(TagText(tag)) = New Byte(4095) {}
            Array.Copy(tag, 0, RAM, &H10, 8) ' the tag that the unit holds now
        End If
        Link.Client.Bind(New IPEndPoint(Address, 734))
        Dim commands As New Thread(AddressOf Serve) With {.IsBackground = True}
        commands.Start()
        Dim bootloader As New Thread(AddressOf Bootload) With {.IsBackground = True}
        bootloader.Start()
    End Sub

    Public Sub Reply(ByVal datagram() As Byte, ByVal target As IPEndPoint)
        Link.Send(datagram, datagram.Length, target)
    End Sub

    Public Function Ident() As Byte()
        SyncLock Me
            Dim reply As New List(Of Byte)(SID)
            reply.AddRange(Text.Encoding.ASCII.GetBytes(Name))
            reply.Add(0)
            Return reply.ToArray()
        End SyncLock
    End Function

    ''' <summary>Master ID, ADM tag (zero without an ADM operation), result at byte 32, then
    ''' name, master ID, ADM tag and result as text, each zero-terminated.</summary>
    Public Function Status() As Byte()
        SyncLock Me
            Dim record(32) As Byte
            Array.Copy(Master, record, 8)
            If ADMs.Count > 0 Then Array.Copy(RAM, &H10, record, 8, 8)
            Dim fields As String = Name & Chr(0) & TagText(Master) & Chr(0) & TagText(record.Skip(8).Take(8).ToArray()) & Chr(0) & record(32) & Chr(0)
            Return record.Concat(Text.Encoding.GetEncoding(28591).GetBytes(fields)).ToArray()
        End SyncLock
    End Function

    Private Sub Serve()
        Do
            Dim sender As IPEndPoint = Nothing
            Dim command() As Byte = Link.Receive(sender)
            Dim answer() As Byte = Execute(command)
            If answer IsNot Nothing Then Reply(answer, sender)
        Loop
    End Sub

    Private Function Execute(ByVal command() As Byte) As Byte()
        Dim words As String = Text.Encoding.GetEncoding(28591).GetString(command)
        SyncLock Me
            CompleteTransfer()
            If words = "GETSIDS:" Then Return Ident()
            If words.StartsWith("SETNAME:") Then
                Name = words.Substring(8)
                Console.WriteLine(Address.ToString() & " name set: " & Name.Replace(Chr(0), "\0"))
                Return Ident()
            End If
            If command.Length < 3 OrElse command(1) <> 0 Then Return Nothing
            Dim at As Integer = command(2)
            Dim length As Integer = Math.Min(command.Length - 3, 256 - at)
            If command(0) = &HF Then
                Array.Copy(command, 3, RAM, at, length)
                If at <= &HF And at + length > &HF Then TransferDue = DateTime.UtcNow.AddMilliseconds(20)
            ElseIf command(0) <> &HF0 Then
                Return Nothing
            End If
            Return RAM.Skip(at).Take(length).ToArray()
        End SyncLock
    End Function

    ''' <summary>Carries out the transfer in the block at 0x04..0x0F once it is due: flag 1 copies
    ''' length bytes from RAM 0x58 to the ADM's memory at start, flag 2 copies 32 bytes back.</summary>
    Private Sub CompleteTransfer()
        If (RAM(&HF) And 3) = 0 OrElse DateTime.UtcNow < TransferDue Then Return
        Dim start As Integer = RAM(4) + RAM(5) * 256
        Dim memory() As Byte = Nothing
        If start < 4096 AndAlso ADMs.TryGetValue(TagText(RAM.Skip(7).Take(8).ToArray()), memory) Then
            If (RAM(&HF) And 3) = 1 Then Array.Copy(RAM, &H58, memory, start, Math.Min(RAM(6), 4096 - start))
            If (RAM(&HF) And 3) = 2 Then Array.Copy(memory, start, RAM, &H58, Math.Min(32, 4096 - start))
        End If
        RAM(&HF) = CByte(RAM(&HF) And &HFC)
    End Sub

    Private Sub Bootload()
        Dim listener As New TcpListener(Address, 732)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim lines As Integer = 0, badLines As Integer = 0
                Try
                    Dim stream As NetworkStream = client.GetStream()
                    Dim welcome() As Byte = Text.Encoding.ASCII.GetBytes("Sentry bootloader ready" & vbCrLf)
                    stream.Write(welcome, 0, welcome.Length)
                    Dim line As New List(Of Byte)
                    Dim received As Integer = stream.ReadByte()
                    While received >= 0
                        stream.WriteByte(CByte(received))
                        line.Add(CByte(received))
                        If line.Count >= 2 AndAlso line(line.Count - 2) = 13 AndAlso received = 10 Then
                            lines += 1
                            If Not ChecksumOK(Text.Encoding.ASCII.GetString(line.ToArray()).TrimEnd()) Then badLines += 1
                            line.Clear()
                        End If
                        received = stream.ReadByte()
                    End While
                Catch ex As IO.IOException ' the connection was dropped
                End Try
                Console.WriteLine(Address.ToString() & " upload: " & lines & " lines, " & badLines & " bad checksums")
            End Using
        Loop
    End Sub

    ''' <summary>An Intel HEX record: ':' and hex bytes whose sum, checksum included, is 0 mod 256.</summary>
    Private Shared Function ChecksumOK(ByVal record As String) As Boolean
        If Not record.StartsWith(":") OrElse record.Length Mod 2 = 0 OrElse record.Length < 11 Then Return False
        Dim sum As Integer = 0
        For i As Integer = 1 To record.Length - 2 Step 2
            Dim value As Integer
            If Not Integer.TryParse(record.Substring(i, 2), Globalization.NumberStyles.HexNumber, Nothing, value) Then Return False
            sum += value
        Next
        Return sum Mod 256 = 0
    End Function
End Class
