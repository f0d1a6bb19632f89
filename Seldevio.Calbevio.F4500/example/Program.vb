' Finds the F4500 units, opens the first and prints what it reads from it.
Imports Seldevio.Calbevio.F4500

Module Program

    Sub Main()
        Dim unit As New Driver()
        ' Reading NumDevices rebuilds the list that Open's index refers to, so it must come before
        ' Open.
        Dim found As UInteger = unit.NumDevices
        Console.WriteLine("F4500 units found: " & found)
        ' OrElse tries Open only when a unit was listed, so index 0 is in range; Open throws for
        ' an index outside the list.
        If found = 0 OrElse Not unit.Open(0, Driver.BAUD_RATE.FT_BAUD_115200) Then Return

        Dim onBattery As Boolean
        Dim battery1, battery2, airTemp, ambTemp, flow, manifold As Integer
        Dim oxygen, pressure, dewpoint, rawDewpoint As Single
        ' If this read fails, every value printed below is zero and onBattery stays False.
        unit.ReadSensorValues(onBattery, battery1, battery2, airTemp, ambTemp, oxygen, pressure, flow, manifold, dewpoint, rawDewpoint)

        Console.WriteLine("USB serial: " & unit.UsbSerialNumber)
        Console.WriteLine("Firmware: " & unit.ReadFWVersion() & ", hardware: " & unit.ReadHWVersion() & ", serial: " & unit.GetSerial())
        Console.WriteLine("Oxygen " & oxygen & " %, pressure " & pressure & " bar, dewpoint " & dewpoint & " C")
        Console.WriteLine("Stored tests: " & unit.GetNumTestsStored())
        unit.Close()
    End Sub

End Module
