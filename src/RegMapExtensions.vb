Public Module RegMapExtensions

    ''' <summary>
    ''' The 16-bit words that one capture of regList returns: 2 for a four-byte register, 6 for an
    ''' embedded one and 1 for any other.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function SpiTransferCount(ByVal regList As IEnumerable(Of RegClass)) As Integer
        Dim count As Integer = 0
        For Each reg In regList
            If reg.NumBytes = 4 Then
                count += 2
            ElseIf reg.IsEmbedded Then
                count += 6
            Else
                count += 1
            End If
        Next
        Return count
    End Function

End Module
