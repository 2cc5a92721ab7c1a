' Runs factory steps for a sensor part on top of the adis16227control base: it compares and writes
' register-map defaults, computes and stores a signature, switches a hardware configuration word
' and writes a calibration date. Every routine reaches the device through the inherited Dut and
' finds registers by label in Reg. Routines that change or read protected registers first write
' the shared keyPair to KEYCODE, either alone through UnlockKeyCode or as the first entry of a
' batched write list. UpdateSignature chains RunChecksum, ReadChecksum and WriteSignature between
' flash updates.
Imports adisApi
Imports adisApi.AdisApi
Imports System.Text
Imports System.Threading
Imports adisApi.CalTypes
Imports RegMapClasses

Public Class adisFactory16000CommandsX
    Inherits adis16227control

    Public Sub New(ByVal Reg As RegMapCollection, _
                   ByVal dutCom As IDutInterface, _
                   ByVal cmdCollection As CommandCollection, _
                   ByRef SDP As AdisBase, _
                   ByVal BFspi As iSensorSpi)
        MyBase.New(Reg, dutCom, cmdCollection, BFspi, SDP)
    End Sub

    ''' <summary>
    ''' Checks the default values in the register map to the actual values in the part.
    ''' Returns the total number of mismatches.
    ''' </summary>
    ''' <returns>Total number of mismatches between part and register map default values</returns>
    Public Function CheckDefaults(Optional displayDefaultInfo As Boolean = False) As Integer

        ' Only registers with a DefaultValue are compared. Registers whose default is Nothing are
        ' neither counted nor listed, so a map with no defaults returns zero.
        Dim mismatches As Integer = 0
        Dim results As StringBuilder = New StringBuilder

        UnlockKeyCode()

        If displayDefaultInfo Then
            results.AppendLine("REGISTER            EXPECTED   READ")
            results.AppendLine()
        End If

        For Each rc As RegClass In Reg
            If rc.DefaultValue IsNot Nothing Then
                Dim actVal = Dut.ReadUnsigned(rc)
                If actVal <> rc.DefaultValue Then
                    mismatches += 1
                End If

                If displayDefaultInfo Then
                    ' Each row is the label padded to 32 characters and a tab, then the expected
                    ' and read values as four hex digits; for example, a default of 1 prints as
                    ' 0001.
                    results.Append(rc.Label.PadRight(32) + Chr(9))
                    results.Append(Format(rc.DefaultValue, "X4") + "     ")
                    results.AppendLine(Format(actVal, "X4"))
                End If
            End If
        Next

        If displayDefaultInfo Then
            results.AppendLine()

            results.AppendLine(mismatches.ToString + " mismatches.")
            MsgBox(results.ToString)
        End If

        Return mismatches
    End Function


    ''' <summary>
    ''' Write all default values into ADIS Register Map
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteDefaults()

        Dim dList As New List(Of RegDataU32)

        'Write ADIS Unlock Key first.
        dList.Add(keyPair)

        For Each rc As RegClass In Reg
            If rc.DefaultValue IsNot Nothing Then
                dList.Add(New RegDataU32(rc, CUInt(rc.DefaultValue)))
            End If
        Next
        ' All writes go out in one call, so the key entry precedes every default in the same
        ' transfer.
        Dut.WriteUnsigned(dList)
    End Sub


#Region "Factory Steps Calibration"

    ' 3.2.3 Update Signature
    Private keyPair As RegDataU32 = New RegDataU32(Reg("KEYCODE"), &H2957UI)

    ''' <summary>
    ''' CheckDefaults, ReadChecksum, ReadSignature and the configuration routines call this before
    ''' they touch the device.
    ''' </summary>
    Public Sub UnlockKeyCode()
        Dut.WriteUnsigned(keyPair)
    End Sub

    ''' <summary>
    ''' The signature written is exactly the checksum read after RunChecksum's command and pause,
    ''' with two flash updates on each side.
    ''' </summary>
    Public Sub UpdateSignature()
        UpdateFlash()
        UpdateFlash()

        RunChecksum()
        Dim sig As UInt32 = ReadChecksum()
        WriteSignature(sig)

        UpdateFlash()
        UpdateFlash()
    End Sub

    Public Sub RunChecksum()
        Dut.ReadUnsigned(Reg("STATUS"))
        ' STATUS is read before the command goes to COMMAND. The 400 ms sleep means a following
        ' ReadChecksum, as in UpdateSignature, reads only after that pause.
        Dut.WriteUnsigned(Reg("COMMAND"), &H4UI)
        Thread.Sleep(400)
    End Sub

    Public Function ReadChecksum() As UInt32

        UnlockKeyCode()

        Dim rcs() As RegClass
        ReDim rcs(1)

        rcs(0) = Reg("CHCKSUM_UPR")
        rcs(1) = Reg("CHCKSUM_LWR")

        Dim b() As UInt32 = Dut.ReadUnsigned(rcs)
        ' The upper word moves to bits 31..16; upper 0x1234 and lower 0xABCD give 0x1234ABCD.
        Return b(0) << 16 Or b(1)
    End Function

    ' 3.3.? (Enable Magnetic Sensor)
    Public Sub EnableMagnetometer()

        UnlockKeyCode()
        Delay(&H64)

        Dim data As UInt32

        data = Dut.ReadUnsigned(Reg("HDWR_CNFG"))
        ' The write, flash update and COMMAND write happen only when the read value differs, so
        ' repeating the call on an already configured part does only the unlock, read and delays.
        If data <> &H8521 Then
            Dut.WriteUnsigned(Reg("HDWR_CNFG"), &H8521UI)
            UpdateFlash()
            Dut.WriteUnsigned(Reg("COMMAND"), &H80UI)
        End If

        Delay(&H78)
    End Sub

    Public Sub DisableMagnetometer()

        UnlockKeyCode()
        Delay(&H64)
        Dim data As UInt32

        data = Dut.ReadUnsigned(Reg("HDWR_CNFG"))
        If data <> &H8021 Then
            Dut.WriteUnsigned(Reg("HDWR_CNFG"), &H8021UI)
            UpdateFlash()
            Dut.WriteUnsigned(Reg("COMMAND"), &H80UI)
        End If

        Delay(&H78)
    End Sub

    Public Sub EnableBarometer()

        UnlockKeyCode()
        Delay(&H64)

        Dim data As UInt32

        data = Dut.ReadUnsigned(Reg("HDWR_CNFG"))
        If data <> &H8521 Then
            Dut.WriteUnsigned(Reg("HDWR_CNFG"), &H8521UI)
            UpdateFlash()
            Dut.WriteUnsigned(Reg("COMMAND"), &H80UI)
        End If

        Delay(&H78)
    End Sub

    Public Sub DisableBarometer()

        UnlockKeyCode()
        Delay(&H64)
        Dim data As UInt32

        data = Dut.ReadUnsigned(Reg("HDWR_CNFG"))
        If data <> &H8021 Then
            Dut.WriteUnsigned(Reg("HDWR_CNFG"), &H8021UI)
            UpdateFlash()
            Dut.WriteUnsigned(Reg("COMMAND"), &H80UI)
        End If

        Delay(&H78)
    End Sub


    ' Other functions 
    Public Function ReadSignature() As UInt32
        UnlockKeyCode()

        Dim rcs() As RegClass
        ReDim rcs(1)

        rcs(0) = Reg("SIGNATURE_UPR")
        rcs(1) = Reg("SIGNATURE_LWR")

        Dim b() As UInt32 = Dut.ReadUnsigned(rcs)
        Return b(0) << 16 Or b(1)
    End Function

    Public Sub WriteSignature(ByVal signature As UInt32)

        ' This is the inverse of the read packing: 0x1234ABCD splits into 0x1234 for SIGNATURE_UPR
        ' and 0xABCD for SIGNATURE_LWR, so ReadSignature returns the same value.
        Dim sig_U = signature >> 16
        Dim sig_L = signature And &HFFFFUI

        Dim dList As New List(Of RegDataU32)

        'Write ADIS Unlock Key first.
        dList.Add(keyPair)
        dList.Add(New RegDataU32(Reg("SIGNATURE_UPR"), sig_U))
        dList.Add(New RegDataU32(Reg("SIGNATURE_LWR"), sig_L))
        Dut.WriteUnsigned(dList)
    End Sub

    ' Factory Steps 3: Calibration and char verification 3.?
    Public Sub WriteCalDate(ByVal calDate As Integer)

        Dim dList As New List(Of RegDataU32)

        ' The last four decimal digits are the year and the digits above them are the day-month
        ' part; for example, 1234567 gives 123 and 4567, and each is converted by dec2bcd.
        Dim day = calDate \ 10000
        Dim year = calDate Mod 10000

        'Write ADIS Unlock Key first.
        dList.Add(keyPair)
        dList.Add(New RegDataU32(Reg("DAY_MONTH"), dec2bcd(day)))
        dList.Add(New RegDataU32(Reg("YEAR"), dec2bcd(year)))

        Dut.WriteUnsigned(dList)
    End Sub
#End Region

End Class
