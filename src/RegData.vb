''' <summary>
''' A register and the unsigned value to write to it.
''' </summary>
Public Class RegDataU32
    Public reg As RegClass
    Public dat As UInt32

    Public Sub New(ByVal reg As RegClass, ByVal dat As UInt32)
        Me.reg = reg
        Me.dat = dat
    End Sub
End Class

''' <summary>
''' A register and the signed value to write to it.
''' </summary>
Public Class RegDataI32
    Public reg As RegClass
    Public dat As Int32

    Public Sub New(ByVal reg As RegClass, ByVal dat As Int32)
        Me.reg = reg
        Me.dat = dat
    End Sub
End Class

''' <summary>
''' A register and the scaled value to write to it.
''' </summary>
Public Class RegDataDbl
    Public reg As RegClass
    Public dat As Double

    Public Sub New(ByVal reg As RegClass, ByVal dat As Double)
        Me.reg = reg
        Me.dat = dat
    End Sub
End Class
