Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

' Calbevio's jobs through the program's own classes as MainForm joins them.
Public Class CalbevioTests

    ''' <summary>
    ''' The units.txt beside the FTDI232 library is also where StandInUnit.Units looks when
    ''' FTDI232_UNITS is empty. Environment variables last for the whole process, so each test that
    ''' needs this file sets the variable again rather than relying on what an earlier test left.
    ''' StandInUnit caches units by full path, so tests that share this file also share unit state
    ''' such as queued bytes.
    ''' </summary>
    Private Shared ReadOnly DefaultUnits As String = Path.Combine(Path.GetDirectoryName(GetType(Seldevio.FTDI232.FTDI232Driver).Assembly.Location), "units.txt")

    ''' <summary>
    ''' Answers each message box the code under test shows, as a user closing it would.
    ''' </summary>
    Private Shared Function CloseMessageBoxes() As Timer
        ' A Windows Forms timer ticks only while a message loop runs. A modal message box runs its
        ' own loop, so Tick fires every 50 ms while the code under test is blocked in it. Enabled
        ' starts the timer at once, and the caller disposes it with Using to stop it.
        Dim closer As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    ' ToList copies the open forms first, because closing a form
                                    ' removes it from Application.OpenForms and the enumeration
                                    ' would otherwise change under it. Only forms whose runtime
                                    ' type name is exactly MessageBoxForm are closed, so the
                                    ' dialogs under test stay open.
                                    For Each shown As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If shown.GetType().Name = "MessageBoxForm" Then shown.Close()
                                    Next
                                End Sub
        Return closer
    End Function

    ''' <summary>
    ''' Reads a private instance field, such as a designer control, by name through reflection. If
    ''' the name is wrong, GetField returns Nothing and the call fails with a
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function Member(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>
    ''' Calls a non-public handler as if its event had fired, with sender Nothing and
    ''' EventArgs.Empty unless other arguments are given. Tests use this to drive timer ticks one at
    ''' a time instead of waiting for real timers. An exception inside the handler comes back
    ''' wrapped in a TargetInvocationException.
    ''' </summary>
    Private Shared Sub Handle(ByVal target As Object, ByVal name As String, Optional ByVal e As EventArgs = Nothing)
        target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {Nothing, If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>
    ''' A raw F4000 test file: its lines, the checksum over them, padding and a 1352-byte logo.
    ''' </summary>
    Private Shared Function RawF4000File(ByVal standard As Integer, ByVal oxygenTenths As Integer, ByVal co2 As Integer) As String
        ' There are 24 lines. Only the standard (index 5), the oxygen in tenths (index 13, padded
        ' to three digits, so 209 gives "209") and the CO2 (index 21, padded to five, so 350 gives
        ' "00350") vary between calls.
        Dim lines() As String = {"1", "10/11/26", "15/06/26", "04321", "1", standard.ToString(), "Yard", "650", "0700", "1", "050", "021", "020",
                                 oxygenTenths.ToString("000"), "-400", "0", "1", "Oil", "0120", "1", "00012", co2.ToString("00000"), "003", "1"}
        Dim sum As Integer = 0, position As Integer = 0
        ' The sum alternates sign by character position across the whole text, CR and LF included,
        ' so a line's signs depend on the length of everything before it. For example, "1", CR, LF
        ' at positions 0, 1, 2 contribute 49 - 13 + 10 = 46.
        For Each c As Char In String.Join(vbCrLf, lines) & vbCrLf
            sum += If(position Mod 2 = 0, AscW(c), -AscW(c))
            position += 1
        Next
        Dim fileName As String = Path.Combine(Folder, "raw" & standard & "-" & oxygenTenths & "-" & co2 & ".txt")
        ' And &HFF keeps the low eight bits even when the running sum is negative, so -3 becomes
        ' 253. The checksum is written in decimal, followed by a "0" line.
        File.WriteAllText(fileName, String.Join(vbCrLf, lines) & vbCrLf & (sum And &HFF) & vbCrLf & "0" & vbCrLf)
        ' Append mode writes after the text. New Byte(1351) has 1352 elements, because in Visual
        ' Basic the bound is the last index.
        Using logo As New FileStream(fileName, FileMode.Append)
            logo.Write(New Byte(1351) {}, 0, 1352)
        End Using
        Return fileName
    End Function

    Private Shared Function NewFolder(ByVal name As String) As String
        Dim path As String = IO.Path.Combine(Folder, name & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

    <Fact>
    Public Sub CalibratesTheCO2SensorOfAnF6000()
        Environment.SetEnvironmentVariable("FTDI232_UNITS", DefaultUnits)
        ' StandInUnit.Receive appends each message a unit receives to this file as one line: the
        ' serial, then the bytes in hex.
        Environment.SetEnvironmentVariable("FTDI232_LOG", Path.Combine(Folder, "co2cal.log"))
        Dim main As New MainForm()
        Using dialog As New CO2CalForm(main, main.F6000Driver), closer As Timer = CloseMessageBoxes()
            Handle(dialog, "tmrStartUpCheck_Tick")
            Handle(dialog, "tmrStartUpCheck_Tick")
            Handle(dialog, "tmrMain_Tick")
            Assert.Equal("400 ppm", CType(Member(dialog, "lblCO2Reading"), Label).Text)
            Assert.Equal("5.0 bar", CType(Member(dialog, "lblGasPressureValue"), Label).Text)
            CType(Member(dialog, "nudSampleConcentration"), NumericUpDown).Value = 400
            Handle(dialog, "btnGoStop_Click")
            For tick As Integer = 1 To 180
                Handle(dialog, "tmrMain_Tick")
            Next
            Handle(dialog, "CO2CalForm_FormClosing", New FormClosingEventArgs(CloseReason.UserClosing, False))
        End Using
        Assert.Equal("", main.F6000Driver.UsbSerialNumber)
        Dim messages() As String = Sent()
        Assert.Contains(Frame(&H34, 32, &H34, &H30, &H30), messages)
        ' The substring is the message's last byte, which for an ESC message is its checksum.
        ' EndsWith therefore requires "01 90 01 90" to be the last data bytes before that
        ' checksum, whatever the checksum is.
        Assert.Contains(messages, Function(m) m.StartsWith("1B 3E") AndAlso m.EndsWith("01 90 01 90 " & m.Substring(m.Length - 2)))
        ' Only the last, third-from-last and fourth-from-last messages are compared, so the
        ' second-from-last may hold anything.
        Assert.Equal({Frame(7, 0), Frame(4), Frame(&H2A)}, {messages(messages.Length - 4), messages(messages.Length - 3), messages(messages.Length - 1)})
    End Sub

    <Fact>
    Public Sub CO2CalibrationWaitsForAMeasuredRateAfterLongIdleGasFlow()
        Environment.SetEnvironmentVariable("FTDI232_UNITS", DefaultUnits)
        Environment.SetEnvironmentVariable("FTDI232_LOG", Path.Combine(Folder, "co2idle.log"))
        Dim main As New MainForm(), afterFirstTick() As String
        Using dialog As New CO2CalForm(main, main.F6000Driver), closer As Timer = CloseMessageBoxes()
            Handle(dialog, "tmrStartUpCheck_Tick")
            Handle(dialog, "tmrStartUpCheck_Tick")
            For tick As Integer = 1 To 181
                Handle(dialog, "tmrMain_Tick")
            Next
            CType(Member(dialog, "nudSampleConcentration"), NumericUpDown).Value = 400
            Handle(dialog, "btnGoStop_Click")
            Handle(dialog, "tmrMain_Tick")
            afterFirstTick = Sent()
            For tick As Integer = 1 To 59
                Handle(dialog, "tmrMain_Tick")
            Next
            Handle(dialog, "CO2CalForm_FormClosing", New FormClosingEventArgs(CloseReason.UserClosing, False))
        End Using
        Assert.DoesNotContain(Frame(&H34, 32, &H34, &H30, &H30), afterFirstTick)
        Assert.Contains(Frame(&H34, 32, &H34, &H30, &H30), Sent())
    End Sub

    <Fact>
    Public Sub CO2CalibrationStopsWhenNoTesterIsFound()
        Units(F4500Unit)
        Dim main As New MainForm()
        Using dialog As New CO2CalForm(main, main.F6000Driver)
            Handle(dialog, "tmrStartUpCheck_Tick")
            Assert.True(dialog.WasAborted)
            Assert.StartsWith("No tester attached.", CType(Member(dialog, "tbInstructions"), TextBox).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsTheTestsOfAnF6000()
        ' StandInUnit.ParseHex strips every space and tab before pairing digits, so the leading
        ' space of each repeated " 00" is harmless.
        Dim record As String = "0A 0B 1A 00 15 14 2D 01 90 00 D1 02 8A 02 BC 01 00 32 00 78 00 01 00 0C 01 7C 04 D2 00 00 00 01 01 05 42 61 79 20 32" & String.Concat(Enumerable.Repeat(" 00", 16))
        ' Each string is a units-file reply line. A unit first matches on the code plus payload
        ' ("1B 01"), then on the code alone, and answers ACK, the code, then the data.
        Units(F6000Unit, "01 = 01 1E", "02 = 04 00", "17 = 0F 06 1A", "25 = 1A 0A", "1A = 01", "1B 01 = 6A 1B 2C 30", "1C 01 = " & record,
              "1D = " & String.Concat(Enumerable.Repeat("AA ", 1352)))
        Dim main As New MainForm(), folder As String = NewFolder("f6000")
        Assert.Equal(1, main.DownloadTests(True, folder))
        ' The expected file name is the hex of the reply configured for "1B 01".
        Assert.True(main.OpenTestFile(Path.Combine(folder, "6A1B2C30.f6c"), False))
        Dim test As TestData = CType(main.Test, TestData)
        Assert.Equal({"Bay 2", "F6000", "EN12021:2014"}, {test.TestOperator, test.DeviceFileImportedFromType, test.CurrentStandard})
        Assert.Equal({123.4F, 6.5F, 20.9F, -40.0F}, {test.COReading, test.AirlinePressure, test.OxygenLevel, test.DewPoint})
        Assert.Equal(New UShort() {380, 6666}, {test.CO2Reading, test.SerialNumber})
        Assert.Equal(New Date(2026, 6, 15), test.CalibrationDate)
        Assert.Equal("", main.F6000Driver.UsbSerialNumber)
    End Sub

    <Fact>
    Public Sub DownloadsTheTestsOfAnF4500()
        Environment.SetEnvironmentVariable("FTDI232_UNITS", DefaultUnits)
        Dim main As New MainForm(), folder As String = NewFolder("f4500")
        Assert.Equal(2, main.DownloadTests(False, folder))
        Assert.Equal("2 of 2 tests saved in " & folder, main.Status.Text)
        Assert.True(main.OpenTestFile(Path.Combine(folder, "5F3A2C20.f5c"), False))
        Dim test As TestData = CType(main.Test, TestData)
        Assert.Equal({"Dive shop", "F4501"}, {test.TestOperator, test.DeviceFileImportedFromType})
        Assert.Equal(New UShort() {420, 12345}, {test.CO2Reading, test.SerialNumber})
        Assert.Equal(2.0F, test.COReading)
        Assert.Equal(New Date(2026, 11, 12), test.TestDate)
    End Sub

    <Fact>
    Public Sub DownloadSaysWhenNoTesterIsFound()
        Units(F6000Unit)
        Dim main As New MainForm()
        Assert.Equal(0, main.DownloadTests(False, Folder))
        Assert.Equal("No tester found", main.Status.Text)
    End Sub

    <Fact>
    Public Sub OpensATestFileAndShowsItsCertificateValues()
        Environment.SetEnvironmentVariable("FTDI232_UNITS", DefaultUnits)
        Dim main As New MainForm(), folder As String = NewFolder("open")
        main.DownloadTests(True, folder)
        Dim fileName As String = Path.Combine(folder, "6A1B2C30.f6c")
        Assert.True(main.OpenTestFile(fileName, False))
        Dim test As TestData = CType(main.Test, TestData)
        Assert.Equal({"Pass", "Pass", "500ppm (500ml per m3) max", "20 - 22% by volume", "Must be at least 5°C below ambient"},
                     {test.CalibrationPassFailString, test.OxygenStandardPassFail, test.CO2Notes, test.OxygenNotes, test.DewPointNotes})
        Assert.Equal(New Size(240, 45), test.Logo.Size)
        Assert.Equal({Color.FromArgb(255, 255, 255), Color.FromArgb(0, 0, 0)}, {test.Logo.GetPixel(0, 10), test.Logo.GetPixel(1, 10)})

        Dim lines() As String = File.ReadAllLines(fileName)
        lines(21) = "00999"
        Dim changed As String = Path.Combine(folder, "changed.f6c")
        File.WriteAllLines(changed, lines)
        Assert.False(main.OpenTestFile(changed, False))
        Assert.Equal("Invalid file detected: the file has been changed", main.Status.Text)
        lines(1) = "99/99/99"
        File.WriteAllLines(changed, lines)
        Assert.False(main.OpenTestFile(changed, False))
        Assert.Equal("Error reading the file", main.Status.Text)
        main.Diagnostics.Checked = True
        ' With Diagnostics checked, a message box would block OpenTestFile, so the closer answers
        ' it.
        Using closer As Timer = CloseMessageBoxes()
            Assert.False(main.OpenTestFile(changed, False))
        End Using
        Assert.Equal("problem with test date", main.Status.Text)
    End Sub

    <Fact>
    Public Sub ImportsARawF4000FileAndSavesItProcessed()
        Dim main As New MainForm(), folder As String = NewFolder("f4000")
        ' With oxygen 209 and CO2 350, the assertions below expect OxygenLevel 20.9 and CO2Reading
        ' 350.
        Dim raw As String = RawF4000File(0, 209, 350)
        Assert.True(main.OpenTestFile(raw, True))
        Assert.True(main.SaveTest(folder))
        Assert.True(main.OpenTestFile(Path.Combine(folder, Path.GetFileNameWithoutExtension(raw) & ".f4c"), False))
        Dim test As TestData = CType(main.Test, TestData)
        Assert.Equal({"Yard", "F4001", "Pass"}, {test.TestOperator, test.DeviceFileImportedFromType, test.OilMistPassFailString})
        Assert.Equal({6.5F, 7.0F, 20.9F, -40.0F, 3.0F}, {test.AirlinePressure, test.SystemPressure, test.OxygenLevel, test.DewPoint, test.COReading})
        Assert.Equal(New UShort() {350, 12, 4321}, {test.CO2Reading, test.WaterReading, test.SerialNumber})
    End Sub

    <Fact>
    Public Sub SavesTheCertificateDetailsAskingBeforeOverwriting()
        Environment.SetEnvironmentVariable("FTDI232_UNITS", DefaultUnits)
        Dim main As New MainForm(), folder As String = NewFolder("details"), edited As String = NewFolder("edited")
        main.DownloadTests(True, folder)
        Assert.True(main.OpenTestFile(Path.Combine(folder, "6A1B2D40.f6c"), False))
        ' Values are set through property descriptors, the path a property grid uses, rather than
        ' through TestData's members directly.
        Dim details As PropertyDescriptorCollection = TypeDescriptor.GetProperties(main.Test)
        details("TestLocation").SetValue(main.Test, "Bay 9")
        details("CustomerName").SetValue(main.Test, "Harbour Divers")
        details("CustomerAddress").SetValue(main.Test, "1 Quay Street, Portsmouth")
        details("NextTestDate").SetValue(main.Test, New Date(2027, 3, 1))
        details("UseElapsedHours").SetValue(main.Test, True)
        details("ElapsedHours").SetValue(main.Test, 120)
        details("CompressorHours").SetValue(main.Test, 3400)
        Assert.True(main.SaveTest(edited))
        Using closer As Timer = CloseMessageBoxes()
            ' Saving again into the same folder raises a question. Closing it counts as declining,
            ' so SaveTest returns False and the first save stands.
            Assert.False(main.SaveTest(edited))
        End Using
        Assert.True(main.OpenTestFile(Path.Combine(edited, "6A1B2D40.f6c"), False))
        Dim test As TestData = CType(main.Test, TestData)
        ' TestOperator was not edited, so it keeps the value from the downloaded file.
        Assert.Equal({"Bay 9", "Harbour Divers", "1 Quay Street, Portsmouth", "Compressor room"}, {test.TestLocation, test.CustomerName, test.CustomerAddress, test.TestOperator})
        Assert.Equal(New Date(2027, 3, 1), test.NextTestDate)
        Assert.Equal({1, 120, 3400}, {If(test.UseElapsedHours, 1, 0), test.ElapsedHours, test.CompressorHours})
    End Sub

    <Fact>
    Public Sub ShowsTemperaturesAndPressuresInTheChosenUnits()
        Dim main As New MainForm()
        Assert.True(main.OpenTestFile(RawF4000File(0, 209, 350), True))
        Dim test As TestData = CType(main.Test, TestData)
        Assert.Equal({"21°C", "20°C", "-40.0°C", "6.5 Bar", "7.0 Bar"}, {test.AirlineTemperatureString, test.AmbientTemperatureString, test.DewpointString, test.AirlinePressureString, test.SystemPressureString})
        ' The same TestData object reports in the new units without reopening the file. For
        ' example, 21°C times 9/5 plus 32 is 69.8, shown as 70°F; -40 is the same in both scales;
        ' 6.5 bar times about 14.504 is 94.3, shown as 94 Psi, and 7.0 bar gives 101.5, shown as
        ' 102.
        main.TemperatureInCelsius = False
        main.PressureInBar = False
        Assert.Equal({"70°F", "68°F", "-40.0°F", "94 Psi", "102 Psi"}, {test.AirlineTemperatureString, test.AmbientTemperatureString, test.DewpointString, test.AirlinePressureString, test.SystemPressureString})
    End Sub

    <Fact>
    Public Sub PassOrFailFollowsTheStandard()
        Dim main As New MainForm()
        main.OpenTestFile(RawF4000File(0, 196, 600), True)
        Dim test As TestData = CType(main.Test, TestData)
        Assert.Equal({"Fail", "Fail", "BS EN12021"}, {test.OxygenStandardPassFail, test.CO2StandardPassFail, test.CurrentStandard})
        main.OpenTestFile(RawF4000File(2, 196, 600), True)
        test = CType(main.Test, TestData)
        Assert.Equal({"Pass", "Pass", "1000ppm (1000ml per m3) max"}, {test.OxygenStandardPassFail, test.CO2StandardPassFail, test.CO2Notes})
        ' Standard 9 gives "--" for the oxygen note and no CO2 note.
        main.OpenTestFile(RawF4000File(9, 209, 350), True)
        test = CType(main.Test, TestData)
        Assert.Equal({"--", "EU Pharmacopoeia - CO2", ""}, {test.OxygenNotes, test.CurrentStandard, test.CO2Notes})
    End Sub

End Class
