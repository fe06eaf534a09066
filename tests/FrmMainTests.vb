' Drives frmMain as the program shows it, against the logger stand-in of stubs/ on a socat cable.
' A timer of the tests answers each modal box (MsgBox, the folder dialog) and keeps its text.
Public Class FrmMainTests
    Implements IDisposable

    Shared ReadOnly Stubs As String = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/../../../../stubs")
    ''' <summary>
    ''' A fresh random folder for each test instance. It holds the cable's two link names, the files
    ''' a test writes and the Field files the form writes, and Dispose deletes it recursively.
    ''' </summary>
    ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly Stand As New List(Of Process)
    ''' <summary>
    ''' Holds every box text the answerer handled, in order. Tests check Shown.Last(), and WaitFor
    ''' puts the whole list into its timeout message.
    ''' </summary>
    ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' Ticks run on the UI thread, so they only fire while that thread pumps messages: inside a
    ''' modal box's loop or in WaitFor's DoEvents.
    ''' </summary>
    WithEvents Answerer As New Timer With {.Interval = 50}
    ''' <summary>
    ''' A box whose text equals this gets Cancel, and any other box gets OK. Left as Nothing, every
    ''' box gets OK.
    ''' </summary>
    Dim CancelText As String
    Dim Form As New frmMain()

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Mono's folder dialog opens at the Desktop folder, which this points at the test's folder.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Folder)
        ' The answerer starts before Show, so a box the form raises while loading is answered too.
        ' StartListsTheSerialPorts relies on this.
        Answerer.Start()
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Answerer.Dispose()
        StopLogger()
        Directory.Delete(Folder, True)
    End Sub

    ' Lays the cable and starts the stand-in on its far end with a record file.
    Sub StartLogger(Optional records As String = "records.txt")
        ' Joins two raw pseudo-terminals and links them as logger and program inside Folder. Echo
        ' is off so neither end reads back what it wrote.
        Stand.Add(Process.Start("socat", $"pty,raw,echo=0,link={Folder}/logger pty,raw,echo=0,link={Folder}/program"))
        WaitFor(Function() File.Exists(Folder & "/logger") AndAlso File.Exists(Folder & "/program"))
        Stand.Add(StandIn(records))
    End Sub

    Function StandIn(Optional records As String = "records.txt") As Process
        ' Path.Combine returns records unchanged when it is rooted. This lets
        ' EraseOfAnEmptyLoggerStopsTheBar pass a file from Folder.
        Return Process.Start("mono", $"{Stubs}/bin/Debug/net48/Logger.exe {Folder}/logger {Path.Combine(Stubs, records)}")
    End Function

    Sub StopLogger()
        For Each p As Process In Stand.Where(Function(s) Not s.HasExited)
            p.Kill()
            p.WaitForExit()
        Next
        Stand.Clear()
    End Sub

    Sub Connect()
        ' The link's path is typed as text, since the link is not an item of the port list.
        Form.cmbPort.Text = Folder & "/program"
        Form.btnConnect.PerformClick()
        ' Receive becoming enabled is the test's sign that the form reached the logger.
        WaitFor(Function() Form.btnReceive.Enabled)
    End Sub

    Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            ' Runs only after the condition has failed, so a condition that is already true passes
            ' even with a zero timeout.
            Assert.True(Date.Now < deadline, "timed out; boxes: " & String.Join(" | ", Shown))
            ' Lets the form's timers and the answerer run while the test waits on the UI thread.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Function FieldFiles() As String()
        ' Sorted by name, so the expected arrays compare in a fixed order whatever the directory
        ' listing returns.
        Return Directory.GetFiles(Folder, "Field*").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Sub Answerer_Tick(sender As Object, e As EventArgs) Handles Answerer.Tick
        ' Any open form other than the main one is taken as the box to answer. At most one box is
        ' handled per tick.
        Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot Form)
        If box Is Nothing Then Return
        ' Mono's message box keeps its text in this field; the folder dialog has none.
        Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' For the folder dialog, the window title is recorded instead.
        Dim text As String = If(field Is Nothing, box.Text, CStr(field.GetValue(box)))
        Shown.Add(text)
        ' When CancelText is Nothing, Equals gives False and OK is clicked.
        Dim answer As String = If(text.Equals(CancelText), "Cancel", "OK")
        FindButtons(box).First(Function(b) b.Text = answer).PerformClick()
    End Sub

    Function FindButtons(parent As Control) As IEnumerable(Of Button)
        ' Depth-first: a control's own buttons come first, then those of each child in turn, so
        ' buttons nested in panels are found.
        Return parent.Controls.OfType(Of Button)().Concat(parent.Controls.Cast(Of Control)().SelectMany(AddressOf FindButtons))
    End Function

    <Fact>
    Public Sub StartListsTheSerialPorts()
        Assert.Equal(IO.Ports.SerialPort.GetPortNames(), Form.cmbPort.Items.Cast(Of String)())
        ' The "No ComPort available" box must appear exactly when the system has no serial ports.
        Assert.Equal(IO.Ports.SerialPort.GetPortNames().Length = 0, Shown.Any(Function(t) t.Contains("No ComPort available")))
        Assert.False(Form.btnReceive.Enabled OrElse Form.btnErase.Enabled)
    End Sub

    <Fact>
    Public Sub ConnectPollsTheLogger()
        StartLogger()
        Connect()
        Assert.True(Form.btnErase.Enabled)
        Assert.False(Form.btnConnect.Enabled)
    End Sub

    <Fact>
    Public Sub ConnectRefusesAnEmptyOrUnopenablePort()
        Form.cmbPort.Text = ""
        Form.btnConnect.PerformClick()
        Assert.Equal("No ComPort available !", Shown.Last())
        Form.cmbPort.Text = Folder & "/none"
        Form.btnConnect.PerformClick()
        Assert.StartsWith("No Open ComPort available", Shown.Last())
        Assert.False(Form.SerialPort1.IsOpen)
        Assert.True(Form.btnConnect.Enabled)
    End Sub

    <Fact>
    Public Sub SilentLoggerReturnsToConnectState()
        StartLogger()
        Connect()
        Stand(1).Kill()
        WaitFor(Function() Form.btnConnect.Enabled)
        Assert.EndsWith("to PC !", Shown.Last())
        Assert.False(Form.btnReceive.Enabled)
        Assert.False(Form.btnErase.Enabled)
    End Sub

    <Fact>
    Public Sub PollsMissedNowAndThenKeepTheConnection()
        StartLogger()
        Connect()
        ' Twice three or four polls go unanswered, never six in a row.
        For round As Integer = 1 To 2
            Stand(1).Kill()
            Stand(1).WaitForExit()
            ' The lambdas read until at each check, so reassigning it later sets the next wait's
            ' deadline.
            Dim until As Date = Date.Now.AddSeconds(3)
            WaitFor(Function() Date.Now > until)
            Stand(1) = StandIn()
            until = Date.Now.AddSeconds(2.5)
            WaitFor(Function() Date.Now > until)
        Next
        Assert.Empty(Shown)
        Assert.True(Form.btnErase.Enabled)
    End Sub

    <Fact>
    Public Sub PortChangeIsRefusedWhileOpen()
        StartLogger()
        Connect()
        ' Adding the other link and selecting it sets off the form's port-change handling, yet the
        ' open port must keep the program end.
        Form.cmbPort.SelectedIndex = Form.cmbPort.Items.Add(Folder & "/logger")
        Assert.Equal("Valid only if port is Closed", Shown.Last())
        Assert.Equal(Folder & "/program", Form.SerialPort1.PortName)
    End Sub

    <Fact>
    Public Sub ReadWritesFieldFiles()
        StartLogger()
        Connect()
        Form.btnReceive.PerformClick()
        Assert.Equal("Logger Read Complete", Shown.Last())
        Assert.Equal({"Field002.002", "Field002.003", "Field003.002"}, FieldFiles())
        Assert.Equal({"01 00 12.5 3.2", "01 01 12.7 3.1"}, File.ReadAllLines(Folder & "/Field002.002"))
        Assert.Equal({"02 00 13.0 2.9 Site South", "02 01 13.2 2.8 Site South"}, File.ReadAllLines(Folder & "/Field002.003"))
        Assert.Equal({"01 00 11.8 3.4 Site South", "01 01 11.9 3.3 Site South"}, File.ReadAllLines(Folder & "/Field003.002"))
        Assert.Equal("Field003.002", Form.ReceiveFileTextBox.Text)
    End Sub

    <Fact>
    Public Sub ExistingFieldFilesAreKeptOnCancelAndReplacedOnOK()
        File.WriteAllText(Folder & "/Field009.009", "old")
        StartLogger()
        Connect()
        CancelText = "Delete existing Logfiles in the selected Directory ?"
        Form.btnReceive.PerformClick()
        ' Cancel leaves the old file in place and no new files are written.
        Assert.Equal({"Field009.009"}, FieldFiles())
        CancelText = Nothing
        Form.btnReceive.PerformClick()
        Assert.Equal({"Field002.002", "Field002.003", "Field003.002"}, FieldFiles())
    End Sub

    <Fact>
    Public Sub EraseEmptiesTheLogger()
        StartLogger()
        Connect()
        ' The bar fills in 1.4 s, and the stand-in's erase runs 3 s.
        Form.Timer2.Interval = 10
        Form.btnErase.PerformClick()
        WaitFor(Function() Shown.Contains("Logger Erase Complete"))
        ' The complete box alone is not enough: the bar must also return to 0 and Timer2 must
        ' stop.
        WaitFor(Function() Form.ProgressBar1.Value = 0 AndAlso Not Form.Timer2.Enabled)
        Form.btnReceive.PerformClick()
        Assert.Equal("Logger Read Complete", Shown.Last())
        Assert.Empty(FieldFiles())
    End Sub

    <Fact>
    Public Sub EraseOfAnEmptyLoggerStopsTheBar()
        File.WriteAllText(Folder & "/empty.txt", "")
        StartLogger(Folder & "/empty.txt")
        Connect()
        Form.btnErase.PerformClick()
        WaitFor(Function() Not Form.Timer2.Enabled)
        Assert.DoesNotContain("Logger Erase Complete", Shown)
        Assert.Equal(0, Form.ProgressBar1.Value)
        Assert.True(Form.btnErase.Enabled)
    End Sub

    <Fact>
    Public Sub ReadEndsWhenTheLoggerFallsSilent()
        StartLogger()
        Connect()
        Stand(1).Kill()
        Stand(1).WaitForExit()
        Form.btnReceive.PerformClick()
        Assert.Equal("Logger Read Timeout", Shown.Last())
        ' The poll timer keeps running after the read times out.
        Assert.True(Form.Timer1.Enabled)
    End Sub

    <Fact>
    Public Sub LostCableClosesThePort()
        StartLogger()
        Connect()
        ' Killing the cable removes the pseudo-terminal, so the form's writes fail instead of
        ' going unanswered.
        Stand(0).Kill()
        WaitFor(Function() Form.btnConnect.Enabled)
        Assert.StartsWith("Kein Tx möglich", Shown.Last())
        Assert.False(Form.SerialPort1.IsOpen)
        Assert.False(Form.btnReceive.Enabled OrElse Form.btnErase.Enabled)
    End Sub

End Class
