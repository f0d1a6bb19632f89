Imports Seldevio.Calbevio.F4500

' The F4500 driver's jobs through its public calls and a stand-in unit.
Public Class F4500DriverTests

    ''' <summary>
    ''' Of the three units set up here, the driver counts two, and it leaves out the one another
    ''' driver has open until that driver closes it. Device numbers run from 0 to NumDevices - 1, so
    ''' opening number 2 when two units are counted throws "Invalid device number".
    ''' </summary>
    <Fact>
    Public Sub FindsOpensAndClosesUnitsLeavingOutOnesOpenElsewhere()
        Units(F4500Unit, "unit FT45X{0} F45xx Safe Air Tester", F6000Unit)
        Dim first As New Driver(), second As New Driver()
        Assert.Equal(2UI, first.NumDevices)
        Assert.True(first.Open(1, Driver.BAUD_RATE.FT_BAUD_115200))
        Assert.StartsWith("FT45X", first.UsbSerialNumber)
        Assert.Equal(1UI, second.NumDevices)
        first.Close()
        ' Close also clears UsbSerialNumber to an empty string, besides freeing the unit so the
        ' second driver counts it again.
        Assert.Equal("", first.UsbSerialNumber)
        Assert.Equal(2UI, second.NumDevices)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() second.Open(2, Driver.BAUD_RATE.FT_BAUD_115200))
        Assert.Equal("Invalid device number", ex.Message)
    End Sub

    <Fact>
    Public Sub IdentifiesTheUnit()
        ' Each "code = bytes" entry pairs a command code with the reply bytes the unit gives to
        ' it. Multi-byte numbers read high byte first: 30 39 is 0x3039, or 12345, and 00 2A is 42.
        Dim unit As Driver = OpenF4500("01 = 03 0C", "02 = 02 05", "03 = 30 39", "22 = 03", "21 = 0B", "1C = 01 02",
                                       "1D = 00 2A", "16 = 0F 06 1A", "1A = 07", "18 = 01")
        ' Version bytes combine as first * 100 + second: 03 0C gives 3 * 100 + 12 = 312, and 02 05
        ' gives 205.
        Assert.Equal(312, unit.ReadFWVersion())
        Assert.Equal(205, unit.ReadHWVersion())
        Assert.Equal(12345, unit.GetSerial())
        Assert.Equal(Driver.MODELS.F4503, unit.ReadModelNumber())
        Dim s1, s2, s3, s4, s5 As Boolean
        Assert.True(unit.ReadSwitchesCode(s1, s2, s3, s4, s5))
        Assert.Equal({True, False, True, False, True}, {s1, s2, s3, s4, s5})
        ' The two reply bytes 01 02 come back as the single value &H102.
        Assert.Equal(&H102, unit.ReadAllowedStandards())
        Assert.Equal(42, unit.GetTotalNumTests())
        ' Dates come as day, month and years since 2000: 0F 06 1A is 15 June 2026.
        Assert.Equal(New DateTime(2026, 6, 15), unit.GetCalDate())
        Assert.Equal(CByte(7), unit.GetH2OCode())
        Assert.True(unit.GetDewpointIsAtPressure())
        unit.Close()
    End Sub

    <Fact>
    Public Sub SetsUpTheUnitInTheFactory()
        Dim unit As Driver = OpenF4500()
        Assert.True(unit.SetHWVer(2, 5))
        Assert.True(unit.SetSerial(&H1234))
        Assert.True(unit.SetModelNumber(Driver.MODELS.F4502))
        Assert.True(unit.SetStandards(&H10203))
        Assert.True(unit.SetDateTime(New DateTime(2026, 12, 15, 9, 30, 5)))
        Assert.True(unit.SetCalDate())
        Assert.True(unit.SetH2OCode(3))
        Assert.True(unit.SetDewpointIsAtPressure(True))
        Assert.True(unit.ResetTotalNumTests())
        unit.Close()
        ' Frames are expected in call order. The serial &H1234 goes out high byte first as 12 34.
        ' SetStandards keeps only the low 16 bits, so &H10203 becomes 02 03. SetDateTime sends
        ' day, month, year - 2000, hour, minute and second, so 15 Dec 2026 09:30:05 becomes 15 12
        ' 26 9 30 5. SetCalDate and ResetTotalNumTests send a code with no data.
        Assert.Equal({Frame(4, 2, 5), Frame(5, &H12, &H34), Frame(&H23, 2), Frame(&H1B, 2, 3), Frame(&H13, 15, 12, 26, 9, 30, 5),
                      Frame(&H14), Frame(&H19, 3), Frame(&H17, 1), Frame(&H1E)}, Sent())
    End Sub

    <Fact>
    Public Sub ReadsLiveValues()
        ' A leading 2D byte makes a value negative: 2D 01 2C reads as -300, while 01 2C reads as
        ' 300. Scales differ by field: oxygen 00 D1 = 209 gives 20.9, pressure 03 E8 = 1000 gives
        ' 10.0, dewpoint 2D 0F A0 = -4000 gives -40.0, and raw dewpoint 2D 01 90 = -400 also gives
        ' -40.0.
        Dim unit As Driver = OpenF4500("0C = 42 40 5A 15 14 00 D1 03 E8 00 32 00 64 2D 0F A0 2D 01 90", "12 = 2D 01 2C", "24 = 01 2C")
        Assert.True(unit.SetSensorsPower(True))
        Dim onBattery As Boolean
        Dim battery1, battery2, airTemp, ambTemp, flow, manifold As Integer
        Dim oxygen, pressure, dewpoint, rawDewpoint As Single
        unit.ReadSensorValues(onBattery, battery1, battery2, airTemp, ambTemp, oxygen, pressure, flow, manifold, dewpoint, rawDewpoint)
        Assert.True(onBattery)
        Assert.Equal({64, 90, 21, 20, 50, 100}, {battery1, battery2, airTemp, ambTemp, flow, manifold})
        Assert.Equal({20.9F, 10.0F, -40.0F, -40.0F}, {oxygen, pressure, dewpoint, rawDewpoint})
        Assert.Equal(-300, unit.ReadDewpointAverage())
        Assert.Equal(300, unit.ReadFlowPressureAverage())
        unit.Close()
        ' Only the first frame is checked, the one from SetSensorsPower(True).
        Assert.Equal(Frame(&HB, 1), Sent()(0))
    End Sub

    <Fact>
    Public Sub CalibratesTheUnit()
        ' The calibration reply mixes field widths. 00 00 03 E8 (1000) and 00 00 04 4C (1100) take
        ' four bytes, 00 14 (20) and 00 1E (30) take two, and FF FF FF FE reads as the two's
        ' complement -2.
        Dim unit As Driver = OpenF4500("15 = 00 00 03 E8 00 14 00 00 04 4C 00 1E 00 00 00 65 00 00 00 66 00 00 00 67 00 00 00 68 00 00 00 69 FF FF FF FE 00 00 00 28")
        Assert.True(unit.SetCalDefaults())
        Assert.True(unit.SetDewpointCalibration(-2, 40))
        Assert.True(unit.SetFlowCalibration(1000, 20))
        Assert.True(unit.SetPortCalibration(101, 102, 103, 104, 105))
        Dim v(10) As Integer
        Assert.True(unit.ReadCalibrationInfo(v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10)))
        Assert.Equal({1000, 20, 1100, 30, 101, 102, 103, 104, 105, -2, 40}, v)
        unit.Close()
        ' SetFlowCalibration sends its first value as four bytes and its second as two.
        ' SetDewpointCalibration and SetPortCalibration send every value as four bytes, high byte
        ' first.
        Assert.Equal({Frame(&HD), Frame(&H11, &HFF, &HFF, &HFF, &HFE, 0, 0, 0, 40), Frame(&H25, 0, 0, 3, &HE8, 0, 20),
                      Frame(&HF, 0, 0, 0, 101, 0, 0, 0, 102, 0, 0, 0, 103, 0, 0, 0, 104, 0, 0, 0, 105), Frame(&H15)}, Sent())
    End Sub

    <Fact>
    Public Sub DrivesTheOutputsAndResets()
        Dim unit As Driver = OpenF4500()
        Assert.True(unit.SetFan(True))
        Assert.True(unit.SetSolenoids(Driver.SOLENOIDS.SOL_1_OFF, True))
        Assert.True(unit.ResetF4500())
        unit.Close()
        ' SetSolenoids sends three data bytes here, 1 0 1.
        Assert.Equal({Frame(&H10, 1), Frame(&HE, 1, 0, 1), Frame(&HA)}, Sent())
    End Sub

    <Fact>
    Public Sub WritesOnTheUnitsScreen()
        Dim unit As Driver = OpenF4500()
        Assert.True(unit.SetPCControl())
        Assert.True(unit.SetPCScreen())
        Assert.True(unit.SetPCText(0, "A"c, 300, 10, "HELLO"))
        Assert.True(unit.SendMacro(4))
        unit.Close()
        ' The first argument goes out as one byte, then the character, then 300 as 01 2C and 10 as
        ' 00 0A, then the ASCII text. The 36 zeros bring the frame to 47 data bytes, so the text
        ' field takes 41 bytes whatever the text's length.
        Dim text() As Byte = {0, &H41, 1, &H2C, 0, 10, &H48, &H45, &H4C, &H4C, &H4F}
        Assert.Equal({Frame(6), Frame(7), Frame(8, text.Concat(New Byte(35) {}).ToArray()), Frame(9, 4)}, Sent())
    End Sub

    <Fact>
    Public Sub ReadsTheStoredTests()
        ' The record starts with the test date as day, month and years since 2000, so 0A 0B 1A is
        ' 10 November 2026. It ends with the location as a count byte and ASCII text, 03 then
        ' "Bay", padded with 18 zeros.
        Dim record As String = "0A 0B 1A 15 14 2D 01 90 00 D1 02 8A 02 BC 01 00 32 00 78 00 02 00 0C 01 5E 00 03 00 04 00 05 00 06 00 08 01 05 03 42 61 79" & String.Concat(Enumerable.Repeat(" 00", 18))
        ' The requested test number follows the command code in the key, as in 27 01 and 28 02.
        ' The coded string is the four reply bytes as hex with leading zeros dropped, so 00 01 2A
        ' 3F gives "12A3F".
        Dim unit As Driver = OpenF4500("26 = 02", "27 01 = 00 01 2A 3F", "28 02 = " & record, "29 = 00 00 " & String.Concat(Enumerable.Repeat("AA ", 1350)))
        Assert.Equal(2, unit.GetNumTestsStored())
        Assert.Equal("12A3F", unit.GetTestDateTimeCodedString(1))
        Dim testDate As DateTime, airTemp, ambTemp, dewpoint, oxygen, pressure, systemPressure, flow, co As Single
        Dim useSystemPressure, impactor, poly, passed As Boolean, oilTime, water, co2, nox, so2, h2s As UInt16
        Dim oil, airSource As Byte, standard As Integer, location As String = Nothing
        Assert.True(unit.GetTestValues(2, testDate, airTemp, ambTemp, dewpoint, oxygen, pressure, systemPressure, useSystemPressure, flow, oilTime,
                                       impactor, oil, water, co2, co, nox, so2, h2s, poly, airSource, passed, standard, location))
        Assert.Equal(New DateTime(2026, 11, 10), testDate)
        Assert.Equal({21.0F, 20.0F, -40.0F, 20.9F, 6.5F, 7.0F, 50.0F, 3.0F}, {airTemp, ambTemp, dewpoint, oxygen, pressure, systemPressure, flow, co})
        Assert.Equal(New UShort() {120, 12, 350, 4, 5, 6}, {oilTime, water, co2, nox, so2, h2s})
        Assert.Equal({True, False, True, True}, {useSystemPressure, impactor, poly, passed})
        Assert.Equal({2, 8, 5}, {CInt(oil), CInt(airSource), standard})
        Assert.Equal("Bay", location)
        ' The logo stream holds the whole reply: the two leading zero bytes plus 1350 data bytes,
        ' 1352 in all.
        Assert.Equal(1352L, unit.GetCertificateLogoAsStream().Length)
        unit.Close()
        ' The second sent frame is the date-string request for test 1, which follows the
        ' stored-count request.
        Assert.Equal(Frame(&H27, 1), Sent()(1))
    End Sub

    <Fact>
    Public Sub UploadsACertificateLogo()
        Dim unit As Driver = OpenF4500()
        Assert.True(unit.LogoStartProgram())
        Assert.True(unit.LogoDoProgram(New Byte() {1, 2, 3}, 3))
        unit.Close()
        ' LogoDoProgram sends a count byte, then a 100-byte data field padded with zeros: 1 + 3 +
        ' 97 = 101 bytes for three data bytes.
        Assert.Equal({Frame(&H1F), Frame(&H20, New Byte() {3, 1, 2, 3}.Concat(New Byte(96) {}).ToArray())}, Sent())
    End Sub

    <Fact>
    Public Sub CalibratesTheRealTimeClock()
        Dim unit As Driver = OpenF4500()
        Assert.True(unit.RTCCCalOn())
        Assert.True(unit.RTCCCalSet(5))
        Assert.True(unit.RTCCCalOff())
        unit.Close()
        ' On, set and off each have their own code, and RTCCCalSet carries its value as one data
        ' byte.
        Assert.Equal({Frame(&H2B), Frame(&H2D, 5), Frame(&H2C)}, Sent())
    End Sub

    ''' <summary>
    ''' The serial reply is one byte where two are needed, and no other command has a reply. Each of
    ''' the three failing calls raises adviseDriverError once. GetSerial returns 0,
    ''' ReadCalibrationInfo returns False, and the logo read returns Nothing.
    ''' </summary>
    <Fact>
    Public Sub ReportsAUnitThatGivesNoReply()
        Dim unit As Driver = OpenF4500("03 = 30")
        Dim errors As New List(Of String)
        AddHandler unit.adviseDriverError, Sub(sender, message) errors.Add(message)
        Assert.Equal(0, unit.GetSerial())
        Dim v(10) As Integer
        ' v(0) starts at 7 to show that the failed read overwrites its outputs with 0.
        v(0) = 7
        Assert.False(unit.ReadCalibrationInfo(v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10)))
        Assert.Equal(0, v(0))
        Assert.Equal(Nothing, unit.GetCertificateLogoAsStream())
        unit.Close()
        Assert.Equal(3, errors.Count)
        Assert.All(errors, Sub(message) Assert.Equal("USB comms error - invalid after repeated attempts", message))
    End Sub

    <Fact>
    Public Sub UploadsADisplayProgram()
        Dim unit As Driver = OpenF4500("lcd 2A")
        Dim program(599) As Byte
        Assert.True(unit.LCDStartProgram())
        Assert.True(unit.LCDDoProgram(program, 600, 600))
        Assert.True(unit.LCDEndProgram())
        unit.Close()
        ' LCDDoProgram splits the 600 bytes into frames headed 11 and a length byte: FF, FF and
        ' 5A, that is 255 + 255 + 90 = 600. For those frames only the first five characters, code
        ' and length, are compared.
        Assert.Equal({Frame(&H2A), "11 FF", "11 FF", "11 5A"}, Sent().Take(4).Select(Function(m) If(m.StartsWith("11"), m.Substring(0, 5), m)))
    End Sub

    <Fact>
    Public Sub UpgradesTheFirmware()
        Dim unit As Driver = OpenF4500("loader 1B 1B 06 01 1B 15 1B 1B")
        ' This is an Intel HEX data line and the next is the end-of-file line. Together they are
        ' 19 + 13 = 32 bytes, the size passed to EnterFWUpgradeMode.
        Dim record() As Byte = Text.Encoding.ASCII.GetBytes(":0300300002337A1E" & vbCrLf)
        Dim last() As Byte = Text.Encoding.ASCII.GetBytes(":00000001FF" & vbCrLf)
        Assert.True(unit.EnterFWUpgradeMode(record.Length + last.Length, 5000))
        Assert.True(unit.ProgramBytes(record, record.Length, 2000))
        Assert.True(unit.ProgramBytes(last, last.Length, 2000))
        Assert.Equal(Driver.FW_LOAD_ERRORS.ERROR_OK, unit.CheckFWUpgradeResult(2000))
        unit.Close()
        ' The first frame carries the size as eight ASCII hex digits followed by 0A: 32 is 0x20,
        ' sent as 30 30 30 30 30 30 32 30.
        Assert.Equal("3A 06 06 1B 06 1B 30 30 30 30 30 30 32 30 0A", Sent()(0))
        ' After Close, ProgramBytes returns False.
        Assert.False(unit.ProgramBytes(record, record.Length, 2000))
    End Sub

    ''' <summary>
    ''' The loader replies are the same as in the upgrade that succeeds, but a 5 ms timeout instead
    ''' of 5000 makes EnterFWUpgradeMode return False.
    ''' </summary>
    <Fact>
    Public Sub FirmwareUpgradeFailsWhenTheSizeIsNotAnsweredInTime()
        Dim unit As Driver = OpenF4500("loader 1B 1B 06 01 1B 15 1B 1B")
        Assert.False(unit.EnterFWUpgradeMode(100, 5))
        unit.Close()
    End Sub

End Class
