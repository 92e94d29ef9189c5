Imports System.IO

Public Class Form1

    Private x As Integer
    Private TargetsProgrammed As Integer
    Private NumberOfTargets As Integer
    Private SelectedSentry As SentryNetworkInterface.SentryIdent
    Private SENTRYNET As New SentryNetworkInterface
    Private TargetList() As String
    Private CurrentSentry As String
    Friend WithEvents BackgroundProgrammer As New System.ComponentModel.BackgroundWorker
    Private hexfilestring As String

    ''' <summary>
    ''' Runs on the worker thread, so it must not touch controls. TargetsProgrammed is the loop
    ''' counter and also the count of finished targets that the timer reads.
    ''' </summary>
    Private Sub BackgroundProgrammer_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundProgrammer.DoWork
        'This function is fired by the BackgroundProgrammer.RunWorkerAsync call
        'BackgroundProgrammer runs on a different thread than the GUI.

        For TargetsProgrammed = 0 To NumberOfTargets - 1
            ' If the BackgroundWorker is cancelled, exit the routine
            If BackgroundProgrammer.CancellationPending Then
                ' Program stops the target in progress after its current line, so no further
                ' target is started. Setting this makes e.Cancelled True in RunWorkerCompleted.
                e.Cancel = True
                Exit Sub
            End If
            CurrentSentry = TargetList(TargetsProgrammed)
            SENTRYNET.Program(BackgroundProgrammer, TargetList(TargetsProgrammed), hexfilestring)
        Next TargetsProgrammed
        e.Cancel = BackgroundProgrammer.CancellationPending ' a cancel during the last target

    End Sub
    Private Sub BackgroundProgrammer_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundProgrammer.RunWorkerCompleted

        ProgressUpdateTimer.Stop()
        ProgressBar1.Value = 0
        ProgressBar2.Value = 0
        Label1.Text = ""
        SearchButton.Enabled = True
        SentryListBox.Enabled = True
        ProgramButton.Enabled = True
        CancelProgrammingButton.Enabled = False
        SentryListBox.ClearSelected()
        Me.UseWaitCursor = False
        Cursor.Current = Cursors.Default
        If e.Cancelled = True Then MsgBox("canceled", MsgBoxStyle.OkOnly)
        If e.Error IsNot Nothing Then MsgBox(e.Error.Message, MsgBoxStyle.OkOnly) ' the upload failed

        Beep()
    End Sub

    Private Sub SearchForSentries()

        ' Clearing the data source first makes the list rebind even when the same list object is
        ' assigned again.
        SentryListBox.DataSource = Nothing
        SentryListBox.Update()
        SENTRYNET.BuildSentryLiveList()
        SentryListBox.DataSource = SENTRYNET.LiveSentryArrayList
        SentryListBox.DisplayMember = "IPaddressString"
        SentryListBox.ClearSelected()

    End Sub

    Private Sub SearchButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SearchButton.Click

        SearchForSentries()

    End Sub
    Private Function BytesString(ByVal mybytes() As Byte) As String

        'this is just a quick and UGGGLY way to convert the byte array into a string.
        Dim allchrs As String, i As Integer

        allchrs = ""
        For i = 0 To mybytes.Length - 1
            ' One character per byte, with no text decoding. An empty file gives "".
            allchrs = allchrs & Chr(mybytes(i))
        Next i
        Return allchrs

    End Function

    Private Sub ProgramButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgramButton.Click

        Dim FileStrm As FileStream
        Dim bytedata() As Byte

        ' Checked again here because the file may have gone since it was selected.
        If CheckHexFileOK() = False Then Exit Sub

        Me.UseWaitCursor = True
        Cursor.Show()
        SearchButton.Enabled = False
        SentryListBox.Enabled = False
        ProgramButton.Enabled = False
        CancelProgrammingButton.Enabled = True

        ' NOTE the characters in the file appear to be UNICODE and not ansi  
        ' so we convert it to the bytes that represent UNICODE into TTL chars.

        FileStrm = New FileStream(My.Settings.HexFilePath, FileMode.Open, FileAccess.Read)
        'init the byte array to the file length
        ReDim bytedata(FileStrm.Length() - 1)
        'read the bytes into the byte array
        FileStrm.Read(bytedata, 0, FileStrm.Length)
        FileStrm.Close()
        'call a function that converts the unicode byte array to a string of TTL chars     
        hexfilestring = BytesString(bytedata)

        NumberOfTargets = 0
        For x = 0 To SentryListBox.Items.Count - 1
            If SentryListBox.GetSelected(x) Then
                ' Grows the array by one for each selected item. With nothing selected
                ' NumberOfTargets stays 0 and the worker finishes at once.
                ReDim Preserve TargetList(NumberOfTargets)    'increment the redim of the array by one
                SelectedSentry = SentryListBox.Items(x)       'just type converting from an object to a SentryIdent
                'colllect the target IP address string into the target array
                TargetList(NumberOfTargets) = SelectedSentry.IPaddressString
                NumberOfTargets += 1
            End If
        Next x
        ProgressUpdateTimer.Start()
        x = 0
        ' The Program button is disabled until RunWorkerCompleted, so RunWorkerAsync is not called
        ' while the worker is busy.
        BackgroundProgrammer.RunWorkerAsync() ' execute the background programmer

    End Sub

    ''' <summary>
    ''' SynchronizingObject is the form, so this runs on the UI thread and may touch controls.
    ''' TargetsProgrammed and CurrentSentry are written by the worker thread.
    ''' </summary>
    Private Sub ProgressUpdateTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ProgressUpdateTimer.Elapsed
        'this timer elapses every second
        Dim PercntCmplt As Integer
        Label1.Text = "Programming " & CurrentSentry
        PercntCmplt = SENTRYNET.ProgramPercentCompleted()
        ' ProgressBar.Value throws outside its 0 to 100 range, so values outside it are dropped.
        If PercntCmplt <= 100 And PercntCmplt >= 0 Then
            ProgressBar1.Value = PercntCmplt
        End If
        If NumberOfTargets > 0 Then
            ' Finished targets plus the current target's share, e.g. 4 targets, 2 done, current at
            ' 50%: 2/4*100 + 50/4 = 62.5, which CInt rounds to 62.
            PercntCmplt = CInt(((TargetsProgrammed / NumberOfTargets) * 100) + (ProgressBar1.Value / NumberOfTargets))
            If PercntCmplt <= 100 And PercntCmplt >= 0 Then
                ProgressBar2.Value = PercntCmplt
            End If
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelProgrammingButton.Click
        CancelProgrammingButton.Enabled = False
        ' Must stay before CancelAsync, which throws InvalidOperationException while
        ' WorkerSupportsCancellation is False.
        BackgroundProgrammer.WorkerSupportsCancellation = True
        BackgroundProgrammer.CancelAsync()
    End Sub

    Public Sub New()

        ' Auto Uninstaller: Before initializing, run the MSI to uninstall self
        Dim command_line As String
        For Each command_line In System.Environment.GetCommandLineArgs()
            ' Expects /u=<package path>, matched case-insensitively. Only the text between the
            ' first and second = is used as the path.
            If command_line.Split("=")(0).ToLower() = "/u" Then
                Dim MSIPath As String = command_line.Split("=")(1)
                Dim SystemPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
                ' Quotes are stripped and the whole path is quoted again, so paths with spaces
                ' stay one argument.
                Dim psi As New System.Diagnostics.ProcessStartInfo(SystemPath & "\msiexec.exe", "/i """ & MSIPath.Replace("""", "") & """")
                System.Diagnostics.Process.Start(psi)
                Me.Close()
                ' End stops the process here, so InitializeComponent never runs and the form is
                ' never shown.
                Application.Exit()
                End
            End If
        Next

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub FileOpenBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileOpenBtn.Click

        OpenFileDialog1.Title = "Browse to select the hex file to download"
        OpenFileDialog1.FileName = My.Settings.HexFilePath
        OpenFileDialog1.Filter = "hex files|*.hex"

        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            If OpenFileDialog1.FileName = My.Settings.HexFilePath Then 'then don't bother
            Else
                My.Settings.HexFilePath = OpenFileDialog1.FileName
                ' The path is saved only when the file exists.
                If CheckHexFileOK() = True Then
                    My.Settings.Save()
                End If
            End If
        End If

    End Sub

    Private Function CheckHexFileOK() As Boolean

        Dim HexFileOK As Boolean
        Dim FileNameToShow As String

        HexFileOK = File.Exists(My.Settings.HexFilePath)

        If HexFileOK Then
            FileNameToShow = My.Settings.HexFilePath
        Else
            FileNameToShow = "Select a download file->"
        End If

        If TextRenderer.MeasureText(FileNameToShow, FileNameBox.Font).Width > FileNameBox.Width Then
            'File name is too long to display completey
            While TextRenderer.MeasureText("..." & FileNameToShow, FileNameBox.Font).Width > FileNameBox.Width
                ' Drops leading characters so the end of the path, with the file name, stays
                ' visible.
                FileNameToShow = Strings.Right(FileNameToShow, FileNameToShow.Length - 1)
            End While
            FileNameToShow = "..." & FileNameToShow
        End If
        FileNameBox.Text = FileNameToShow
        ' Programming is only possible while the chosen file exists.
        ProgramButton.Enabled = HexFileOK

        CheckHexFileOK = HexFileOK

    End Function
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        CheckHexFileOK()
        SearchForSentries()

    End Sub
End Class
