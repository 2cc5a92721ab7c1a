' Stand-in for the device: the SPI link with the sensor behind it, as a plain file of 16-bit
' registers at even byte addresses. Tests and the example preload it through Word and read it
' back; Reset clears it.
Namespace AdisApi

    Public Class Spi
        Private ReadOnly file As New Dictionary(Of UInteger, UShort)

        ''' <summary>The 16-bit transfers made on the link so far.</summary>
        Public Property Transfers As Integer

        ''' <summary>The word that holds byte address addr, seen without a transfer.</summary>
        Public Property Word(addr As UInteger) As UShort
            Get
                Dim value As UShort = 0
                file.TryGetValue(addr And Not 1UI, value)
                Return value
            End Get
            Set(value As UShort)
                file(addr And Not 1UI) = value
            End Set
        End Property

        Friend Function ReadWord(addr As UInteger) As UShort
            Transfers += 1
            Return Word(addr)
        End Function

        ''' <summary>A byte at an odd address is the high byte of its word.</summary>
        Friend Sub WriteByte(addr As UInteger, value As UInteger)
            Transfers += 1
            If addr Mod 2 = 0 Then
                Word(addr) = (Word(addr) And &HFF00UI) Or (value And &HFFUI)
            Else
                Word(addr) = (Word(addr) And &HFFUI) Or ((value And &HFFUI) << 8)
            End If
        End Sub

        Friend Sub Clear()
            file.Clear()
        End Sub
    End Class

End Namespace
