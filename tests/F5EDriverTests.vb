Imports Seldevio.Calbevio.F5E

' The F5E driver's jobs through its public calls and a stand-in unit.
Public Class F5EDriverTests

    ''' <summary>
    ''' Reply to the online-configuration read. Numbers read high byte first, with four-byte fields
    ''' such as 00 08 05 20 (525600) and two-byte ones such as 00 78 (120) and 07 08 (1800). Strings
    ''' sit in zero-padded fixed fields, as with 4F 69 6C for "Oil". The limits 2D 00 05 and 2D 00
    ''' 28 read as -5 and -40.
    ''' </summary>
    Private Const Config As String = "01 02 01 07 00 78 00 1E 00 1E 00 08 05 20 03 20 07 08 01 00 01 00 01 01 01 4F 69 6C 00 00 00 00 00 00 00 00 6D 67 00 00 00 00 00 64 00 00 01 00 32 00 00 00 01 00 02 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 05 01 F4 00 DC 00 C8 00 19 2D 00 05 2D 00 28 03 0F"

    ''' <summary>
    ''' The input needs exactly one space between two-digit hex tokens. That is why
    ''' Config.Substring(3) drops the first token together with its following space.
    ''' </summary>
    Private Shared Function Bytes(ByVal hex As String) As Byte()
        Return hex.Split(" "c).Select(Function(b) Convert.ToByte(b, 16)).ToArray()
    End Function

    ''' <summary>
    ''' The roles of the F4500 test are swapped here: the F6000 and FT60X units are counted, and the
    ''' F4500 unit is left out.
    ''' </summary>
    <Fact>
    Public Sub FindsOpensAndClosesUnitsLeavingOutOnesOpenElsewhere()
        Units(F6000Unit, "unit FT60X{0} F6000 Safe Air Tester", F4500Unit)
        Dim first As New Driver(), second As New Driver()
        Assert.Equal(2UI, first.NumDevices)
        Assert.True(first.Open(1, Driver.BAUD_RATE.FT_BAUD_115200))
        Assert.StartsWith("FT60X", first.UsbSerialNumber)
        Assert.Equal(1UI, second.NumDevices)
        first.Close()
        Assert.Equal(2UI, second.NumDevices)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() second.Open(2, Driver.BAUD_RATE.FT_BAUD_115200))
        Assert.Equal("Invalid device number", ex.Message)
    End Sub

    <Fact>
    Public Sub IdentifiesTheUnit()
        ' 01 1E gives 1 * 100 + 30 = 130, 04 00 gives 400, 1A 0A is 0x1A0A = 6666, and 0F 06 1A is
        ' 15 June 2026.
        Dim unit As Driver = OpenF6000("01 = 01 1E", "02 = 04 00", "25 = 1A 0A", "21 = 00 07", "18 = 00 2A", "17 = 0F 06 1A",
                                       "33 = 02", "36 = 01", "2D = 06", "48 = 01")
        Assert.Equal(130, unit.ReadFWVersion())
        Assert.Equal(400, unit.ReadHWVersion())
        Assert.Equal(6666, unit.GetSerial())
        Assert.Equal(7, unit.ReadAllowedStandards())
        Assert.Equal(42, unit.GetTotalNumTests())
        Assert.Equal(New DateTime(2026, 6, 15), unit.GetCalDate())
        Assert.Equal(CByte(2), unit.GetH2OCode())
        Assert.True(unit.GetDewpointIsAtPressure())
        Assert.True(unit.GetIsPointTester())
        Assert.True(unit.TestMMC())
        Assert.True(unit.GetDualCOCapability())
        unit.Close()
    End Sub

    <Fact>
    Public Sub SetsUpTheUnitInTheFactory()
        Dim unit As Driver = OpenF6000()
        Assert.True(unit.SetHWVer(4, 1))
        Assert.True(unit.SetSerial(&H1234))
        Assert.True(unit.SetStandards(3))
        Assert.True(unit.SetDateTime(New DateTime(2026, 12, 15, 9, 30, 5)))
        Assert.True(unit.SetCalDate())
        Assert.True(unit.SetH2OCode(3))
        Assert.True(unit.SetDewpointIsAtPressure(False))
        Assert.True(unit.SetDualCOCapability(True))
        Assert.True(unit.ResetTotalNumTests())
        unit.Close()
        ' These are the same jobs as on the F4500 under other codes. SetStandards sends two bytes,
        ' so 3 becomes 00 03. The date goes as day, month, year - 2000, hour, minute and second.
        ' False is sent as 0 and True as 1.
        Assert.Equal({Frame(&H22, 4, 1), Frame(&H24, &H12, &H34), Frame(&H20, 0, 3), Frame(&H15, 15, 12, 26, 9, 30, 5), Frame(&H16),
                      Frame(&H32, 3), Frame(&H35, 0), Frame(&H47, 1), Frame(&H19)}, Sent())
    End Sub

    <Fact>
    Public Sub ReadsLiveValues()
        ' In the 08 reply, battery 64 is 100, pressure 01 F4 = 500 gives 5.0, CO 00 0C = 12 gives
        ' 1.2, and CO2 01 90 is 400. The averages come from the 0A, 0C and 0E replies, where 2D
        ' again marks a negative.
        Dim unit As Driver = OpenF6000("01 = 01 1E", "08 = 4D 64 15 14 00 D1 01 F4 00 0C 01 90 00 32 2D 0F A0 2D 01 90 01 01 89 03 12",
                                       "0A = 2D 01 2C", "0C = 01 2C", "0E = 00 0C", "49 = 03 E8 01 F4", "4C = 02 00", "3C = 01 90",
                                       "41 = 56 3D 30 30 34 30 30 20 20 20 5A 3D 30 30 33 39 38 20 20 20 54 3D 30 30 32 35 30 20 20 20 20 20 20 20 20 20 20")
        ' The firmware version is read before any other call in this test.
        unit.ReadFWVersion()
        Assert.True(unit.SetSensorsPower(True))
        Dim onBattery, gas As Boolean, battery, airTemp, ambTemp, co2, flow, extOil, extFlow As Integer
        Dim oxygen, pressure, co, dewpoint, rawDewpoint As Single
        ' ReadSensorValues returns 200 here, the same value as extFlow.
        Assert.Equal(200, unit.ReadSensorValues(onBattery, battery, airTemp, ambTemp, oxygen, pressure, co, co2, flow, dewpoint, gas, extOil, extFlow, rawDewpoint))
        Assert.Equal({False, True}, {onBattery, gas})
        Assert.Equal({100, 21, 20, 400, 50, 120, 200}, {battery, airTemp, ambTemp, co2, flow, extOil, extFlow})
        Assert.Equal({20.9F, 5.0F, 1.2F, -40.0F, -40.0F}, {oxygen, pressure, co, dewpoint, rawDewpoint})
        Assert.Equal(-300, unit.ReadDewpointAverage())
        Assert.Equal(300, unit.ReadFlowPressureAverage())
        Assert.Equal(12, unit.ReadCOAverage())
        Dim sense, aux, reading, reference, actual, temperature As Integer
        ' The 49 reply 03 E8 01 F4 gives 1000 and 500, and GetCOReading reads the 4C reply 02 00
        ' as 512.
        Assert.True(unit.ReadDualCOValues(sense, aux))
        Assert.Equal({1000, 500}, {sense, aux})
        Assert.True(unit.GetCOReading(reading))
        Assert.Equal(512, reading)
        Assert.Equal(400, unit.ReadCO2Raw())
        ' These three values are parsed from the ASCII text reply to 41, whose V, Z and T fields
        ' hold 00400, 00398 and 00250.
        Assert.True(unit.ReadCO2ExtendedValues(reference, actual, temperature))
        Assert.Equal({400, 398, 250}, {reference, actual, temperature})
        unit.Close()
    End Sub

    <Fact>
    Public Sub CalibratesTheUnit()
        ' Here the flow value 1000 takes four bytes and 20 takes two. CO calibration is 00 96
        ' (150) followed by the one byte 05. Ports and dewpoint take four bytes each, and FF FF FF
        ' FE is -2.
        Dim unit As Driver = OpenF6000("3D = 00 00 03 E8 00 14 00 96 05 00 00 00 65 00 00 00 66 FF FF FF FE 00 00 00 28", "4B = 00 64 00 32")
        Assert.True(unit.SetCalDefaults())
        Assert.True(unit.SetDewpointCalibration(-2, 40))
        Assert.True(unit.SetFlowCalibration(1000, 20))
        Assert.True(unit.SetPortCalibration(101, 102))
        Assert.True(unit.SetCOCalibration(150, 5))
        Assert.True(unit.SetDualCOCalibration(100, 50))
        Dim v(7) As Integer, gain, sensitivity As Integer
        Assert.True(unit.ReadCalibrationInfo(v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7)))
        Assert.Equal({1000, 20, 150, 5, 101, 102, -2, 40}, v)
        Assert.True(unit.GetDualCOCalibration(gain, sensitivity))
        Assert.Equal({100, 50}, {gain, sensitivity})
        unit.Close()
        ' SetCOCalibration sends 150 as 00 96 and 5 as one byte, and SetDualCOCalibration sends
        ' two two-byte values. Only the first six frames are compared.
        Assert.Equal({Frame(&H10), Frame(9, &HFF, &HFF, &HFF, &HFE, 0, 0, 0, 40), Frame(&HB, 0, 0, 3, &HE8, 0, 20),
                      Frame(&H11, 0, 0, 0, 101, 0, 0, 0, 102), Frame(&HD, 0, 150, 5), Frame(&H4A, 0, 100, 0, 50)}, Sent().Take(6))
    End Sub

    <Fact>
    Public Sub WorksTheCO2Sensor()
        Dim unit As Driver = OpenF6000("01 = 01 1E", "31 = 06", "38 = 06", "46 = 01 F4 00 00 00 0A 02",
                                       "37 = " & String.Join(" ", "*Ver=123 Zero=0123456 Span=123456 Tcal=2981".PadRight(139).Select(Function(c) AscW(c).ToString("X2"))),
                                       "3F = 02 03 05 1A 09 1E 00 01 92 01 90 0C 04 06 1A 0A 00 0F 01 8E 01 90 03" & String.Concat(Enumerable.Repeat(" 00", 88)))
        unit.ReadFWVersion()
        ' The CO2 settings go out as right-aligned ASCII digits rather than binary numbers.
        Assert.True(unit.SetCO2Calibration(400))
        Assert.True(unit.SetCO2CalibrationFine(398, 1005))
        Assert.True(unit.SetCO2Filter(25))
        Assert.True(unit.SetCO2ManualZero(400))
        Assert.True(unit.AddCO2CalRecord(402, 400))
        ' The 3F reply is a count byte, then ten 11-byte records: 1 + 22 + 88 = 111 bytes. Each
        ' record holds day, month, years since 2000, hour, minute and second, then a two-byte
        ' reading, a two-byte calibration value and a one-byte test count. 03 05 1A 09 1E 00 is 3
        ' May 2026 09:30:00, and 01 92 is 402.
        Dim found As Integer, dates(9) As Date, readings(9), calValues(9), testCounts(9) As Integer
        Assert.True(unit.GetCO2CalRecords(found, dates, readings, calValues, testCounts))
        Assert.Equal(2, found)
        Assert.Equal({New Date(2026, 5, 3, 9, 30, 0), New Date(2026, 6, 4, 10, 0, 15)}, dates.Take(2))
        Assert.Equal({402, 398, 400, 400, 12, 3}, {readings(0), readings(1), calValues(0), calValues(1), testCounts(0), testCounts(1)})
        Assert.True(unit.ResetCO2CalRecords())
        Assert.True(unit.ResetCozirSensor())
        Dim text As String = Nothing, version As Integer, zero, span, tcal As Double
        Assert.True(unit.InspectCozirSensor(text))
        Assert.StartsWith("*Ver=123", text)
        Assert.True(unit.InspectCozirSensorValues(version, zero, span, tcal))
        ' Zero=0123456 and Span=123456 both come out as 0.123456, so the leading zero makes no
        ' difference.
        Assert.Equal({123.0, 0.123456, 0.123456, 25.0}, {version, zero, span, tcal})
        Assert.True(unit.SetCo2SensorCalValues(70000, 2, 300))
        Assert.True(unit.SetCo2FudgeValues(500, 0, 10, 2))
        Dim at500, at0, secsAdjust, multiplier As Integer
        Assert.True(unit.GetCo2FudgeValues(at500, at0, secsAdjust, multiplier))
        Assert.Equal({500, 0, 10, 2}, {at500, at0, secsAdjust, multiplier})
        Assert.True(unit.CheckCO2AutoCalDisabled())
        unit.Close()
        Dim ascii As Func(Of String, Byte()) = Function(s) s.Select(Function(c) CByte(AscW(c))).ToArray()
        Dim messages() As String = Sent()
        ' Skip(1) passes over the firmware-version request. Widths differ by command: 400 goes as
        ' " 400", 398 and 1005 as " 398" and "1005", 25 as " 25", and the manual zero 400 as "
        ' 400". Two code-7 frames, with data 0 and then 1, come between the fine-calibration frame
        ' and the filter frame.
        Assert.Equal({Frame(&H34, ascii(" 400")), Frame(&H39, ascii(" 3981005")), Frame(7, 0), Frame(7, 1), Frame(&H3A, ascii(" 25")), Frame(&H3B, ascii("  400"))}, messages.Skip(1).Take(6))
        ' SetCo2SensorCalValues sends three frames: 70000 as 00 01 11 70, 2 as four bytes, and 300
        ' as 01 2C. SetCo2FudgeValues packs 500, 0 and 10 as two bytes each and 2 as one. The last
        ' two sent frames are not compared.
        Assert.Equal({Frame(&H42, 0, 1, &H11, &H70), Frame(&H43, 0, 0, 0, 2), Frame(&H44, 1, &H2C), Frame(&H45, 1, &HF4, 0, 0, 0, 10, 2)}, messages.Skip(messages.Length - 6).Take(4))
    End Sub

    <Fact>
    Public Sub ReadsAndWritesTheOnlineConfiguration()
        Dim unit As Driver = OpenF6000("01 = 01 1E", "2C = " & Config)
        unit.ReadFWVersion()
        Dim b(17) As Boolean, i(25) As Integer, s(3) As String, flags As Byte
        Assert.True(unit.ReadOnlineConfig(b(0), i(0), i(1), b(1), b(2), i(2), i(3), i(4), i(5), i(6), i(7), b(3), b(4), b(5), b(6), b(7),
                                          b(8), s(0), s(1), i(8), i(9), i(10), b(9), i(11), b(10), i(12), b(11), b(12),
                                          b(13), s(2), s(3), i(13), i(14), i(15), b(14), i(16), b(15), i(17), b(16), b(17),
                                          i(18), i(19), i(20), i(21), i(22), i(23), i(24), flags, i(25)))
        Assert.Equal({True, True, True, True, False, True, False, True, True, True, False, True, False, False, False, False, False, False}, b)
        Assert.Equal({2, 7, 120, 30, 30, 525600, 800, 1800, 100, 0, 2, 50, 0, 0, 0, 0, 0, 0, 5, 500, 220, 200, 25, -5, -40, 15}, i)
        Assert.Equal({"Oil", "mg", "", ""}, s)
        Assert.Equal(CByte(3), flags)
        ' WriteOnlineConfig takes its first arguments in a different order from ReadOnlineConfig:
        ' i(0), then b(2), i(1) and b(1). b(0) is not passed at all. The written frame is the
        ' third sent, after the firmware-version and read requests.
        Assert.True(unit.WriteOnlineConfig(i(0), b(2), i(1), b(1), i(2), i(3), i(4), i(5), i(6), i(7), b(3), b(4), b(5), b(6), b(7),
                                           b(8), s(0), s(1), i(8), i(9), i(10), b(9), i(11), b(10), i(12), b(11), b(12),
                                           b(13), s(2), s(3), i(13), i(14), i(15), b(14), i(16), b(15), i(17), b(16), b(17),
                                           i(18), i(19), i(20), i(21), i(22), i(23), i(24), flags, i(25)))
        unit.Close()
        ' The written form is the read one without the configured flag, with plain 16-bit dewpoint limits.
        Assert.Equal(Frame(&H2B, Bytes(Config.Substring(3).Replace("2D 00 05 2D 00 28", "FF FB FF D8"))), Sent()(2))
    End Sub

    <Fact>
    Public Sub DrivesTheOutputsAndResets()
        Dim unit As Driver = OpenF6000()
        Assert.True(unit.SetFan(True))
        Assert.True(unit.SetSolenoids(Driver.SOLENOIDS.SOL_OIL2_OFF, True))
        Assert.True(unit.SetRelay(False))
        Assert.True(unit.ResetF5E())
        unit.Close()
        ' SetSolenoids sends two data bytes here, 8 1, where the F4500 driver sends three.
        Assert.Equal({Frame(&H12, 1), Frame(&H13, 8, 1), Frame(&H14, 0), Frame(&H2A)}, Sent())
    End Sub

    <Fact>
    Public Sub WritesOnTheUnitsScreen()
        Dim unit As Driver = OpenF6000()
        Assert.True(unit.SetPCControl())
        Assert.True(unit.SetPCScreen())
        Assert.True(unit.SetPCText(6, "C"c, 240, 100, "OK"))
        Assert.True(unit.SendMacro(4))
        unit.Close()
        ' This is the same 47-byte text frame as on the F4500: 6, the character C, 240 as 00 F0,
        ' 100 as 00 64, then "OK" and 39 zeros, which leaves a 41-byte text field.
        Assert.Equal({Frame(3), Frame(4), Frame(5, New Byte() {6, &H43, 0, 240, 0, 100, &H4F, &H4B}.Concat(New Byte(38) {}).ToArray()), Frame(6, 4)}, Sent())
    End Sub

    <Fact>
    Public Sub ReadsTheStoredTests()
        ' Unlike the F4500 record, a test type byte, 02, follows the date. CO is 04 D2 = 1234 and
        ' reads as 123.4.
        Dim record As String = "0A 0B 1A 02 15 14 2D 01 90 00 D1 02 8A 02 BC 01 00 32 00 78 01 02 00 0C 01 5E 04 D2 00 07 04 01 09 03 42 61 79" & String.Concat(Enumerable.Repeat(" 00", 18))
        ' The coded string keeps all eight hex digits when none lead with zero: 6A 1B 2C 30 gives
        ' "6A1B2C30".
        Dim unit As Driver = OpenF6000("01 = 01 1E", "1A = 02", "1B 02 = 6A 1B 2C 30", "1C 01 = " & record, "1D = 00 00 " & String.Concat(Enumerable.Repeat("AA ", 1350)))
        unit.ReadFWVersion()
        Assert.Equal(2, unit.GetNumTestsStored())
        Assert.Equal("6A1B2C30", unit.GetTestDateTimeCodedString(2))
        Dim testDate As DateTime, testType, tube, spare2, spare3, spare4, spare5, standard As Integer
        Dim airTemp, ambTemp, dewpoint, oxygen, pressure, systemPressure, flow, co As Single
        Dim useSystemPressure, impactor, passed As Boolean, oilTime, water, co2 As UInt16, oil, airSource As Byte, location As String = Nothing
        Assert.True(unit.GetTestValues(1, testDate, testType, airTemp, ambTemp, dewpoint, oxygen, pressure, systemPressure, useSystemPressure, flow,
                                       oilTime, impactor, oil, water, co2, co, tube, spare2, spare3, spare4, spare5, airSource, passed, standard, location))
        Assert.Equal(New DateTime(2026, 11, 10), testDate)
        Assert.Equal({21.0F, 20.0F, -40.0F, 20.9F, 6.5F, 7.0F, 50.0F, 123.4F}, {airTemp, ambTemp, dewpoint, oxygen, pressure, systemPressure, flow, co})
        Assert.Equal(New UShort() {120, 12, 350}, {oilTime, water, co2})
        Assert.Equal({2, 7, 4, 1, 9}, {testType, tube, CInt(airSource), If(passed, 1, 0), standard})
        Assert.Equal({True, True}, {useSystemPressure, impactor})
        Assert.Equal("Bay", location)
        ' As on the F4500, the stream holds the two leading zeros plus the 1350 data bytes.
        Assert.Equal(1352L, unit.GetCertificateLogoAsStream().Length)
        unit.Close()
    End Sub

    <Fact>
    Public Sub UploadsACertificateLogo()
        Dim unit As Driver = OpenF6000()
        Assert.True(unit.LogoStartProgram())
        Assert.True(unit.LogoDoProgram(New Byte() {1, 2, 3}, 3))
        unit.Close()
        ' As on the F4500, the logo frame is a count byte plus a zero-padded 100-byte data field.
        Assert.Equal({Frame(&H1E), Frame(&H1F, New Byte() {3, 1, 2, 3}.Concat(New Byte(96) {}).ToArray())}, Sent())
    End Sub

    <Fact>
    Public Sub CalibratesTheRealTimeClock()
        Dim unit As Driver = OpenF6000()
        Assert.True(unit.RTCCCalOn())
        Assert.True(unit.RTCCCalSet(5))
        Assert.True(unit.RTCCCalOff())
        unit.Close()
        Assert.Equal({Frame(&H2E), Frame(&H30, 5), Frame(&H2F)}, Sent())
    End Sub

    <Fact>
    Public Sub ReportsAUnitThatGivesNoReply()
        ' The serial reply is one byte where two are needed. On failure GetDualCOCalibration sets
        ' gain to 0 and sensitivity to 1 rather than leaving them at 9, and GetCalDate returns
        ' DateTime.MinValue. Each of the three calls raises one error.
        Dim unit As Driver = OpenF6000("25 = 1A")
        Dim errors As New List(Of String)
        AddHandler unit.adviseDriverError, Sub(sender, message) errors.Add(message)
        Assert.Equal(0, unit.GetSerial())
        Dim gain As Integer = 9, sensitivity As Integer = 9
        Assert.False(unit.GetDualCOCalibration(gain, sensitivity))
        Assert.Equal({0, 1}, {gain, sensitivity})
        Assert.Equal(DateTime.MinValue, unit.GetCalDate())
        unit.Close()
        Assert.Equal(3, errors.Count)
        Assert.All(errors, Sub(message) Assert.Equal("USB comms error - invalid after repeated attempts", message))
    End Sub

    <Fact>
    Public Sub UploadsADisplayProgram()
        Dim unit As Driver = OpenF6000("02 = 04 00", "lcd 26")
        Dim program(299) As Byte
        ' The hardware version is read before the upload starts, and Skip(1) below passes over
        ' that read's frame.
        unit.ReadHWVersion()
        Assert.True(unit.LCDStartProgram())
        Assert.True(unit.LCDDoProgram(program, 300, 300))
        Assert.True(unit.LCDEndProgram())
        unit.Close()
        ' The 300 bytes go as two length-headed frames, FF and 2D (255 + 45 = 300), followed by a
        ' frame of 55 1B bytes.
        Assert.Equal({Frame(&H26), "11 FF", "11 2D", String.Join(" ", Enumerable.Repeat("1B", 55))}, Sent().Skip(1).Select(Function(m) If(m.StartsWith("11"), m.Substring(0, 5), m)))
    End Sub

    <Fact>
    Public Sub LCDEndProgramFailsWithNoUploadUnderWay()
        ' LCDEndProgram returns False when LCDStartProgram has not been called.
        Dim unit As Driver = OpenF6000("02 = 04 00", "lcd 26")
        unit.ReadHWVersion()
        Assert.False(unit.LCDEndProgram())
        unit.Close()
    End Sub

    <Fact>
    Public Sub UpgradesTheFirmwareOnPrompts()
        Dim unit As Driver = OpenF6000("loader 1B 1B 06 1B 1B 15 1B 1B 2B")
        ' The Intel HEX line is followed by four NUL bytes, 23 bytes in all.
        Dim record() As Byte = Text.Encoding.ASCII.GetBytes(":0300300002337A1E" & vbCrLf & New String(ChrW(0), 4))
        Assert.True(unit.EnterFWUpgradeMode(record.Length, 5000))
        ' A zero timeout makes ProgramBytes return False without ending the upgrade, and the same
        ' record then goes through with 2000 ms.
        Assert.False(unit.ProgramBytes(record, record.Length, 0))
        Assert.True(unit.ProgramBytes(record, record.Length, 2000))
        Assert.Equal(Driver.FW_LOAD_ERRORS.ERROR_OK, unit.CheckFWUpgradeResult(2000))
        unit.Close()
        Assert.False(unit.ProgramBytes(record, record.Length, 2000))
    End Sub

    <Fact>
    Public Sub FirmwareUpgradeFailsWhenTheStartIsNotAnsweredInTime()
        ' The loader replies are set up, but a 5 ms timeout makes EnterFWUpgradeMode return False.
        Dim unit As Driver = OpenF6000("loader 1B 1B 06 1B 02 15 1B 1B")
        Assert.False(unit.EnterFWUpgradeMode(100, 5))
        unit.Close()
    End Sub

    <Fact>
    Public Sub ReportsAFirmwareRecordWithABadChecksum()
        Dim unit As Driver = OpenF6000("loader 1B 1B 06 1B 02 15 1B 1B")
        ' Under Intel HEX rules the bytes 03 00 30 00 02 33 7A sum to 0xE2, whose two's complement
        ' is 0x1E, so a line ending in 1F carries a wrong checksum. ProgramBytes still returns
        ' True, and the fault shows only in CheckFWUpgradeResult.
        Dim record() As Byte = Text.Encoding.ASCII.GetBytes(":0300300002337A1F" & vbCrLf)
        Assert.True(unit.EnterFWUpgradeMode(record.Length, 5000))
        Assert.True(unit.ProgramBytes(record, record.Length, 2000))
        Assert.Equal(Driver.FW_LOAD_ERRORS.ERROR_CHECKSUM, unit.CheckFWUpgradeResult(2000))
        unit.Close()
    End Sub

    <Fact>
    Public Sub GetCO2CalRecordsFailsWhenTheUnitGivesNoReply()
        Dim unit As Driver = OpenF6000()
        ' found starts at -1 and stays -1, so this failed read leaves its count output as it was.
        Dim found As Integer = -1, dates(9) As Date, readings(9), calValues(9), testCounts(9) As Integer
        Assert.False(unit.GetCO2CalRecords(found, dates, readings, calValues, testCounts))
        Assert.Equal(-1, found)
        unit.Close()
    End Sub

    <Fact>
    Public Sub ReadsTheCO2CalRecordsWithTestCountsFromFirmware119()
        ' 01 14 gives 1 * 100 + 20 = 120, and the same 3F reply still yields the test counts 12
        ' and 3.
        Dim unit As Driver = OpenF6000("01 = 01 14", "3F = 02 03 05 1A 09 1E 00 01 92 01 90 0C 04 06 1A 0A 00 0F 01 8E 01 90 03" & String.Concat(Enumerable.Repeat(" 00", 88)))
        Assert.Equal(120, unit.ReadFWVersion())
        Dim found As Integer, dates(9) As Date, readings(9), calValues(9), testCounts(9) As Integer
        Assert.True(unit.GetCO2CalRecords(found, dates, readings, calValues, testCounts))
        Assert.Equal(New Date(2026, 6, 4, 10, 0, 15), dates(1))
        Assert.Equal({398, 400, 12, 3}, {readings(1), calValues(1), testCounts(0), testCounts(1)})
        unit.Close()
    End Sub

End Class
