''' <summary>
''' Wires adis16228control as a host program does, on the device stand-in (stubs/), takes one
''' manual FFT capture and prints the data log the library computes from the preloaded words.
''' </summary>
Module Program
    Sub Main()
        Dim link As New Spi
        Dim reg As New RegMapCollection
        Dim address As UInteger = 0
        For Each label In {"PROD_ID", "COMMAND", "REC_CTRL1", "REC_INFO1", "REC_INFO2", "STATUS", "DIO_CTRL",
                           "X_BUF", "Y_BUF", "Z_BUF", "ALM_X_STAT", "ALM_Y_STAT", "ALM_Z_STAT",
                           "ALM_X_PEAK", "ALM_Y_PEAK", "ALM_Z_PEAK", "ALM_X_FREQ", "ALM_Y_FREQ", "ALM_Z_FREQ",
                           "TIME_STAMP_H", "TIME_STAMP_L"}
            reg.Add(New RegClass With {.Label = label, .Address = address})
            address += 2UI
        Next
        Dim commands As New CommandCollection
        commands.Add("Record start/stop", New CommandClass With {.RegLabel = "COMMAND", .Mask = &H800, .Value = &H800})
        commands.Add("Record Mode Manual FFT", New CommandClass With {.RegLabel = "REC_CTRL1", .Mask = 3, .Value = 0})

        link.Word(reg("PROD_ID").Address) = 16228
        link.Word(reg("REC_INFO1").Address) = &H4800  ' sample-rate option 1, range code 2 (10 g)
        link.Word(reg("REC_INFO2").Address) = 3
        link.Word(reg("X_BUF").Address) = 512
        link.Word(reg("Y_BUF").Address) = 256
        link.Word(reg("Z_BUF").Address) = 1024
        link.Word(reg("TIME_STAMP_L").Address) = 42

        Dim spi As New iSensorSpi
        Dim device As New adis16228control(reg, New ADuCInterface(New adisRegInterface(link, Nothing)), commands, spi, New AdisBase)
        device.initializeDUT(16228, spi)
        device.RecordMode = iVIBEcontrol.CapMode.manualFFT
        device.AquireBufData()
        device.waitForCapture()
        For Each line In device.GetDataLogText(vbTab)
            Console.WriteLine(line)
        Next
    End Sub
End Module
