' Runs inside stubs/ports 2 on a desktop (tests/run): the form's scan meets the two stand-in ports in
' the order GetPortNames gives, and each port's tracker end lies in $TRACKERS.
' No test closes a form in this process, since its FormClosing ends the process.
Public Class ComtestTests
    Implements IDisposable

    Private ReadOnly Ports As String() = IO.Ports.SerialPort.GetPortNames()
    Private ReadOnly Holder As New clsComPort
    Private ReadOnly Trackers As New List(Of IO.Ports.SerialPort)
    Private Form As frmMain

    Public Sub New()
        ' Elsewhere the ports are the machine's own.
        Assert.NotNull(Environment.GetEnvironmentVariable("TRACKERS"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.ComPort.Close() : Form.Dispose()
        Holder.Close()
        Trackers.ForEach(Sub(Port) Port.Close())
    End Sub

    Private Function Tracker(ByVal PortName As String) As IO.Ports.SerialPort
        Tracker = New IO.Ports.SerialPort(Environment.GetEnvironmentVariable("TRACKERS") & PortName.Substring(4)) With {.ReadTimeout = 10000}
        Tracker.Open()
        Trackers.Add(Tracker)
    End Function

    Private Shared Sub Pump(ByVal Done As Func(Of Boolean))
        Dim Deadline = Now.AddSeconds(10)
        Do Until Done() OrElse Now > Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Shared Function Free(ByVal PortName As String) As Boolean
        Return New clsComPort().ComPortAvailable(PortName)
    End Function

    Private Shared Function Windows() As String
        Using Wmctrl = Process.Start(New ProcessStartInfo("wmctrl", "-l") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return Wmctrl.StandardOutput.ReadToEnd()
        End Using
    End Function

    ' Waits for the window, closes it, and waits for it to go: a second close that comes while the first is ending is lost.
    Private Shared Sub AssertWindowCloses(ByVal Title As String)
        Pump(Function() Windows().Contains(Title))
        Assert.Contains(Title, Windows())
        Process.Start("wmctrl", "-c """ & Title & """").WaitForExit()
        Pump(Function() Not Windows().Contains(Title))
    End Sub

    Private Shared Function StartProgram() As Process
        Return Process.Start(New ProcessStartInfo("mono", "Comtest.exe") With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
    End Function

    ' Shows a form while this test holds the first port, so that the scan opens the last and starts no other copy.
    Private Function ScannedTracker() As IO.Ports.SerialPort
        Holder.Open(Ports(0))
        ScannedTracker = Tracker(Ports(1))
        Form = New frmMain
        Form.Show()
        Pump(Function() Form.Text.EndsWith("  " & Ports(1)))
        Assert.Equal(13, ScannedTracker.ReadByte())
    End Function

    ' Sends bytes from the tracker, and waits up to ten seconds for the text to show what is expected.
    Private Sub AssertShown(ByVal Tracker As IO.Ports.SerialPort, ByVal Expected As String, ByVal ParamArray Bytes As Byte())
        Tracker.Write(Bytes, 0, Bytes.Length)
        Pump(Function() Form.Controls("TextBox1").Text = Expected)
        Assert.Equal(Expected, Form.Controls("TextBox1").Text)
    End Sub

    Private Sub ClickText()
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.Controls("TextBox1"), {EventArgs.Empty})
    End Sub

    ' The held port after the one the program opens starts no copy.
    <Fact>
    Public Sub StartShowsTheVersionAndCloseEndsTheProgramAndFreesItsPort()
        Dim Version = GetType(frmMain).Assembly.GetCustomAttributes(GetType(Reflection.AssemblyInformationalVersionAttribute), False)(0).InformationalVersion
        Holder.Open(Ports(1))
        Dim PortTracker = Tracker(Ports(0))
        Dim Program = StartProgram()
        Assert.Equal(13, PortTracker.ReadByte())
        AssertWindowCloses("Comtest v" & Version & "  " & Ports(0))
        Assert.True(Program.WaitForExit(10000))
        Assert.Equal(0, Program.ExitCode)
        Assert.True(Free(Ports(0)))
        Dim Copies = Process.Start("pgrep", "-f Comtest.exe")
        Copies.WaitForExit()
        Assert.Equal(1, Copies.ExitCode)
    End Sub

    <Fact>
    Public Sub ACopyHoldingAPortStartsAnotherForTheRest()
        Dim PortTrackers = Ports.Select(Function(PortName) Tracker(PortName)).ToArray()
        Dim Program = StartProgram()
        For Each PortTracker In PortTrackers
            Assert.Equal(13, PortTracker.ReadByte())
        Next
        For Each PortName In Ports
            AssertWindowCloses("  " & PortName)
        Next
        Pump(Function() Ports.All(AddressOf Free))
        Assert.True(Program.HasExited AndAlso Ports.All(AddressOf Free))
    End Sub

    <Fact>
    Public Sub ScanFindsNoPortWhileEachIsHeld()
        Dim Other As New clsComPort
        Holder.Open(Ports(0))
        Assert.False(Holder.ComPortAvailable(Ports(1)))
        Other.Open(Ports(1))
        Form = New frmMain
        Form.Show()
        Pump(Function() Form.Controls("TextBox1").Text.EndsWith("found"))
        Other.Close()
        Assert.Equal("searching for serial ports" & vbCrLf & "No serial ports found", Form.Controls("TextBox1").Text)
        Assert.DoesNotContain("/dev/", Form.Text)
        ' A click then has no port to send to.
        ClickText()
    End Sub

    <Fact>
    Public Sub ShowsWhatTheTrackerSends()
        Dim Tracker = ScannedTracker()
        AssertShown(Tracker, "Hi", &H48, &H69)
        Assert.Equal("  48  69", Form.Controls("TextBox2").Text)
        ' A ping clears the text and hides the hex; &HF0 then &HF1 turn to line states; after &HF3 bit 7 picks; zero is dropped.
        AssertShown(Tracker, ".A  H05  L05.B  H05", &H41, &HF2, &HF0, &H41, &HF1, &HC5, &H85, &H0, &HF3, &H42, &HC5)
        Assert.False(Form.Controls("TextBox2").Visible)
    End Sub

    <Fact>
    Public Sub ClickOnTheTextSendsCR()
        Dim Tracker = ScannedTracker()
        ClickText()
        Assert.Equal(13, Tracker.ReadByte())
    End Sub

End Class
