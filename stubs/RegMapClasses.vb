' Stand-in for the outside RegMapClasses library: the register map and the command list that a
' host program builds and hands to the device classes. Written from this project's calls.
Namespace RegMapClasses

    Public Class RegClass
        Public Property Label As String
        ''' <summary>Page of the register; for an embedded register, the address of its pointer.</summary>
        Public Property Page As UInteger
        Public Property Address As UInteger
        Public Property AuxAddress As UInteger
        Public Property NumBytes As Integer = 2
        Public Property ReadLen As Integer = 16
        Public Property IsTwosComp As Boolean
        Public Property IsFloat As Boolean
        Public Property IsEmbedded As Boolean
        Public Property Scale As Double = 1
        Public Property Offset As Double
        Public Property ReadFlag As Boolean = True
        Public Property WriteFlag As Boolean = True
        ''' <summary>Nothing when the register has no default.</summary>
        Public Property DefaultValue As UInteger?
    End Class

    ''' <summary>The registers of a device, found by label.</summary>
    Public Class RegMapCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, RegClass)

        Protected Overrides Function GetKeyForItem(item As RegClass) As String
            Return item.Label
        End Function
    End Class

    ''' <summary>Writes Value under Mask to the register labelled RegLabel, then waits Delay ms.</summary>
    Public Class CommandClass
        Public Property RegLabel As String
        Public Property Mask As UInteger
        Public Property Value As UInteger
        Public Property Delay As Integer
    End Class

    ''' <summary>The commands of a device, found by name.</summary>
    Public Class CommandCollection
        Inherits Dictionary(Of String, CommandClass)
    End Class

End Namespace
