''' <summary>
''' Shows what a device sends over a serial port. On its first activation the form opens a port that
''' ComPortAvailable accepts, sends a carriage return and starts Timer1. Each tick drains the port:
''' bytes F0 to F3 and FF set modes or print a ping dot, zero is dropped, and the rest print as
''' characters or as H/L line states. The static flags in Timer1_Tick carry the mode from one tick
''' to the next. A hex mirror in TextBox2 stays visible until the first special byte merges the two
''' boxes.
''' </summary>
Public Class frmMain

    Const MODULENAME = "frmMain"

    Public ComPort As New clsComPort

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text &= " v" & Application.ProductVersion

        With pnlBearPawAndCompanyName
            ' Places the panel 3 pixels above the bottom of the client area and centres it
            ' horizontally.
            .Top = Me.ClientSize.Height - .Height - 3
            .Left = (Me.ClientSize.Width / 2) - (.Width / 2)
        End With

    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        '--- a form's activated event is always fired during the start-up sequence
        Static bolFirstTime As Boolean = True

        Dim bolFound As Boolean
        Dim PortName As String

        ' Activated fires each time the form regains focus, so the static flag lets the port scan
        ' run only once.
        If bolFirstTime Then
            bolFirstTime = False
        Else
            Exit Sub
        End If

        bolFound = False

        For Each PortName In System.IO.Ports.SerialPort.GetPortNames()

            If ComPort.ComPortAvailable(PortName) Then
                ComPort.Open(PortName)
                Me.Text &= "  " & PortName
                TextBox1.Text = ""
                ComPort.WriteCR()

                bolFound = True

                ' Polling starts only once a port has been opened here.
                Timer1.Enabled = True

            ElseIf bolFound AndAlso New clsComPort().ComPortAvailable(PortName) Then

                ' Once this copy has opened a port, the first free port met after it starts
                ' another copy of this program by its title plus ".exe" and ends the scan.
                Shell(My.Application.Info.Title & ".exe", AppWinStyle.NormalFocus)
                Exit For

            End If

        Next

        If Not bolFound Then
            TextBox1.AppendText(vbCrLf & "No serial ports found")
        End If

    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ComPort.Close()

        Me.Dispose()

        Me.Close()

        End

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' These are static so that a mode byte still governs bytes that arrive in later ticks.
        Static bolASCII As Boolean = False
        Static bolNewLocationSystem As Boolean = False
        Static bolPowerLineFail As Boolean = False
        Static TrackerData As clsComPort.structData

        ' The timer is paused while the buffer is drained and restarted afterwards, so the next
        ' poll is timed from the end of this one.
        Timer1.Enabled = False

        Do While ComPort.DataAvailable()

            TrackerData = ComPort.GetData

            ' For example, after F0 the ASCII flag prints bytes as text, and after a following F1
            ' those bytes print as H/L states because the power-line-fail flag stays set.
            Select Case TrackerData.bytData

                Case &HF0   '--- special case values
                    SingleTextbox()
                    bolPowerLineFail = True
                    bolASCII = True

                Case &HF1
                    bolASCII = False

                Case &HF2
                    ProcessPing()

                Case &HF3
                    bolNewLocationSystem = True
                    ProcessPing()

                Case &HFF
                    ProcessPing()

                Case &H0

                Case Else

                    ' In the new location system the high bit decides: 41 prints "A", while C1 is
                    ' treated as a data byte.
                    If bolNewLocationSystem Then
                        If (TrackerData.bytData And &H80) = 0 Then
                            ProcessCharacter(TrackerData)
                        Else
                            ProcessDataByte(TrackerData)
                        End If

                    Else
                        If bolASCII Then
                            ProcessCharacter(TrackerData)
                        ElseIf bolPowerLineFail Then
                            ProcessDataByte(TrackerData)
                        Else
                            ProcessCharacter(TrackerData)
                        End If
                    End If

            End Select

        Loop

        Timer1.Enabled = True

    End Sub

    Private Sub ProcessCharacter(ByVal TrackerData As clsComPort.structData)

        TextBox1.AppendText(Chr(TrackerData.bytData))

        If TextBox2.Visible Then
            ' Mirrors each character in hex, so 41 adds "  41".
            TextBox2.AppendText("  " & Hex(TrackerData.bytData))
        End If

    End Sub

    Private Sub ProcessPing()

        SingleTextbox()

        TextBox1.AppendText(".")

    End Sub

    Private Sub ProcessDataByte(ByVal TrackerData As clsComPort.structData)

        ' For example, bolState True with intLine 5 appends "  H05".
        TextBox1.AppendText(IIf(TrackerData.bolState, "  H", "  L") & Format(TrackerData.intLine, "00"))

    End Sub

    Private Sub TextBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.Click

        ' Clicking the text box sends another carriage return to the device.
        ComPort.WriteCR()

    End Sub

    Private Sub SingleTextbox()

        If TextBox2.Visible Then
            ' Stretches TextBox1 over TextBox2's area; once TextBox2 is hidden, later calls do
            ' nothing.
            TextBox1.Height = TextBox2.Bottom - TextBox1.Top
            TextBox1.Text = ""
            TextBox2.Visible = False
        End If

    End Sub

End Class
