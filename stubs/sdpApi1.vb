' Stand-in for the outside sdpApi1 library: the board's connectors and GPIO pins. A pin set as an
' input is the device's data-ready line, which changes level on every read like a pulsing ready
' signal, so every wait on it ends unless the board holds it high.
Namespace sdpApi1

    Public Enum SdpConnector
        CONNECTOR_A
        ConA
        SC_1
        J10Gpio
    End Enum

    Public Class Gpio
        Private ReadOnly level As New Dictionary(Of Integer, Boolean)
        Private ReadOnly board As AdisApi.AdisBase

        Friend Sub New(board As AdisApi.AdisBase)
            Me.board = board
        End Sub

        Public Sub configOutput(bit As Integer)
            level(bit) = False
        End Sub

        Public Sub configInput(bit As Integer)
            level(bit) = False
        End Sub

        ''' <summary>Reads the pin; the data-ready line is high on every other read, or held high.</summary>
        Public Function ReadBit(bit As Integer) As Boolean
            If board.ReadyHeld Then Return True
            Dim now As Boolean = False
            level.TryGetValue(bit, now)
            level(bit) = Not now
            Return level(bit)
        End Function
    End Class

    Public Class gpioBit
        Private ReadOnly port As Gpio
        Private ReadOnly bit As Integer

        Public Sub New(port As Gpio, bit As Integer)
            Me.port = port
            Me.bit = bit
        End Sub

        Public Sub configInput()
            port.configInput(bit)
        End Sub

        Public Function Read() As Boolean
            Return port.ReadBit(bit)
        End Function
    End Class

End Namespace
