Imports SentryApplicationProgrammer.SentryNetworkInterface

''' <summary>The public calls of SentryNetworkInterface, against the units of stubs/, and the rules
''' that they rest on.</summary>
Public Class NetworkInterfaceTests

    ''' <summary>
    ''' One interface serves every test in the class; NewInterface clears the synchronization
    ''' context and points broadcasts at this machine before it is made.
    ''' </summary>
    Private ReadOnly Sentries As SentryNetworkInterface = NewInterface()

    ''' <summary>
    ''' Rebuilds the live list first, so the unit is looked up among the units that answered this
    ''' call; Single fails the test if the IP is missing or listed twice.
    ''' </summary>
    Private Function IdentAt(ByVal ip As String) As SentryIdent
        Sentries.BuildSentryLiveList()
        Return Sentries.LiveSentryArrayList.Cast(Of SentryIdent)().Single(Function(s) s.IPaddressString = ip)
    End Function

    Private Function ADMAt(ByVal ip As String) As RemoteADM
        Return Sentries.BuildRemoteADMList().Cast(Of RemoteADM)().Single(Function(a) a.IPaddress = ip)
    End Function

    <Fact>
    Public Sub DiscoveryListsEachUnitByIPWithItsSIDAndName()
        Assert.Equal(3, Sentries.BuildSentryLiveList())
        Dim listed As SentryIdent() = Sentries.LiveSentryArrayList.Cast(Of SentryIdent)().ToArray()
        Assert.Equal({"127.0.0.2", "127.0.0.3", "127.0.0.4"}, listed.Select(Function(s) s.IPaddressString))
        Assert.Equal(3, listed.Select(Function(s) s.SID).Distinct().Count())
        Assert.All(listed, Sub(s) Assert.Matches("^[0-9A-F]{16}$", s.SID))
        Assert.All(listed, Sub(s) Assert.StartsWith("Sentry", s.EmbeddedName))
    End Sub

    <Fact>
    Public Sub ReadSentryIdentAtIPGivesSIDLastByteFirstAndNothingWithoutAUnit()
        Dim listed As SentryIdent = IdentAt("127.0.0.3")
        Dim read As SentryIdent = Sentries.ReadSentryIdentAtIP("127.0.0.3")
        Assert.True(Sentries.SentryReplied)
        Assert.Equal(listed.SID, read.SID)
        Assert.Equal(listed.EmbeddedName, read.EmbeddedName)

        ' A unit whose name has no zero terminator.
        Using unit As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.20"), 734))
            Dim asked As String = ""
            Task.Run(Sub()
                         Dim asker As Net.IPEndPoint = Nothing
                         asked = Text.Encoding.ASCII.GetString(unit.Receive(asker))
                         Dim reply As Byte() = {1, 2, 3, 4, 5, 6, 7, &HF8, 80, 108, 97, 105, 110}
                         unit.Send(reply, reply.Length, asker)
                     End Sub)
            read = Sentries.ReadSentryIdentAtIP("127.0.0.20")
            Assert.Equal("GETSIDS:", asked)
            ' The SID text is the reply's first eight bytes in reverse order: byte 8 (F8) comes
            ' first and byte 1 comes last.
            Assert.Equal("F807060504030201", read.SID)
            Assert.Equal("Plain", read.EmbeddedName)
        End Using

        Assert.Null(Sentries.ReadSentryIdentAtIP("127.0.0.9"))
        Assert.False(Sentries.SentryReplied)
    End Sub

    <Fact>
    Public Sub AUnitFoundBySIDTakesTheNameWritten()
        Dim unit As SentryIdent = IdentAt("127.0.0.3")
        Assert.False(Sentries.SentryTagIsInLiveList("FFFFFFFFFFFFFFFF"))
        Assert.True(Sentries.SentryTagIsInLiveList(unit.SID))
        ' A successful match leaves CurrentSentryIP on the unit that was found, and
        ' WriteEmbeddedName then writes to that unit.
        Assert.Equal("127.0.0.3", Sentries.CurrentSentryIP)
        Try
            Sentries.WriteEmbeddedName("Gate 7")
            Assert.Equal("Gate 7", Sentries.ReadSentryIdentAtIP("127.0.0.3").EmbeddedName)
        Finally
            ' Restores the old name, because other tests expect every name to start with "Sentry".
            Sentries.WriteEmbeddedName(unit.EmbeddedName)
        End Try
    End Sub

    <Fact>
    Public Sub RAMWrittenIsReadBack()
        Sentries.CurrentSentryIP = "127.0.0.2"
        Sentries.Write_SentryRAM(&H30, 4, {9, 8, 7, 6})
        Dim read() As Byte = Nothing
        Sentries.Read_SentryRAM(&H30, 4, read)
        Assert.Equal(New Byte() {9, 8, 7, 6}, read)
        Assert.True(Sentries.SentryReplied)
    End Sub

    <Fact>
    Public Sub RemoteADMListHasEachUnitReportingAnADMOperation()
        Dim listed As RemoteADM() = Sentries.BuildRemoteADMList().Cast(Of RemoteADM)().ToArray()
        ' 127.0.0.4 reports an all-zero tag.
        Assert.Equal({"127.0.0.2", "127.0.0.3"}, listed.Select(Function(a) a.IPaddress))
        For Each adm As RemoteADM In listed
            Dim held() As Byte = Nothing
            Sentries.CurrentSentryIP = adm.IPaddress
            Sentries.Read_SentryRAM(&H10, 8, held)
            ' The unit holds the ADM tag at RAM 0x10, and the listed tag is those bytes in hex,
            ' last byte first.
            Assert.Equal(String.Concat(held.Reverse().Select(Function(b) b.ToString("X2"))), adm.ADMTag)
            Assert.Matches("^[0-9A-F]{16}$", adm.MasterID)
        Next

        ' A record whose text has more than five fields is skipped.
        Sentries.CurrentSentryIP = "127.0.0.2"
        Dim name As String = Sentries.ReadSentryIdentAtIP("127.0.0.2").EmbeddedName
        Try
            Sentries.WriteEmbeddedName("Door" & Chr(0) & "A")
            Assert.Equal({"127.0.0.3"}, Sentries.BuildRemoteADMList().Cast(Of RemoteADM)().Select(Function(a) a.IPaddress))
        Finally
            Sentries.CurrentSentryIP = "127.0.0.2"
            Sentries.WriteEmbeddedName(name)
        End Try
    End Sub

    <Fact>
    Public Sub RemoteADMBlocksAreWrittenAndReadBackAcrossPages()
        Dim adm As RemoteADM = ADMAt("127.0.0.3")
        Dim block(49) As Byte
        For n As Integer = 0 To 49
            ' The values run from 200 down to 151, each different, so a byte that ends up in the
            ' wrong place shows in the comparison.
            block(n) = CByte(200 - n)
        Next
        Assert.True(Sentries.WriteToRemoteADM(adm, 20, 50, block) > 0)

        Dim back(49) As Byte
        Sentries.ReadFromRemoteADM(adm, 20, 50, back)
        Assert.Equal(block, back)
        Dim part(7) As Byte
        Sentries.ReadFromRemoteADM(adm, 40, 8, part)
        ' Address 40 is 20 bytes into the block written at 20, so this read must equal block bytes
        ' 20 to 27.
        Assert.Equal(block.Skip(20).Take(8), part)
    End Sub

    <Fact>
    Public Sub MastercountDropsTheTopBitAndALiveADMHoldsItsTag()
        Dim adm As RemoteADM = ADMAt("127.0.0.2")
        Sentries.CurrentSentryIP = "127.0.0.2"
        ' Writes bytes 5, 1, 0, 0x80 at 0x07, where the unit keeps its master count: 5 + 1*256 =
        ' 261, and the 0x80 in the top byte is dropped.
        Sentries.Write_SentryRAM(&H7, 4, {5, 1, 0, &H80})
        Assert.Equal(261, Sentries.ReadMastercountFromSentry(adm))

        Assert.True(Sentries.TestRemoteADMisLive(adm))
        Assert.False(Sentries.TestRemoteADMisLive(New RemoteADM("127.0.0.9", adm.ADMTag, adm.MasterID, 0)))
    End Sub

    <Fact>
    Public Sub ProgramUploadsEveryLineAndReaches100Percent()
        Dim skip As Integer = UnitsSaid().Length
        Assert.True(Sentries.Program(New ComponentModel.BackgroundWorker(), "127.0.0.4", File.ReadAllText(HexFile(30))))
        Assert.Equal(100, Sentries.ProgramPercentCompleted())
        ' 30 data records plus the end record give 31 lines.
        Assert.Equal("127.0.0.4 upload: 31 lines, 0 bad checksums", UnitsLine("127.0.0.4", skip))

        ' A unit that drops the connection before the first line: the upload fails.
        Dim bootloader As Net.Sockets.TcpListener = DroppingBootloader()
        Try
            ' The dropping bootloader sends CR LF and then resets the connection, so writing the
            ' first line raises IOException.
            Assert.Throws(Of IOException)(Function() Sentries.Program(New ComponentModel.BackgroundWorker(), "127.0.0.20", File.ReadAllText(HexFile(1))))
        Finally
            bootloader.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FlushARPCacheRunsTheShell()
        Dim record As String = Path.Combine(Path.GetTempPath(), "cmd.exe.log")
        ' Deleting the log first means it holds only this call.
        File.Delete(record)
        SentryNetworkInterface.FlushARPCache()
        Assert.True(Pump(Function() File.Exists(record) AndAlso File.ReadAllText(record).EndsWith(vbLf), 10))
        ' The recorder joins the arguments with single spaces and quotes only those that contain a
        ' space.
        Assert.Equal("/C arp -d *" & vbLf, File.ReadAllText(record))
    End Sub
End Class
