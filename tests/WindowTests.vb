''' <summary>The jobs of the program window, Form1, against the units of stubs/.</summary>
Public Class WindowTests

    ''' <summary>
    ''' GetItemText gives each item's text as the list box shows it, here the unit's IP.
    ''' </summary>
    Private Shared Function Listed(ByVal window As Form1) As String()
        Return window.SentryListBox.Items.Cast(Of Object)().Select(Function(item) window.SentryListBox.GetItemText(item)).ToArray()
    End Function

    ''' <summary>Selects these units and clicks Program selected, and with cancel clicks Cancel while
    ''' the first unit is connecting; returns once the controls are back.</summary>
    Private Shared Sub Program(ByVal window As Form1, ByVal cancel As Boolean, ByVal ParamArray units() As Integer)
        For Each unit As Integer In units
            window.SentryListBox.SetSelected(unit, True)
        Next
        window.ProgramButton.PerformClick()
        If cancel Then
            ' Pumping for a quarter second lets the upload to the first unit begin before Cancel
            ' is clicked.
            Pump(Function() False, 0.25)
            window.CancelProgrammingButton.PerformClick()
        End If
        ' Search is enabled again only when programming has ended; the wait is capped at 30 s.
        Assert.True(Pump(Function() window.SearchButton.Enabled, 30))
    End Sub

    <Fact>
    Public Sub StartShowsTheWindowAndFindSentriesListsTheUnits()
        ' The folder does not exist, so no file is loaded and Program stays disabled.
        Using window As Form1 = ShowWindow(Path.Combine(Path.GetTempPath(), "missing", "none.hex"))
            Assert.Equal("Sentry Application Programmer", window.Text)
            Assert.Equal("Select a download file->", window.FileNameBox.Text)
            Assert.False(window.ProgramButton.Enabled)
            Assert.Equal({"127.0.0.2", "127.0.0.3", "127.0.0.4"}, Listed(window))

            ' Emptying the list first proves that Search fills it again.
            window.SentryListBox.DataSource = Nothing
            window.SearchButton.PerformClick()
            Assert.Equal({"127.0.0.2", "127.0.0.3", "127.0.0.4"}, Listed(window))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAnExistingFileKeepsSavesAndShowsItCut()
        ' A folder name of 80 characters makes the path long enough that the box shows it cut,
        ' with a leading "...".
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), New String("f"c, 80))).FullName
        Dim chosen As String = HexFile(1, folder)
        Using window As Form1 = ShowWindow(Path.Combine(folder, "none.hex")), answerer As New DialogAnswerer With {.FileToChoose = chosen}
            window.FileOpenBtn.PerformClick()

            Assert.Equal(chosen, Settings.HexFilePath)
            Assert.StartsWith("...", window.FileNameBox.Text)
            Assert.EndsWith(Path.GetFileName(chosen), window.FileNameBox.Text)
            Assert.True(window.ProgramButton.Enabled)
            Settings.HexFilePath = ""
            ' Reload reads the stored settings, so the path must have been saved, not just held in
            ' memory.
            Settings.Reload()
            Assert.Equal(chosen, Settings.HexFilePath)
        End Using
    End Sub

    <Fact>
    Public Sub ProgramSelectedUploadsTheFileToEachSelectedUnit()
        Using window As Form1 = ShowWindow(HexFile(40)), answerer As New DialogAnswerer()
            Dim skip As Integer = UnitsSaid().Length
            Program(window, False, 0, 1)

            Assert.Null(answerer.Message)
            ' 40 data records plus the end record give 41 lines.
            Assert.Equal("127.0.0.2 upload: 41 lines, 0 bad checksums", UnitsLine("127.0.0.2", skip))
            Assert.Equal("127.0.0.3 upload: 41 lines, 0 bad checksums", UnitsLine("127.0.0.3", skip))
            Assert.True(window.ProgramButton.Enabled)
            Assert.False(window.CancelProgrammingButton.Enabled)
            Assert.Equal(0, window.ProgressBar2.Value)

            ' Nothing selected: it ends at once and uploads nothing.
            Program(window, False)
            Assert.DoesNotContain("127.0.0.4", UnitsSaid(skip))

            ' A unit that drops the connection: the window says why the upload failed.
            Dim bootloader As Net.Sockets.TcpListener = DroppingBootloader()
            ' One entry with an empty SID and name, at the IP where the dropping bootloader
            ' listens.
            window.SentryListBox.DataSource = New ArrayList From {New SentryNetworkInterface.SentryIdent("127.0.0.20", "", "")}
            Program(window, False, 0)
            bootloader.Stop()
            ' The failure's message reaches a message box, and the answerer keeps its text.
            Assert.Contains("transport connection", answerer.Message)

            ' The file gone since it was chosen: nothing starts, and the window stays usable.
            File.Delete(Settings.HexFilePath)
            window.ProgramButton.PerformClick()
            Assert.True(window.SearchButton.Enabled)
            Assert.False(window.CancelProgrammingButton.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsTheUploadAndProgramsNoFurtherUnit()
        Using window As Form1 = ShowWindow(HexFile(40)), answerer As New DialogAnswerer()
            Dim skip As Integer = UnitsSaid().Length
            Program(window, True, 0, 1)

            Assert.Equal("canceled", answerer.Message)
            ' Canceled while still connecting, so the unit got no line.
            Assert.Equal("127.0.0.2 upload: 0 lines, 0 bad checksums", UnitsLine("127.0.0.2", skip))
            Assert.DoesNotContain("127.0.0.3", UnitsSaid(skip))

            ' A cancel during the last unit.
            answerer.Message = Nothing
            ' Row 2 is the last unit, so the cancel comes with no unit left to skip.
            Program(window, True, 2)
            Assert.Equal("canceled", answerer.Message)
        End Using
    End Sub

    <Fact>
    Public Sub UninstallOptionRunsTheInstallerWithoutTheWindow()
        Dim record As String = Path.Combine(Path.GetTempPath(), "msiexec.exe.log")
        File.Delete(record)
        ' Runs the program itself under mono with the /u option; the quoted path contains a space.
        Dim start As New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """ /u=""some setup.msi""") With {.UseShellExecute = False}
        Using program As Process = Process.Start(start)
            Dim ended As Boolean = program.WaitForExit(30000)
            ' A process still running after 30 s is killed, so it does not outlive the test.
            If Not ended Then program.Kill()
            Assert.True(ended)
        End Using
        Assert.True(Pump(Function() File.Exists(record) AndAlso File.ReadAllText(record).EndsWith(vbLf), 10))
        ' The recorder quotes the path because it contains a space.
        Assert.Equal("/i ""some setup.msi""" & vbLf, File.ReadAllText(record))
    End Sub
End Class
