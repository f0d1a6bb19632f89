' Finds the F5E units, opens the first and prints what it reads from it.
Imports Seldevio.Calbevio.F5E

Module Program

    Sub Main()
        Dim unit As New Driver()
        Dim found As UInteger = unit.NumDevices
        Console.WriteLine("F5E units found: " & found)
        If found = 0 OrElse Not unit.Open(0, Driver.BAUD_RATE.FT_BAUD_115200) Then Return

        ' The reply layouts depend on the versions, so read them first.
        Console.WriteLine("USB serial: " & unit.UsbSerialNumber)
        Console.WriteLine("Firmware: " & unit.ReadFWVersion() & ", hardware: " & unit.ReadHWVersion() & ", serial: " & unit.GetSerial())

        Dim onBattery, gas As Boolean
        Dim battery, airTemp, ambTemp, co2, flow, extOil, extFlow As Integer
        Dim oxygen, pressure, co, dewpoint, rawDewpoint As Single
        unit.ReadSensorValues(onBattery, battery, airTemp, ambTemp, oxygen, pressure, co, co2, flow, dewpoint, gas, extOil, extFlow, rawDewpoint)

        Console.WriteLine("Oxygen " & oxygen & " %, pressure " & pressure & " bar, CO2 " & co2 & " ppm, dewpoint " & dewpoint & " C")
        Console.WriteLine("Stored tests: " & unit.GetNumTestsStored())
        unit.Close()
    End Sub

End Module
