Public Class clsComPort

    ' One byte from the tracker. A line-state byte has bit 7 set, bit 6 the state (set: high) and bits 0 to 5 the line.
    Public Structure structData
        Public bytData As Byte
        Public bolState As Boolean
        Public intLine As Integer
    End Structure

    Private SerialPort As New System.IO.Ports.SerialPort

    ' True only while this object holds no port and the named one can be opened.
    Public Function ComPortAvailable(ByVal PortName As String) As Boolean

        If SerialPort.IsOpen Then Return False

        Try
            Using TestPort As New System.IO.Ports.SerialPort(PortName)
                TestPort.Open()
            End Using
            Return True
        Catch
            Return False
        End Try

    End Function

    Public Sub Open(ByVal PortName As String)

        SerialPort.PortName = PortName
        SerialPort.Open()

    End Sub

    ' Sends nothing while no port is open, as after "No serial ports found".
    Public Sub WriteCR()

        If SerialPort.IsOpen Then SerialPort.Write(vbCr)

    End Sub

    Public Sub Close()

        SerialPort.Close()

    End Sub

    ' Read from what the port holds, since Mono never raises DataReceived.
    Public Function DataAvailable() As Boolean

        Return SerialPort.BytesToRead > 0

    End Function

    Public Function GetData() As structData

        Dim Data As structData

        Data.bytData = SerialPort.ReadByte()
        Data.bolState = (Data.bytData And &H40) <> 0
        Data.intLine = Data.bytData And &H3F

        Return Data

    End Function

End Class
