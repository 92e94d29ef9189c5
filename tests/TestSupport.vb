' The tests run one at a time: they share the program's fixed ports and the units of stubs/.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: the unit stand-in that test.sh started (3 units on 127.0.0.2 to
''' 127.0.0.4, printing to $SENTRY_UNITS_LOG), hex files, and a pump for the window.</summary>
Module TestSupport

    Public ReadOnly Settings As SentryApplicationProgrammer.My.MySettings = SentryApplicationProgrammer.My.MySettings.Default

    ''' <summary>A SentryNetworkInterface made with no synchronization context, so that the
    ''' never-ending listeners of its shared links leave the test free to end, and with the
    ''' broadcast address pointed at this machine (Mono takes no user setting from a .config file).
    ''' The first one made, whose links are new, gets a datagram before any command.</summary>
    Function NewInterface() As SentryNetworkInterface
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Settings.BroadcastAddress = "127.255.255.255"
        Dim made As New SentryNetworkInterface()
        If Not LinksMade Then
            ' As a unit's late reply may: it must leave the links listening, or no command of any
            ' test gets its reply.
            LinksMade = True
            Using late As New Net.Sockets.UdpClient()
                late.Send({0}, 1, "127.0.0.1", 736)
            End Using
            Thread.Sleep(200)
        End If
        Return made
    End Function

    Private LinksMade As Boolean

    ''' <summary>A unit's bootloader on 127.0.0.20 that welcomes and at once drops the connection,
    ''' so that no line of an upload can be written; Stop it after use.</summary>
    Function DroppingBootloader() As Net.Sockets.TcpListener
        Dim bootloader As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.20"), 732)
        bootloader.Start()
        Dim unit As New Thread(Sub()
                                   Using connection As Net.Sockets.TcpClient = bootloader.AcceptTcpClient()
                                       connection.GetStream().Write({13, 10}, 0, 2)
                                       connection.LingerState = New Net.Sockets.LingerOption(True, 0)
                                   End Using
                               End Sub) With {.IsBackground = True}
        unit.Start()
        Return bootloader
    End Function

    ''' <summary>Form1 shown (so loaded) on this thread, with the context that brings its
    ''' BackgroundWorker's completion back to this thread while Pump runs.</summary>
    Function ShowWindow(ByVal hexFilePath As String) As Form1
        NewInterface()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Settings.HexFilePath = hexFilePath
        Dim window As New Form1()
        window.Show()
        Return window
    End Function

    ''' <summary>Runs the window's messages until done() or the time is up; returns done().</summary>
    Function Pump(ByVal done As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return done()
    End Function

    ''' <summary>An Intel HEX file of this many 16-byte data records and an end record, CR LF
    ''' terminated, in a new file in the folder.</summary>
    Function HexFile(ByVal records As Integer, Optional ByVal folder As String = Nothing) As String
        Dim text As New Text.StringBuilder()
        For r As Integer = 0 To records - 1
            Dim record As New List(Of Byte) From {16, CByte(r \ 16 Mod 256), CByte(r * 16 Mod 256), 0}
            For b As Integer = 0 To 15
                record.Add(CByte((r * 7 + b) Mod 256))
            Next
            record.Add(CByte((256 - record.Sum(Function(x) CInt(x)) Mod 256) Mod 256))
            text.Append(":" & String.Concat(record.Select(Function(x) x.ToString("X2"))) & vbCrLf)
        Next
        text.Append(":00000001FF" & vbCrLf)
        Dim path As String = IO.Path.Combine(If(folder, IO.Path.GetTempPath()), Guid.NewGuid().ToString() & ".hex")
        File.WriteAllText(path, text.ToString())
        Return path
    End Function

    ''' <summary>What the unit stand-in has printed after the first skip characters.</summary>
    Function UnitsSaid(Optional ByVal skip As Integer = 0) As String
        Return File.ReadAllText(Environment.GetEnvironmentVariable("SENTRY_UNITS_LOG")).Substring(skip)
    End Function

    ''' <summary>Waits for a line that starts with this text in what the stand-in printed after
    ''' skip characters; returns that line, or "" when none came.</summary>
    Function UnitsLine(ByVal start As String, ByVal skip As Integer) As String
        Dim line As String = ""
        Pump(Function()
                 line = UnitsSaid(skip).Split({vbLf}, StringSplitOptions.None).FirstOrDefault(Function(l) l.StartsWith(start))
                 Return line IsNot Nothing
             End Function, 5)
        Return If(line, "")
    End Function
End Module

''' <summary>While it lives, answers each modal box that the window opens: a file dialog gets
''' FileToChoose typed and Open clicked; a message box is closed, its text kept in Message.</summary>
Class DialogAnswerer
    Implements IDisposable
    Public FileToChoose As String
    Public Message As String
    Private WithEvents Ticker As New Windows.Forms.Timer() With {.Interval = 100, .Enabled = True}

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
            ' Mono's message box keeps its text in this field.
            Dim text As Reflection.FieldInfo = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim nameBox As Control = Find(box, Function(c) TypeOf c Is ComboBox AndAlso c.Focused)
            If text IsNot Nothing Then
                Message = CStr(text.GetValue(box))
                box.Close()
            ElseIf nameBox IsNot Nothing Then
                nameBox.Text = FileToChoose
                CType(Find(box, Function(c) c.Text = "Open"), Button).PerformClick()
            End If
        Next
    End Sub

    Private Shared Function Find(ByVal parent As Control, ByVal wanted As Func(Of Control, Boolean)) As Control
        For Each child As Control In parent.Controls
            If wanted(child) Then Return child
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
