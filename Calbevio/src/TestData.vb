Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic

''' <summary>
''' TestData is a Structure, so assigning it or passing it ByVal copies every field, and Create,
''' Load and Save change only the copy they are called on. A TestData made without the
''' three-argument constructor keeps the type defaults (zero, False, Nothing), so strings such as
''' the file version and operator start as Nothing. For device data the order is: construct with
''' both drivers, call Create, call Load in raw mode, then Save. A saved file can later be read back
''' by Load in processed mode.
''' </summary>
Public Structure TestData

    'This structure is used for recording the test data
    Public Sub New(ByVal MainParentForm As Object, ByVal TheF6000Driver As Seldevio.Calbevio.F5E.Driver, ByVal TheF4500Driver As Seldevio.Calbevio.F4500.Driver)
        ' Only Create and the two raw branches of Load use the drivers. Load's file branch and
        ' Save never touch them, so a file can be loaded and re-saved with no device attached.
        ltd6000Driver = TheF6000Driver
        ltd4500Driver = TheF4500Driver
        ' ltdParentForm is stored as Object and cast to MainForm only in the temperature and
        ' pressure string properties. Passing any other type makes those casts throw
        ' InvalidCastException, and passing Nothing makes the member access after the cast fail.
        ltdParentForm = MainParentForm

        'By default we are using F4000 protocol
        m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4000

        'Dont show any extra F4500 tubes
        m_F4000DeviceType = ENUM_F4000_DEVICE_TYPE.Unused
        ' Unused (100) matches no real model case in DeviceFileImportedFromType, which therefore
        ' returns an empty string until Create or Load assigns a model.
        m_F4500DeviceType = ENUM_F4500_DEVICE_TYPE.Unused
        m_F6000DeviceType = ENUM_F6000_DEVICE_TYPE.Unused

        m_SelectedStandard = SelectedStandard.BSEN12021
        m_Version = 0
        m_TypeOfTest = TestType.TEST_TYPE_NORMAL
        ' All three dates start at the current moment. Load replaces the test and calibration
        ' dates. Raw loads set the next-test date to Nothing, which for a Date is Date.MinValue
        ' rather than a null.
        m_TestTime = DateTime.Now
        m_NextTestDate = DateTime.Now
        m_TestCalDate = DateTime.Now
        m_CalibrationSerialNumber = 0
        m_TestOperatorString = "??"
        m_AirlinePressure = 0
        m_SystemPressure = 0
        m_UseSystemPressure = False
        m_PressurePassFail = 0
        m_FlowRate = 0
        m_FlowRatePassFail = 0
        m_AirlineTemp = 0
        m_AmbientTemp = 0
        m_OxygenLevel = 0
        m_DewPoint = 0
        m_AirlineType = 0
        m_AirlineWaterRange = 0
        m_OilName = "??"
        m_OilTime = 0
        m_OilMistSeverity = 0
        m_WaterReading = 0
        m_COReading = 0
        m_CO2Reading = 0
        m_NOXReading = 0
        m_SO2Reading = 0
        m_PolyPass = False
        m_H2SReading = 0
        m_TestTypeReading = 0
        m_CalibrationPassFail = False
        m_ChecksumLastRead = 0
        m_ChecksumCurrent = 0
        ' The logo stays Nothing until Create or Load calls ImageFromStream, so Logo can return
        ' Nothing on an instance used only for saving.
        m_ImportedFileLogo = Nothing
        m_ImportedFileErrorString = ""
        ' m_LogoData is filled only by ImageFromStream, and it is the byte block Save appends
        ' after the text lines.
        m_LogoData = Nothing
        m_F4500ExtraLocation = ""
        m_F4500Name = ""
        m_F4500Address = ""
        m_UseElapsedHours = False
        m_ElapsedHours = 0
        m_CompressorHours = 0
        ' Save writes this as the file's first line, and it prefixes the text for
        ' m_ChecksumCurrent. "02" parses to 2 on Load, the only version whose elapsed-hours lines
        ' Load reads back, so re-saved files keep those values.
        m_File_Version_String = "02"
    End Sub

    ''' <summary>
    ''' Create reads the connected device's identity: calibration date, serial number, model and
    ''' certificate logo. The raw branches of Load hash m_TestCalDate, m_CalibrationSerialNumber and
    ''' the model field without fetching them again, so Create must run first with the matching
    ''' device flag. Otherwise the checksum and the saved file carry constructor defaults. f4500
    ''' False always selects the F6000 driver; there is no F4000 path here.
    ''' </summary>
    Public Sub Create(ByVal f4500 As Boolean)
        Dim internalLogoStream As System.IO.Stream = Nothing
        If f4500 Then
            'On F4500 - read data tables to find date of last calibration, and serial number
            m_TestCalDate = ltd4500Driver.GetCalDate()
            ' CUShort limits the driver's serial to 0–65535. The same UInt16 appears with five
            ' digits in the hash text and the file, e.g. 1234 becomes "01234".
            m_CalibrationSerialNumber = CUShort(ltd4500Driver.GetSerial())
            m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500
            ' The model number is cast to the enum without a range check. A number with no named
            ' member is still stored, and DeviceFileImportedFromType then returns "".
            m_F4500DeviceType = CType(ltd4500Driver.ReadModelNumber(), ENUM_F4500_DEVICE_TYPE)
            m_F6000DeviceType = ENUM_F6000_DEVICE_TYPE.Unused
            ' ImageFromStream turns this stream into m_ImportedFileLogo and keeps its last 1352
            ' bytes in m_LogoData for Save. Its BinaryReader closes the stream when it finishes,
            ' so the driver's stream cannot be reused afterwards.
            internalLogoStream = ltd4500Driver.GetCertificateLogoAsStream()
        Else
            'On F6000 - read data tables to find date of last calibration, and serial number
            m_TestCalDate = ltd6000Driver.GetCalDate()
            m_CalibrationSerialNumber = CUShort(ltd6000Driver.GetSerial())
            m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F6000
            m_F6000DeviceType = ENUM_F6000_DEVICE_TYPE.F6000
            m_F4500DeviceType = ENUM_F4500_DEVICE_TYPE.Unused
            ' Same flow as the F4500 branch. The F6000 subtype is fixed to its only named member
            ' and the F4500 subtype is reset, so the F4500-only display properties stay False.
            internalLogoStream = ltd6000Driver.GetCertificateLogoAsStream()
        End If

        'create the bitmap logo/image
        m_ImportedFileLogo = ImageFromStream(internalLogoStream)
    End Sub

    'raw file import from the device, or processed file import
    Public Function Load(ByVal fileName As String, ByVal rawFile As Boolean, ByVal diagnostics As Boolean, ByVal f6000 As Boolean, ByVal f4500 As Boolean, ByVal testNumber As Integer) As Boolean

        'If a processed file - then returns false on error - in which case it may be invalid

        Dim success As Boolean = True
        ' fileStream is declared outside the Try so the Finally block can close it after a failure
        ' at any step. It stays Nothing in both driver branches and when File.Open itself fails.
        Dim fileStream As System.IO.Stream = Nothing
        Dim reader As System.IO.TextReader
        Dim readFromFileString As String
        ' fileHashString collects, each followed by CrLf, exactly the lines from test date to
        ' calibration pass/fail. The version line is prefixed separately when the checksum is
        ' calculated. The stored hash line and the processed-file lines that follow it are never
        ' added, so they do not affect the checksum.
        Dim fileHashString As String = ""
        Dim versionString As String = ""
        Dim oilPassFailValue, useSystemPressureValue As UInt16
        ' Holds the checksum stored in the file. The line is written as three digits and parsed
        ' with Byte.Parse, so it ranges 0–255 and any text outside that range throws into the
        ' Catch.
        Dim readFromFileHash As Byte
        ' testPoint counts completed steps of the file branch, and the Catch turns its value into
        ' a diagnostic label. Any step added to the parse needs its increment and a matching Case
        ' kept in line with the labels.
        Dim testPoint As Integer = 0

        ' The fixed en-GB provider makes ParseExact independent of the user's culture. Each date
        ' line has its - and . replaced by / first, so "05.03.21" becomes "05/03/21", which is 5
        ' March; the culture's calendar resolves the two-digit year. Single.Parse below uses the
        ' current culture, but every numeric line Save writes is a whole number, so no decimal
        ' separator is involved.
        Dim provider As System.IFormatProvider = New System.Globalization.CultureInfo("en-GB", True)

        ' Set from the driver call or from the oil-name line. Only its effect on m_OilName and the
        ' test type matters.
        Dim impactorUsed As Boolean = False
        Dim spareValue1 As Integer = 0
        Dim spareValue2 As Integer = 0
        Dim spareValue3 As Integer = 0
        Dim spareValue4 As Integer = 0
        Dim selectedStandardValue As Integer = 0
        Dim scaledValue As Single
        Dim scaledShort As UInt16

        'F4500/F6000 files may have a null character in the oil time line
        Dim fileHasNullBug As Boolean = False

        ' Receives the F6000 driver's test type as an Integer before it is cast to TestType. The
        ' F4500 driver call does not return one.
        Dim testTypeValue As Integer = 0

        ' Reset before any branch so an F4000 model from an earlier Load on this instance is not
        ' reported after an F4500 or F6000 load. Only the file branch with neither device flag
        ' sets it again.
        m_F4000DeviceType = ENUM_F4000_DEVICE_TYPE.Unused

        Dim valueString As String
        Dim signedValue As Short

        ' Branch choice: raw with f6000 reads test testNumber from the F6000 driver, and raw with
        ' f4500 reads it from the F4500 driver. Every other combination parses fileName, including
        ' raw files with neither flag. f6000 wins when both flags are set. fileName is ignored in
        ' the driver branches, and testNumber in the file branch.
        If rawFile AndAlso f6000 = True Then
            ' The driver call is not inside a Try, so an exception from it reaches the caller and
            ' m_ImportedFileErrorString is not set. The calibration date, serial and model are not
            ' among the values passed, so this branch depends on Create having set them.
            ltd6000Driver.GetTestValues(testNumber, m_TestTime, testTypeValue, m_AirlineTemp, m_AmbientTemp, m_DewPoint, m_OxygenLevel, m_AirlinePressure, m_SystemPressure, m_UseSystemPressure, m_FlowRate, m_OilTime, impactorUsed, m_OilMistSeverity, m_WaterReading, m_CO2Reading, m_COReading, m_TestTypeReading, spareValue1, spareValue2, spareValue3, spareValue4, m_AirlineType, m_CalibrationPassFail, selectedStandardValue, m_TestOperatorString)
            ' Device data always gets water range 1. It is hashed and saved as "1", which makes
            ' WaterPassFailString and WaterNotes treat airline type 0 under AS1715 or AS2299 as
            ' ungraded.
            m_AirlineWaterRange = 1
            ' Both integers are cast without range checks, e.g. 13 becomes NL_REGEL. A number with
            ' no named member gives UnknownStandard in CurrentStandard and no standard line in the
            ' hash chain below.
            m_SelectedStandard = CType(selectedStandardValue, SelectedStandard)
            m_TypeOfTest = CType(testTypeValue, TestType)

            ' The oil name carries the test type as text. Load's file branch maps these same
            ' literals back to TestType, so both places must spell them identically. A test type
            ' outside the four cases leaves m_OilName as it was before the call.
            If impactorUsed Then
                m_OilName = "Impactor"
            Else
                Select Case m_TypeOfTest
                    Case TestType.TEST_TYPE_NORMAL
                        m_OilName = "Oil"
                    Case TestType.TEST_TYPE_NOX
                        m_OilName = "NOx"
                    Case TestType.TEST_TYPE_POLY
                        m_OilName = "Poly"
                    Case TestType.TEST_TYPE_SO2
                        m_OilName = "SO2"
                End Select
            End If

            'Raw F6000 data
            fileHashString = ""

            ' In a custom date format "/" becomes the current culture's date separator, so - and .
            ' are turned back into /. This makes the hashed text identical to what Save writes and
            ' Load parses, e.g. "05.03.21" becomes "05/03/21".
            readFromFileString = m_TestTime.ToString("dd/MM/yy")
            readFromFileString = readFromFileString.Replace("-", "/")
            readFromFileString = readFromFileString.Replace(".", "/")
            fileHashString &= readFromFileString & vbCrLf

            readFromFileString = m_TestCalDate.ToString("dd/MM/yy")
            readFromFileString = readFromFileString.Replace("-", "/")
            readFromFileString = readFromFileString.Replace(".", "/")
            fileHashString &= readFromFileString & vbCrLf

            ' Five digits to match the serial line Save writes, so the hash computed here equals
            ' the hash a later Load recomputes from the saved file.
            fileHashString &= m_CalibrationSerialNumber.ToString("00000") & vbCrLf

            ' CByte of the subtype writes its enum value. The F6000 member is 4, so the line is
            ' "4", the same text Save writes on the device-type line.
            fileHashString &= CByte(m_F6000DeviceType).ToString("0") & vbCrLf

            ' The branch sets the device kind itself, so the F4500-only display properties return
            ' False after this load even if an earlier load on the same instance was F4500.
            m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F6000

            'Setting the test operating standard
            If m_SelectedStandard = SelectedStandard.BSEN12021 Then
                ' Each standard in this chain writes its own enum value as text, e.g. NL_REGEL
                ' gives "13". These are the digits Save writes, and they keep the two hash strings
                ' identical.
                readFromFileString = "0"
            ElseIf m_SelectedStandard = SelectedStandard.EN12021 Then
                readFromFileString = "1"
            ElseIf m_SelectedStandard = SelectedStandard.American Then
                readFromFileString = "2"
            ElseIf m_SelectedStandard = SelectedStandard.Canadian Then
                readFromFileString = "3"
            ElseIf m_SelectedStandard = SelectedStandard.AS1715 Then
                readFromFileString = "4"
            ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                readFromFileString = "5"
            ElseIf m_SelectedStandard = SelectedStandard.EN12021_NOAMB Then
                readFromFileString = "12"
            ElseIf m_SelectedStandard = SelectedStandard.NL_REGEL Then
                readFromFileString = "13"
            End If
            ' The standard line follows the device-type line and precedes the operator line, the
            ' same order Save writes and the file branch reads.
            fileHashString &= readFromFileString & vbCrLf

            'Note do not do toupper() as will reduce entropy
            fileHashString &= m_TestOperatorString & vbCrLf

            ' Airline pressure is hashed in hundredths: 7.1 bar becomes 710 and "710". Converting
            ' the Single to Decimal rounds it to about seven significant digits before the
            ' multiply, so truncation does not lose a unit when the binary value sits just below
            ' the intended hundredth. The file branch divides by 100 to reverse this.
            scaledValue = CSng(CDec(m_AirlinePressure) * 100D)
            scaledShort = CUShort(Fix(scaledValue))
            fileHashString &= scaledShort.ToString("000") & vbCrLf

            scaledValue = CSng(CDec(m_SystemPressure) * 100D)
            scaledShort = CUShort(Fix(scaledValue))
            ' System pressure uses four digits minimum, so 5.0 bar gives "0500" and 12.5 bar gives
            ' "1250". Every format here sets only a minimum width, and larger values simply print
            ' more digits.
            fileHashString &= scaledShort.ToString("0000") & vbCrLf

            If m_UseSystemPressure = True Then readFromFileString = "1" Else readFromFileString = "0"
            fileHashString &= readFromFileString & vbCrLf

            ' Flow and both temperatures are truncated toward zero to whole units, e.g. 21.7
            ' becomes "021". The stored Single keeps its fraction, but Save truncates the same
            ' way, so the saved line matches the hashed one.
            fileHashString &= CUShort(Fix(m_FlowRate)).ToString("000") & vbCrLf
            fileHashString &= CUShort(Fix(m_AirlineTemp)).ToString("000") & vbCrLf
            fileHashString &= CUShort(Fix(m_AmbientTemp)).ToString("000") & vbCrLf

            ' Oxygen is hashed in tenths: 20.9 becomes 209 and "209". The file branch divides by
            ' 10 on reading.
            scaledValue = CSng(CDec(m_OxygenLevel) * 10D)
            scaledShort = CUShort(Fix(scaledValue))
            valueString = scaledShort.ToString("000")
            fileHashString &= valueString & vbCrLf

            scaledValue = CSng(CDec(m_DewPoint) * 10D)
            ' Dew point is hashed in tenths as a signed Short, since it can be below zero, unlike
            ' the unsigned fields above.
            signedValue = CShort(Fix(scaledValue))
            valueString = signedValue.ToString("000")
            ' Padding positive values with one more "0" gives both signs four characters: -2.5
            ' becomes -25 and "-025", while 3.0 becomes 30, "030" and then "0030". Single.Parse
            ' reads either form back and the file branch divides by 10.
            If Not valueString.StartsWith("-") Then
                valueString = "0" & valueString
            End If
            fileHashString &= valueString & vbCrLf

            ' Airline type is written with at least one digit, and water range as plain integer
            ' text. Save writes the same text for both.
            fileHashString &= m_AirlineType.ToString("0") & vbCrLf
            fileHashString &= m_AirlineWaterRange.ToString() & vbCrLf
            fileHashString &= m_OilName & vbCrLf
            ' Oil time is written with four digits minimum, e.g. 12 becomes "0012".
            fileHashString &= m_OilTime.ToString("0000") & vbCrLf
            ' For F6000 this one line holds the oil mist severity for normal tests and
            ' m_TestTypeReading for NOx, SO2 or poly tests. The file branch routes the number back
            ' using the test type it has just decoded from the oil name.
            If m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then
                fileHashString &= m_OilMistSeverity.ToString("00000") & vbCrLf
            Else
                'representing NOx or SO2 reading here
                fileHashString &= m_TestTypeReading.ToString("00000") & vbCrLf
            End If
            fileHashString &= m_WaterReading.ToString("00000") & vbCrLf
            fileHashString &= m_CO2Reading.ToString("00000") & vbCrLf

            ' F6000 CO is stored in tenths: 3.5 ppm becomes 35 and "00035". The file branch
            ' divides by 10 only when f6000 is set, so the flag must match the device that
            ' produced the file.
            scaledValue = CSng(CDec(m_COReading) * 10D)
            scaledShort = CUShort(Fix(scaledValue))
            valueString = scaledShort.ToString("00000")
            fileHashString &= valueString & vbCrLf

            If m_CalibrationPassFail = True Then readFromFileString = "1" Else readFromFileString = "0"
            fileHashString &= readFromFileString & vbCrLf

            ' This checksum covers the current file version string plus the hash text. It is the
            ' value Save writes on the hash line. m_ChecksumLastRead is not set in the driver
            ' branches.
            m_ChecksumCurrent = CalculateCheckSum(m_File_Version_String & vbCrLf & fileHashString)

            ' The processed-file fields are cleared so a device import never carries customer
            ' details, pass/fail flags or hours left from an earlier Load of a file on this
            ' instance.
            m_F4500ExtraLocation = ""
            m_F4500Name = ""
            m_F4500Address = ""
            m_FlowRatePassFail = 0
            m_PressurePassFail = 0
            ' Nothing for a Date is Date.MinValue. Save still formats it as a date line, so a raw
            ' import saved without setting NextTestDate records that minimum date.
            m_NextTestDate = Nothing
            m_UseElapsedHours = False
            m_CompressorHours = 0
            m_ElapsedHours = 0

        ElseIf rawFile AndAlso f4500 = True Then

            ' The F4500 driver fills NOx, SO2, H2S and the poly pass flag. It does not return a
            ' test type, so m_TypeOfTest is not assigned in this branch and keeps its earlier
            ' value, which the constructor sets to TEST_TYPE_NORMAL.
            ltd4500Driver.GetTestValues(testNumber, m_TestTime, m_AirlineTemp, m_AmbientTemp, m_DewPoint, m_OxygenLevel, m_AirlinePressure, m_SystemPressure, m_UseSystemPressure, m_FlowRate, m_OilTime, impactorUsed, m_OilMistSeverity, m_WaterReading, m_CO2Reading, m_COReading, m_NOXReading, m_SO2Reading, m_H2SReading, m_PolyPass, m_AirlineType, m_CalibrationPassFail, selectedStandardValue, m_TestOperatorString)
            ' Water range is forced to 1 here too, as in the F6000 branch.
            m_AirlineWaterRange = 1
            m_SelectedStandard = CType(selectedStandardValue, SelectedStandard)

            If impactorUsed Then
                m_OilName = "Impactor"
            Else
                ' F4500 device data is always named Oil or Impactor. Its NOx, SO2 and poly results
                ' travel in their own lines rather than through the oil name.
                m_OilName = "Oil"
            End If

            'Raw F4500 data
            fileHashString = ""

            readFromFileString = m_TestTime.ToString("dd/MM/yy")
            readFromFileString = readFromFileString.Replace("-", "/")
            readFromFileString = readFromFileString.Replace(".", "/")
            fileHashString &= readFromFileString & vbCrLf

            readFromFileString = m_TestCalDate.ToString("dd/MM/yy")
            readFromFileString = readFromFileString.Replace("-", "/")
            readFromFileString = readFromFileString.Replace(".", "/")
            fileHashString &= readFromFileString & vbCrLf

            fileHashString &= m_CalibrationSerialNumber.ToString("00000") & vbCrLf
            ' The F4500 model number is written as its enum value with at least one digit,
            ' matching Save's device-type line for f4500.
            fileHashString &= CByte(m_F4500DeviceType).ToString("0") & vbCrLf

            ' Fixing the kind to F4500 is what enables ShowNOX, ShowSO2, ShowPoly, ShowH2S and
            ' ShowingF4500ExtraTubes for this data.
            m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500

            'Setting the test operating standard
            If m_SelectedStandard = SelectedStandard.BSEN12021 Then
                ' The F4500 chain covers every SelectedStandard member except NL_REGEL, each
                ' written as its enum value to match Save.
                readFromFileString = "0"
            ElseIf m_SelectedStandard = SelectedStandard.EN12021 Then
                readFromFileString = "1"
            ElseIf m_SelectedStandard = SelectedStandard.American Then
                readFromFileString = "2"
            ElseIf m_SelectedStandard = SelectedStandard.Canadian Then
                readFromFileString = "3"
            ElseIf m_SelectedStandard = SelectedStandard.AS1715 Then
                readFromFileString = "4"
            ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                readFromFileString = "5"
            ElseIf m_SelectedStandard = SelectedStandard.HTM02_MEDI Then
                readFromFileString = "6"
            ElseIf m_SelectedStandard = SelectedStandard.HTM02_DENT Then
                readFromFileString = "7"
            ElseIf m_SelectedStandard = SelectedStandard.EU_PH_AIR Then
                readFromFileString = "8"
            ElseIf m_SelectedStandard = SelectedStandard.EU_PH_CO2 Then
                readFromFileString = "9"
            ElseIf m_SelectedStandard = SelectedStandard.EU_PH_N2 Then
                readFromFileString = "10"
            ElseIf m_SelectedStandard = SelectedStandard.EU_PH_N2O Then
                readFromFileString = "11"
            ElseIf m_SelectedStandard = SelectedStandard.EN12021_NOAMB Then
                readFromFileString = "12"
            ElseIf m_SelectedStandard = SelectedStandard.EU_PH_AIR_HW Then
                readFromFileString = "14"
            End If
            fileHashString &= readFromFileString & vbCrLf

            ' The operator is hashed exactly as given, with case preserved, as the existing note
            ' on the F6000 branch requires.
            fileHashString &= m_TestOperatorString & vbCrLf

            scaledValue = CSng(CDec(m_AirlinePressure) * 100D)
            scaledShort = CUShort(Fix(scaledValue))
            fileHashString &= scaledShort.ToString("000") & vbCrLf

            scaledValue = CSng(CDec(m_SystemPressure) * 100D)
            scaledShort = CUShort(Fix(scaledValue))
            fileHashString &= scaledShort.ToString("0000") & vbCrLf

            If m_UseSystemPressure = True Then readFromFileString = "1" Else readFromFileString = "0"
            fileHashString &= readFromFileString & vbCrLf

            fileHashString &= CUShort(Fix(m_FlowRate)).ToString("000") & vbCrLf
            fileHashString &= CUShort(Fix(m_AirlineTemp)).ToString("000") & vbCrLf
            fileHashString &= CUShort(Fix(m_AmbientTemp)).ToString("000") & vbCrLf

            scaledValue = CSng(CDec(m_OxygenLevel) * 10D)
            scaledShort = CUShort(Fix(scaledValue))
            valueString = scaledShort.ToString("000")
            fileHashString &= valueString & vbCrLf

            scaledValue = CSng(CDec(m_DewPoint) * 10D)
            signedValue = CShort(Fix(scaledValue))
            valueString = signedValue.ToString("000")
            If Not valueString.StartsWith("-") Then
                valueString = "0" & valueString
            End If
            fileHashString &= valueString & vbCrLf

            fileHashString &= m_AirlineType.ToString("0") & vbCrLf
            fileHashString &= m_AirlineWaterRange.ToString() & vbCrLf
            fileHashString &= m_OilName & vbCrLf
            fileHashString &= m_OilTime.ToString("0000") & vbCrLf

            ' F4500 always hashes the severity, whatever the test type. Save writes the severity
            ' line the same way for normal tests, which is the only type this branch can leave in
            ' place when starting from the defaults.
            fileHashString &= m_OilMistSeverity.ToString("00000") & vbCrLf
            fileHashString &= m_WaterReading.ToString("00000") & vbCrLf
            fileHashString &= m_CO2Reading.ToString("00000") & vbCrLf
            fileHashString &= m_COReading.ToString("00000") & vbCrLf
            ' NOx, SO2, the poly flag and H2S follow CO in this order. Save writes them in the
            ' same order for f4500, and the file branch reads them in that order.
            fileHashString &= m_NOXReading.ToString("00000") & vbCrLf
            fileHashString &= m_SO2Reading.ToString("00000") & vbCrLf

            ' The poly flag is hashed as "1" or "0", the same text Save writes.
            If m_PolyPass = True Then readFromFileString = "1" Else readFromFileString = "0"
            fileHashString &= readFromFileString & vbCrLf

            fileHashString &= m_H2SReading.ToString("00000") & vbCrLf

            If m_CalibrationPassFail = True Then readFromFileString = "1" Else readFromFileString = "0"
            fileHashString &= readFromFileString & vbCrLf

            ' Same checksum rule as the F6000 branch: the current version string plus this hash
            ' text gives the value Save will write.
            m_ChecksumCurrent = CalculateCheckSum(m_File_Version_String & vbCrLf & fileHashString)

            m_F4500ExtraLocation = ""
            m_F4500Name = ""
            m_F4500Address = ""
            m_FlowRatePassFail = 0
            m_PressurePassFail = 0
            m_NextTestDate = Nothing
            m_UseElapsedHours = False
            m_CompressorHours = 0
            m_ElapsedHours = 0
        Else
            ' In the file branch, any exception lands in the Catch and makes Load return False.
            ' This covers a failed open, ReadLine returning Nothing on a short file and then a
            ' method call on that Nothing, or a Parse of a malformed line.
            Try
                m_TypeOfTest = TestType.TEST_TYPE_NORMAL
                ' Diagnostics mode adds this message box. It also makes a checksum mismatch throw,
                ' and makes the Catch report the step reached instead of a generic resource
                ' message.
                If diagnostics Then
                    MessageBox.Show("Diagnostic mode is activated")
                End If

                ' The hours fields are reset first because only version-2 processed files contain
                ' them. Files of any other version keep these zeros.
                m_UseElapsedHours = False
                m_ElapsedHours = 0
                m_CompressorHours = 0

                'default string
                m_ImportedFileErrorString = ""
                testPoint += 1
                ' The file is opened read-only with FileShare.Read, so other readers can open it
                ' while the file is being parsed.
                fileStream = System.IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                ' StreamReader reads ahead in blocks, so the stream's position does not follow
                ' ReadLine. ImageFromStream later seeks from the end and does not rely on that
                ' position.
                reader = New System.IO.StreamReader(fileStream)
                testPoint += 1
                'version
                readFromFileString = reader.ReadLine
                ' versionString keeps the version line exactly as read, e.g. "02".
                ' m_ChecksumLastRead must be computed over the same text that produced the stored
                ' hash, and that text includes any leading zero.
                versionString &= readFromFileString
                ' Byte.Parse("02") gives 2, and text outside 0–255 throws into the Catch.
                m_Version = Byte.Parse(readFromFileString)
                testPoint += 1
                ' Raw files must be version 1, and processed files may be version 1, 2 or 3. A
                ' rejected version sets the resource message and returns False without throwing,
                ' and leaves the remaining fields as they were. Save writes "02", so a saved file
                ' is always rejected in raw mode.
                If rawFile AndAlso m_Version <> 1 Then
                    m_ImportedFileErrorString = MainForm.resourceMgr.GetString("UnrecognisedFile")
                    success = False
                ElseIf Not rawFile AndAlso m_Version <> 1 AndAlso m_Version <> 2 AndAlso m_Version <> 3 Then
                    m_ImportedFileErrorString = MainForm.resourceMgr.GetString("UnrecognisedFile")
                    success = False
                Else
                    'test date
                    readFromFileString = reader.ReadLine
                    ' Separators are normalised as at save time, so files written under cultures
                    ' that use - or . still parse.
                    readFromFileString = readFromFileString.Replace("-", "/")
                    readFromFileString = readFromFileString.Replace(".", "/")
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' ParseExact throws on anything that does not match dd/MM/yy, including a
                    ' four-digit year or an invalid day. The Catch then reports the test-date step
                    ' in diagnostics mode.
                    m_TestTime = DateTime.ParseExact(readFromFileString, "dd/MM/yy", provider)
                    testPoint += 1
                    'cal date
                    readFromFileString = reader.ReadLine
                    readFromFileString = readFromFileString.Replace("-", "/")
                    readFromFileString = readFromFileString.Replace(".", "/")
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_TestCalDate = DateTime.ParseExact(readFromFileString, "dd/MM/yy", provider)
                    testPoint += 1
                    'serial num
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' Leading zeros from the five-digit format are accepted, and values above
                    ' 65535 throw.
                    m_CalibrationSerialNumber = UInt16.Parse(readFromFileString)
                    testPoint += 1
                    'device type
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' The model line is interpreted by the caller's flags, not by anything in the
                    ' file, and f4500 wins if both flags are set. For example, "4" read with f6000
                    ' becomes the F6000 subtype, but read with neither flag it becomes
                    ' Aerotest5000. None of the casts checks the range.
                    If f4500 Then
                        m_F4500DeviceType = CType(Byte.Parse(readFromFileString), ENUM_F4500_DEVICE_TYPE)
                        m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500
                    ElseIf f6000 Then
                        m_F6000DeviceType = CType(Byte.Parse(readFromFileString), ENUM_F6000_DEVICE_TYPE)
                        m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F6000
                    Else
                        m_F4000DeviceType = CType(Byte.Parse(readFromFileString), ENUM_F4000_DEVICE_TYPE)
                        m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4000
                    End If
                    testPoint += 1
                    'selected standard
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' The standard line is cast without a range check. "13" becomes NL_REGEL,
                    ' while "20" parses but names no member, so CurrentStandard and the notes
                    ' report UnknownStandard.
                    m_SelectedStandard = CType(Byte.Parse(readFromFileString), SelectedStandard)
                    testPoint += 1

                    'test operator
                    m_TestOperatorString = reader.ReadLine
                    ' The operator line is taken whole with no parsing, so any text, including an
                    ' empty line, is accepted.
                    fileHashString = fileHashString & m_TestOperatorString & vbCrLf
                    testPoint += 1

                    'airline pressure
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' "710" parses to 710.
                    m_AirlinePressure = Single.Parse(readFromFileString)
                    ' Dividing by 100 reverses the hundredths scaling used when saving: 710
                    ' becomes 7.1 bar.
                    m_AirlinePressure /= 100.0F
                    testPoint += 1

                    'system pressure
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_SystemPressure = Single.Parse(readFromFileString)
                    m_SystemPressure /= 100.0F
                    testPoint += 1

                    'use system pressure
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' Parsed as UInt16, so text such as "-1" or "yes" throws into the Catch.
                    useSystemPressureValue = UInt16.Parse(readFromFileString)
                    testPoint += 1
                    ' Only 0 means False; any other number counts as True. Save writes only 0 or
                    ' 1.
                    If useSystemPressureValue = 0 Then
                        m_UseSystemPressure = False
                    Else
                        m_UseSystemPressure = True
                    End If

                    'flow rate
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' Flow and the two temperatures are stored as read, in whole units, with no
                    ' scaling.
                    m_FlowRate = Single.Parse(readFromFileString)
                    testPoint += 1

                    'airline temp
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_AirlineTemp = Single.Parse(readFromFileString)
                    testPoint += 1

                    'ambient temp
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_AmbientTemp = Single.Parse(readFromFileString)
                    testPoint += 1

                    'oxygen level
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_OxygenLevel = Single.Parse(readFromFileString)
                    ' Tenths back to percent: "209" becomes 20.9.
                    m_OxygenLevel /= 10.0F
                    testPoint += 1

                    'dew point
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_DewPoint = Single.Parse(readFromFileString)
                    ' Tenths back to degrees: "-025" becomes -2.5 and "0030" becomes 3.0.
                    m_DewPoint /= 10.0F
                    testPoint += 1

                    'airline type
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' Airline type selects the water and dew-point rules. A value outside 0–4 gets
                    ' AirlineTypeString's fallback text, the Fail default of WaterPassFailString
                    ' and "--" from DewPointPassFail.
                    m_AirlineType = Byte.Parse(readFromFileString)

                    'airline water range
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_AirlineWaterRange = Byte.Parse(readFromFileString)
                    testPoint += 1

                    'oil name
                    m_OilName = reader.ReadLine
                    fileHashString = fileHashString & m_OilName & vbCrLf
                    testPoint += 1

                    ' Only F4500 and F6000 files encode the test type in the oil name. F4000 files
                    ' skip this mapping and keep TEST_TYPE_NORMAL from the start of the branch.
                    If f6000 OrElse f4500 Then
                        'When reading in text convert to m_TypeOfTest of correct type
                        impactorUsed = False
                        ' The literals must match those the F6000 raw branch assigns, so names
                        ' written by Save from device data decode to the same test type.
                        If m_OilName = "Impactor" Then
                            m_TypeOfTest = TestType.TEST_TYPE_NORMAL
                            impactorUsed = True
                        ElseIf m_OilName = "Oil" Then
                            m_TypeOfTest = TestType.TEST_TYPE_NORMAL
                        ElseIf m_OilName = "NOx" Then
                            m_TypeOfTest = TestType.TEST_TYPE_NOX
                        ElseIf m_OilName = "Poly" Then
                            m_TypeOfTest = TestType.TEST_TYPE_POLY
                        ElseIf m_OilName = "SO2" Then
                            m_TypeOfTest = TestType.TEST_TYPE_SO2
                        Else
                            ' An unrecognised name only shows a message. Parsing continues with
                            ' the test type left at TEST_TYPE_NORMAL.
                            MessageBox.Show("Unrecognised oil name in file")
                        End If
                    End If

                    'oil time
                    readFromFileString = reader.ReadLine
                    ' The line is added to the hash text before any cleaning, so
                    ' m_ChecksumLastRead is computed over the same characters that produced the
                    ' stored hash.
                    fileHashString = fileHashString & readFromFileString & vbCrLf

                    'F4500/6000 tests have file issue - resolved by this code.
                    If readFromFileString.StartsWith(Chr(0)) Then
                        ' The flag records that the hash text contains a Chr(0). The text is
                        ' cleaned before m_ChecksumCurrent is calculated, because Save will write
                        ' the oil time without it.
                        fileHasNullBug = True
                        ' The null is removed so UInt16.Parse succeeds. Only a null at the start
                        ' of the line triggers this; a null elsewhere still makes the parse throw.
                        readFromFileString = readFromFileString.Replace(Chr(0), "")
                    End If

                    ' Oil time is stored as a UInt16 and written back with four digits.
                    m_OilTime = UInt16.Parse(readFromFileString)
                    testPoint += 1

                    'oil mist pass fail
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' The line is parsed as UInt16 for every device and then read according to the
                    ' device flags.
                    oilPassFailValue = UInt16.Parse(readFromFileString)
                    testPoint += 1

                    ' F6000: the number is the oil mist severity for normal tests, and the NOx,
                    ' SO2 or poly reading otherwise, kept in m_TestTypeReading. CByte throws for
                    ' severities above 255, which sends control to the Catch.
                    If f6000 Then
                        If m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then
                            m_OilMistSeverity = CByte(oilPassFailValue)
                        Else
                            m_TestTypeReading = oilPassFailValue
                        End If
                    ElseIf f4500 Then
                        ' F4500 always treats the line as severity, matching what its raw branch
                        ' hashes.
                        m_OilMistSeverity = CByte(oilPassFailValue)
                    ElseIf oilPassFailValue = 0 Then    'F4000
                        m_OilMistSeverity = 5
                    Else
                        m_OilMistSeverity = 0
                    End If

                    'water reading
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_WaterReading = UInt16.Parse(readFromFileString)
                    testPoint += 1

                    'CO2 reading
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    m_CO2Reading = UInt16.Parse(readFromFileString)
                    testPoint += 1

                    'CO reading
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    ' CO is read as a Single, because the F6000 branch below turns tenths into ppm
                    ' with a fraction.
                    m_COReading = Single.Parse(readFromFileString)
                    ' Only F6000 files store CO in tenths: "00035" becomes 3.5. F4500 and F4000
                    ' values stay in whole ppm as read.
                    If f6000 Then
                        m_COReading /= 10.0F
                    End If
                    testPoint += 1

                    ' These four lines exist only in F4500 files. The caller's flags must match
                    ' the file, because a different flag set reads a different number of lines
                    ' before the calibration and hash lines.
                    If f4500 Then
                        'NOx reading
                        readFromFileString = reader.ReadLine
                        fileHashString = fileHashString & readFromFileString & vbCrLf
                        m_NOXReading = UInt16.Parse(readFromFileString)
                        testPoint += 1

                        'SO2 reading
                        readFromFileString = reader.ReadLine
                        fileHashString = fileHashString & readFromFileString & vbCrLf
                        m_SO2Reading = UInt16.Parse(readFromFileString)
                        testPoint += 1

                        'poly pass fail
                        readFromFileString = reader.ReadLine
                        fileHashString = fileHashString & readFromFileString & vbCrLf
                        testPoint += 1

                        ' Only the exact text "0" means False. Any other text, including an empty
                        ' line, gives True.
                        If readFromFileString = "0" Then
                            m_PolyPass = False
                        Else
                            m_PolyPass = True
                        End If

                        'H2S reading
                        readFromFileString = reader.ReadLine
                        fileHashString = fileHashString & readFromFileString & vbCrLf
                        m_H2SReading = UInt16.Parse(readFromFileString)
                        testPoint += 1
                    End If

                    'calibration pass fail
                    readFromFileString = reader.ReadLine
                    fileHashString = fileHashString & readFromFileString & vbCrLf
                    testPoint += 1
                    ' Same rule as the poly flag: only "0" is False. Save writes "1" or "0".
                    If readFromFileString = "0" Then
                        m_CalibrationPassFail = False
                    Else
                        m_CalibrationPassFail = True
                    End If

                    'file hash
                    readFromFileString = reader.ReadLine
                    ' The stored checksum is kept separately and is not added to fileHashString.
                    readFromFileHash = Byte.Parse(readFromFileString)
                    testPoint += 1

                    ' Raw files end at the hash line, apart from the padding line, so the
                    ' processed fields are cleared instead of read.
                    If rawFile Then
                        m_F4500ExtraLocation = ""
                        m_F4500Name = ""
                        m_F4500Address = ""
                        m_FlowRatePassFail = 0
                        m_PressurePassFail = 0
                        m_NextTestDate = Nothing
                        m_UseElapsedHours = False
                        m_CompressorHours = 0
                        m_ElapsedHours = 0

                        ' The counter jumps by 9, the number of processed-file steps, so the steps
                        ' after this point keep the same numbers and diagnostic labels as in a
                        ' processed file.
                        testPoint += 9
                    Else
                        ' Location, name and address reverse Save's escaping of ", " and
                        ' ChrW(186). These lines and the rest of the processed data come after the
                        ' hash, so they have no effect on either checksum.
                        m_F4500ExtraLocation = ConvertStringFromFile(reader.ReadLine())
                        testPoint += 1

                        m_F4500Name = ConvertStringFromFile(reader.ReadLine())
                        testPoint += 1

                        m_F4500Address = ConvertStringFromFile(reader.ReadLine())
                        testPoint += 1

                        ' The flow and pressure pass/fail numbers are stored as given.
                        ' CalibrationPassFailString treats only 2 as blocking a Pass.
                        m_FlowRatePassFail = UInt16.Parse(reader.ReadLine())
                        testPoint += 1

                        m_PressurePassFail = UInt16.Parse(reader.ReadLine())
                        testPoint += 1

                        readFromFileString = reader.ReadLine
                        readFromFileString = readFromFileString.Replace("-", "/")
                        readFromFileString = readFromFileString.Replace(".", "/")
                        ' The next test date uses the same dd/MM/yy format and separator handling
                        ' as the other dates.
                        m_NextTestDate = DateTime.ParseExact(readFromFileString, "dd/MM/yy", provider)
                        testPoint += 1

                        ' Only version 2 carries the three hours lines. Versions 1 and 3 skip
                        ' them, adding 3 to the counter to keep labels aligned, and keep the zeros
                        ' set at the start of the branch.
                        If m_Version = 2 Then
                            readFromFileString = reader.ReadLine
                            testPoint += 1

                            If readFromFileString = "0" Then
                                m_UseElapsedHours = False
                            Else
                                m_UseElapsedHours = True
                            End If

                            ' The hours are Integer values parsed with Integer.Parse, so negative
                            ' numbers are accepted.
                            m_CompressorHours = Integer.Parse(reader.ReadLine())
                            testPoint += 1

                            m_ElapsedHours = Integer.Parse(reader.ReadLine())
                            testPoint += 1
                        Else
                            testPoint += 3
                        End If
                    End If

                    'padding
                    readFromFileString = reader.ReadLine
                    ' The padding line is read but its content is not checked. At end of file
                    ' ReadLine returns Nothing here without error.
                    testPoint += 1

                    ' LastRead uses the file's own version text, so it reproduces the stored hash
                    ' when nothing has changed. A removed Chr(0) changes the checksum even though
                    ' it adds 0, because every later character moves between an even and an odd
                    ' position, swapping additions and subtractions.
                    m_ChecksumLastRead = CalculateCheckSum(versionString & vbCrLf & fileHashString)
                    If fileHasNullBug Then
                        fileHashString = fileHashString.Replace(Chr(0), "")
                    End If
                    ' Current uses m_File_Version_String over the cleaned text. This is the
                    ' checksum Save writes, so a re-saved file verifies against its new "02"
                    ' header. For a version "01" file the two checksums normally differ, because
                    ' the prefix differs.
                    m_ChecksumCurrent = CalculateCheckSum(m_File_Version_String & vbCrLf & fileHashString)
                    testPoint += 1

                    ' On a mismatch without diagnostics, the message is set and success becomes
                    ' False, but the fields stay filled and the logo is still read. The caller
                    ' must check the return value rather than the data.
                    If m_ChecksumLastRead <> readFromFileHash Then
                        m_ImportedFileErrorString = MainForm.resourceMgr.GetString("InvalidFileDetected")
                        success = False
                        ' In diagnostics mode the throw sends control to the Catch, which replaces
                        ' the InvalidFileDetected message with the label for the current counter
                        ' value.
                        If diagnostics Then
                            Throw New Exception
                        End If
                    Else
                        testPoint += 1
                    End If

                    ' The logo is read last, from the end of the file. ImageFromStream's reader
                    ' closes fileStream, and the Close in Finally on the already closed stream has
                    ' no further effect.
                    m_ImportedFileLogo = ImageFromStream(fileStream)
                    'done
                    testPoint += 1
                End If

            Catch
                ' The Catch has no exception variable, so the original error is not kept. Users
                ' see only the resource message.
                If Not diagnostics Then
                    m_ImportedFileErrorString = MainForm.resourceMgr.GetString("ErrorReadingFile")
                Else
                    ' Each counter value names the step that was under way when the exception
                    ' occurred. The labels follow the order of the increments above.
                    Select Case testPoint
                        Case 0
                            m_ImportedFileErrorString = "can't open file"
                        Case 1
                            m_ImportedFileErrorString = "can't create stream"
                        Case 2
                            m_ImportedFileErrorString = "can't read file format version"
                        Case 3
                            m_ImportedFileErrorString = "problem with test date"
                        Case 4
                            m_ImportedFileErrorString = "problem with calibration date"
                        Case 5
                            m_ImportedFileErrorString = "problem with serial number"
                        Case 6
                            m_ImportedFileErrorString = "problem with model number"
                        Case 7
                            m_ImportedFileErrorString = "problem with selected standard"
                        Case 8
                            m_ImportedFileErrorString = "problem with test location"
                        Case 9
                            m_ImportedFileErrorString = "problem with airline pressure"
                        Case 10
                            m_ImportedFileErrorString = "problem with system pressure"
                        Case 11
                            m_ImportedFileErrorString = "problem with use system pressure"
                        Case 12
                            m_ImportedFileErrorString = "problem with flow rate"
                        Case 13
                            m_ImportedFileErrorString = "problem with airline temperature"
                        Case 14
                            m_ImportedFileErrorString = "problem with ambient temperature"
                        Case 15
                            m_ImportedFileErrorString = "problem with oxygen level"
                        Case 16
                            m_ImportedFileErrorString = "problem with dewpoint"
                        Case 17
                            m_ImportedFileErrorString = "problem with airline water range"
                        Case 18
                            m_ImportedFileErrorString = "problem with oil name"
                        Case 19
                            m_ImportedFileErrorString = "problem with oil time"
                        Case 20
                            m_ImportedFileErrorString = "problem with oil pass fail"
                        Case 21
                            m_ImportedFileErrorString = "problem with water reading"
                        Case 22
                            m_ImportedFileErrorString = "problem with CO2 reading"
                        Case 23
                            m_ImportedFileErrorString = "problem with CO reading"
                        Case 24
                            m_ImportedFileErrorString = "problem with zero line"
                        Case 25
                            m_ImportedFileErrorString = "problem reading file hash"
                        Case 26
                            m_ImportedFileErrorString = "processed file - problem with additional location"
                        Case 27
                            m_ImportedFileErrorString = "processed file - problem with name"
                        Case 28
                            m_ImportedFileErrorString = "processed file - problem with address"
                        Case 29
                            m_ImportedFileErrorString = "processed file - problem with flow rate"
                        Case 30
                            m_ImportedFileErrorString = "processed file - problem with pressure pass fail"
                        Case 31
                            m_ImportedFileErrorString = "processed file - problem with next test date"
                        Case 32
                            m_ImportedFileErrorString = "processed file - problem with use elapsed hours"
                        Case 33
                            m_ImportedFileErrorString = "processed file - problem with compressor hours"
                        Case 34
                            m_ImportedFileErrorString = "processed file - problem with elapsed hours"
                        Case 35
                            m_ImportedFileErrorString = "problem reading padding"
                        Case 36
                            m_ImportedFileErrorString = "problem creating file hash"
                        Case 37
                            m_ImportedFileErrorString = "problem with file hash - does not match"
                        Case 38
                            m_ImportedFileErrorString = "problem reading logo"
                    End Select
                End If
                ' Every exception in the file branch returns False, including the deliberate throw
                ' on a checksum mismatch in diagnostics mode.
                success = False
            Finally
                ' fileStream is Nothing if File.Open failed, and then there is nothing to close.
                If fileStream IsNot Nothing Then
                    fileStream.Close()
                End If
            End Try
        End If

        Return success
    End Function

    'Writes the processed file, followed by the logo data
    Public Function Save(ByVal path As String, ByVal fileName As String, ByVal f6000 As Boolean, ByVal f4500 As Boolean) As Boolean

        ' success turns False when the user declines to overwrite or when any exception occurs.
        ' Only the exception path sets m_ImportedFileErrorString.
        Dim success As Boolean
        Dim fileStream As System.IO.Stream = Nothing

        Try
            success = True
            ' GetFileNameWithoutExtension drops both directory and extension. Passing
            ' "dir\test.txt" with path "out" therefore writes "out\test.f6c" when f6000 is set.
            fileName = System.IO.Path.GetFileNameWithoutExtension(fileName)

            Dim writer As System.IO.TextWriter
            Dim scaledValue As Single
            Dim scaledShort As UInt16
            Dim fileExtension As String

            ' The extension follows the flags: f6c for f6000, f5c for f4500, f4c for neither.
            ' f6000 is checked first.
            If f6000 Then
                fileExtension = "f6c"
            ElseIf f4500 Then
                fileExtension = "f5c"
            Else
                fileExtension = "f4c"
            End If

            Dim dateString, valueString As String
            Dim signedValue As Short

            ' With an empty path, the bare name without directory or extension is used as it
            ' stands, so it resolves against the current directory.
            If path <> "" Then
                fileName = path & "\" & fileName & "." & fileExtension
            End If

            ' The user is asked before an existing file is replaced. Any answer but Yes returns
            ' False without writing and without changing m_ImportedFileErrorString.
            If System.IO.File.Exists(fileName) Then
                If MessageBox.Show(MainForm.resourceMgr.GetString("Overwrite") & " (" & System.IO.Path.GetFileNameWithoutExtension(fileName) & ")?", MainForm.resourceMgr.GetString("TestData_FileAlreadyExists"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    success = False
                End If
            End If

            ' The error text is cleared only once writing is about to start, so a refused
            ' overwrite keeps any earlier message.
            If success Then
                m_ImportedFileErrorString = ""

                ' FileMode.Create truncates an existing file, so a failure part-way through leaves
                ' only the lines written so far.
                fileStream = System.IO.File.Open(fileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Write)

                ' Save does not recompute the checksum. It writes the m_ChecksumCurrent from the
                ' last Create and Load, so the lines from test date to calibration pass/fail must
                ' keep exactly the order and formats used to build the hash text in Load. That
                ' value stays valid after the public setters run, because every setter changes
                ' only fields written after the hash line.
                writer = New System.IO.StreamWriter(fileStream)
                'Version
                writer.WriteLine(m_File_Version_String)
                'test date
                dateString = m_TestTime.ToString("dd/MM/yy")
                dateString = dateString.Replace("-", "/")
                dateString = dateString.Replace(".", "/")
                writer.WriteLine(dateString)
                'cal date
                dateString = m_TestCalDate.ToString("dd/MM/yy")
                dateString = dateString.Replace("-", "/")
                dateString = dateString.Replace(".", "/")
                writer.WriteLine(dateString)
                'serial num
                writer.WriteLine(m_CalibrationSerialNumber.ToString("00000"))
                'device type
                If f4500 Then
                    ' The model is written as its enum value. The f4500 flag is tested first here,
                    ' and the F6000 subtype writes "4".
                    writer.WriteLine(CByte(m_F4500DeviceType).ToString("0"))
                ElseIf f6000 Then
                    writer.WriteLine(CByte(m_F6000DeviceType).ToString("0"))
                Else
                    writer.WriteLine(CByte(m_F4000DeviceType).ToString("0"))
                End If
                'selected standard
                If m_SelectedStandard = SelectedStandard.BSEN12021 Then
                    ' Each standard writes its enum value, the same digits the raw hash chains in
                    ' Load produce and the file branch casts back.
                    writer.WriteLine("0")
                ElseIf m_SelectedStandard = SelectedStandard.EN12021 Then
                    writer.WriteLine("1")
                ElseIf m_SelectedStandard = SelectedStandard.American Then
                    writer.WriteLine("2")
                ElseIf m_SelectedStandard = SelectedStandard.Canadian Then
                    writer.WriteLine("3")
                ElseIf m_SelectedStandard = SelectedStandard.AS1715 Then
                    writer.WriteLine("4")
                ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                    writer.WriteLine("5")
                ElseIf m_SelectedStandard = SelectedStandard.HTM02_MEDI Then
                    writer.WriteLine("6")
                ElseIf m_SelectedStandard = SelectedStandard.HTM02_DENT Then
                    writer.WriteLine("7")
                ElseIf m_SelectedStandard = SelectedStandard.EU_PH_AIR Then
                    writer.WriteLine("8")
                ElseIf m_SelectedStandard = SelectedStandard.EU_PH_CO2 Then
                    writer.WriteLine("9")
                ElseIf m_SelectedStandard = SelectedStandard.EU_PH_N2 Then
                    writer.WriteLine("10")
                ElseIf m_SelectedStandard = SelectedStandard.EU_PH_N2O Then
                    writer.WriteLine("11")
                ElseIf m_SelectedStandard = SelectedStandard.EN12021_NOAMB Then
                    writer.WriteLine("12")
                ElseIf m_SelectedStandard = SelectedStandard.NL_REGEL Then
                    writer.WriteLine("13")
                ElseIf m_SelectedStandard = SelectedStandard.EU_PH_AIR_HW Then
                    writer.WriteLine("14")
                End If
                'test operator
                writer.WriteLine(m_TestOperatorString)
                'airline pressure
                scaledValue = CSng(CDec(m_AirlinePressure) * 100D)
                ' Airline pressure in hundredths, with the Decimal step and truncation exactly as
                ' in the hash text, e.g. 7.1 becomes "710".
                scaledShort = CUShort(Fix(scaledValue))
                writer.WriteLine(scaledShort.ToString("000"))
                'system pressure
                scaledValue = CSng(CDec(m_SystemPressure) * 100D)
                scaledShort = CUShort(Fix(scaledValue))
                ' System pressure in hundredths with at least four digits, e.g. 5.0 becomes
                ' "0500".
                writer.WriteLine(scaledShort.ToString("0000"))
                'use system pressure
                If m_UseSystemPressure Then
                    writer.WriteLine("1")
                Else
                    writer.WriteLine("0")
                End If
                'flow rate, airline temp, ambient temp
                writer.WriteLine(CUShort(Fix(m_FlowRate)).ToString("000"))
                writer.WriteLine(CUShort(Fix(m_AirlineTemp)).ToString("000"))
                writer.WriteLine(CUShort(Fix(m_AmbientTemp)).ToString("000"))
                'oxygen level
                scaledValue = CSng(CDec(m_OxygenLevel) * 10D)
                scaledShort = CUShort(Fix(scaledValue))
                valueString = scaledShort.ToString("000")
                writer.WriteLine(valueString)
                'dew point
                scaledValue = CSng(CDec(m_DewPoint) * 10D)
                signedValue = CShort(Fix(scaledValue))
                valueString = signedValue.ToString("000")
                ' Positive dew points get an extra leading zero so both signs use four characters:
                ' 3.0 becomes "0030" and -2.5 becomes "-025".
                If Not valueString.StartsWith("-") Then
                    valueString = "0" & valueString
                End If
                writer.WriteLine(valueString)
                'airline type and water range
                writer.WriteLine(m_AirlineType.ToString("0"))
                ' WriteLine of an Integer writes plain digits, the same text as the ToString()
                ' used in the hash.
                writer.WriteLine(CInt(m_AirlineWaterRange))
                'oil name
                writer.WriteLine(m_OilName)
                'oil time used
                writer.WriteLine(m_OilTime.ToString("0000"))
                'oil mist pass fail
                If Not f6000 AndAlso Not f4500 Then
                    ' F4000 files store a pass flag: severity 0 writes "1" and anything else
                    ' writes "0". Load maps these back to 0 and 5.
                    If m_OilMistSeverity = 0 Then
                        writer.WriteLine("1")
                    Else
                        writer.WriteLine("0")
                    End If
                ElseIf m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then
                    ' F4500 and F6000 write the severity in five digits for normal tests. For
                    ' other test types they write m_TestTypeReading on the same line, and Load
                    ' routes it back by the test type decoded from the oil name.
                    writer.WriteLine(m_OilMistSeverity.ToString("00000"))
                Else
                    writer.WriteLine(m_TestTypeReading.ToString("00000"))
                End If
                'water reading
                writer.WriteLine(m_WaterReading.ToString("00000"))
                'CO2
                writer.WriteLine(m_CO2Reading.ToString("00000"))
                'CO
                If f6000 Then
                    ' F6000 CO goes back to tenths: 3.5 becomes 35 and "00035". Load divides by 10
                    ' again.
                    scaledValue = CSng(CDec(m_COReading) * 10D)
                    scaledShort = CUShort(Fix(scaledValue))
                    valueString = scaledShort.ToString("00000")
                    writer.WriteLine(valueString)
                ElseIf f4500 Then
                    ' F4500 CO is written in whole ppm with five digits, truncated toward zero.
                    scaledValue = m_COReading
                    scaledShort = CUShort(Fix(scaledValue))
                    valueString = scaledShort.ToString("00000")
                    writer.WriteLine(valueString)
                Else
                    ' F4000 CO uses only three digits minimum, e.g. 4.0 becomes "004". Load parses
                    ' either width.
                    scaledValue = m_COReading
                    scaledShort = CUShort(Fix(scaledValue))
                    valueString = scaledShort.ToString("000")
                    writer.WriteLine(valueString)
                End If

                ' The four extra F4500 lines go in the order Load reads them, between CO and the
                ' calibration flag.
                If f4500 Then
                    'Write NOx
                    writer.WriteLine(m_NOXReading.ToString("00000"))
                    'Write SO2
                    writer.WriteLine(m_SO2Reading.ToString("00000"))
                    'Write poly pass fail
                    If m_PolyPass Then
                        writer.WriteLine("1")
                    Else
                        writer.WriteLine("0")
                    End If
                    'Write H2S
                    writer.WriteLine(m_H2SReading.ToString("00000"))
                End If

                'calibration pass fail
                If m_CalibrationPassFail Then
                    writer.WriteLine("1")
                Else
                    writer.WriteLine("0")
                End If

                'file hash
                writer.WriteLine(m_ChecksumCurrent.ToString("000"))

                'processed file data
                writer.WriteLine(ConvertStringForFile(m_F4500ExtraLocation))
                ' Every save writes these processed-file lines after the hash, so a saved file
                ' must be loaded with rawFile False. Raw mode would also reject it because the
                ' version line is "02". The text is escaped so ", " and ChrW(186) do not reach the
                ' file.
                writer.WriteLine(ConvertStringForFile(m_F4500Name))
                writer.WriteLine(ConvertStringForFile(m_F4500Address))
                ' The pass/fail numbers are written as plain integers and read back with
                ' UInt16.Parse, so negative values written here cannot be loaded again.
                writer.WriteLine(m_FlowRatePassFail.ToString("0"))
                writer.WriteLine(m_PressurePassFail.ToString("0"))

                ' The next test date is normalised like the other dates. A date never set is
                ' Date.MinValue and is written in the same two-digit form.
                dateString = m_NextTestDate.ToString("dd/MM/yy")
                dateString = dateString.Replace("-", "/")
                dateString = dateString.Replace(".", "/")
                writer.WriteLine(dateString)

                ' The hours lines are always written. The version line is "02", so Load reads them
                ' back from files saved here.
                If m_UseElapsedHours Then
                    writer.WriteLine("1")
                Else
                    writer.WriteLine("0")
                End If

                ' Both counts are written as plain integers for Integer.Parse on load.
                writer.WriteLine(m_CompressorHours.ToString("0"))
                writer.WriteLine(m_ElapsedHours.ToString("0"))

                'padding
                writer.WriteLine("0")

                'Ensure the data is pushed to the FileStream before it is used by the BinaryWriter
                writer.Flush()

                'Add logo data to end of saved file
                Using binaryWriter As New System.IO.BinaryWriter(fileStream, System.Text.Encoding.ASCII)
                    ' Writing a byte array through BinaryWriter adds no length prefix, so the file
                    ' ends exactly with m_LogoData. ImageFromStream finds it again by seeking back
                    ' from the end. Disposing the BinaryWriter also closes fileStream, and the
                    ' Close in Finally then has no further effect.
                    binaryWriter.Write(m_LogoData)
                End Using

            End If

        Catch
            ' Any exception while building, opening or writing the file ends up here. The
            ' exception itself is not kept.
            m_ImportedFileErrorString = MainForm.resourceMgr.GetString("ErrorWritingFile")
            success = False
        Finally
            If fileStream IsNot Nothing Then
                fileStream.Close()
            End If
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Because the file format is line based, customer text is escaped: ", " becomes a backslash
    ''' and ChrW(186) becomes the word Degree. For example "A, B" is written as "A\B", and
    ''' ConvertStringFromFile restores it.
    ''' </summary>
    Private Function ConvertStringForFile(ByVal readFromFileString As String) As String
        ' ", " is replaced before the ChrW(186) step. Only a comma followed by a space is encoded;
        ' a bare comma is written unchanged.
        readFromFileString = readFromFileString.Replace(", ", Microsoft.VisualBasic.ChrW(92))
        ' A text that already contains a backslash or the word Degree does not survive the round
        ' trip: it comes back with ", " or ChrW(186) in that place.
        readFromFileString = readFromFileString.Replace(Microsoft.VisualBasic.ChrW(186), "Degree")
        Return readFromFileString
    End Function

    ''' <summary>
    ''' Reverses ConvertStringForFile. Any backslash becomes ", ", and the word Degree becomes
    ''' ChrW(186).
    ''' </summary>
    Private Function ConvertStringFromFile(ByVal readFromFileString As String) As String
        ' This is applied only to the three processed-file text lines, never to the operator or
        ' oil name.
        readFromFileString = readFromFileString.Replace(Microsoft.VisualBasic.ChrW(92), ", ")
        readFromFileString = readFromFileString.Replace("Degree", Microsoft.VisualBasic.ChrW(186))
        Return readFromFileString
    End Function

    ''' <summary>
    ''' Checksum: the low 8 bits of each character are added at even positions and subtracted at odd
    ''' positions, with the result wrapped to 0–255. Example "AB": 0 + 65 = 65, then 65 − 66 = −1,
    ''' and −1 And &amp;HFF = 255. Characters above 255 contribute only their low byte. Because the
    ''' signs alternate, inserting or removing any character changes the sign of every character
    ''' after it.
    ''' </summary>
    Private Function CalculateCheckSum(ByVal fileHashString As String) As Byte
        Dim x As Byte = 0
        Dim c As Integer = 0
        For Each t As Char In fileHashString
            If (c Mod 2) = 0 Then
                ' The Byte is widened to Integer for the sum, so nothing overflows before the
                ' mask; CByte then receives a value from 0 to 255.
                x = CByte((x + (AscW(t) And &HFF)) And &HFF)
            Else
                ' The And &HFF turns a negative difference into its low byte, e.g. 10 − 20 = −10
                ' gives 246.
                x = CByte((x - (AscW(t) And &HFF)) And &HFF)
            End If
            c += 1
        Next

        Return x
    End Function

    ''' <summary>
    ''' Starts from the logo resource saved as an in-memory BMP. It then overwrites that BMP's pixel
    ''' bytes with the 45×30-byte logo from the end of binaryStream, reversing the row order and
    ''' padding each row, and decodes the patched stream. Only EndOfStreamException is caught, and
    ''' it returns the resource image unchanged; any other exception propagates to the caller, which
    ''' in Load's file branch is its Catch.
    ''' </summary>
    Private Function ImageFromStream(ByVal binaryStream As System.IO.Stream) As Drawing.Bitmap
        'The logo is stored upside down at the end of the stream
        'So we read it in, mirror it vertically and write it into a copy of the resource bitmap
        Dim x, y As Integer
        Dim readData, returningData, temp As Byte()
        Dim returnBitmap As Drawing.Bitmap
        Dim bitmapStream As System.IO.Stream

        ' Disposing the BinaryReader at End Using also closes binaryStream, so the caller's stream
        ' is closed when this method returns.
        Using reader As New System.IO.BinaryReader(binaryStream, System.Text.Encoding.ASCII)

            'First get the image from the resources
            returnBitmap = Properties.Resources.logo
            ' bitmapStream is never disposed. GDI+ needs the stream behind a Bitmap built from it
            ' to stay open for as long as that Bitmap is used.
            bitmapStream = New System.IO.MemoryStream()

            ' Saving to a MemoryStream gives a writable copy, so the shared resource image is not
            ' modified by the patch.
            returnBitmap.Save(bitmapStream, System.Drawing.Imaging.ImageFormat.Bmp)

            bitmapStream.Position = 0

            Try
                'Now get the logo from the stream
                readData = New Byte(1349) {}
                returningData = New Byte(1439) {}
                temp = New Byte(29) {}

                ' Immediately replaced by the array ReadBytes returns. ReadBytes returns a shorter
                ' array at end of stream instead of throwing.
                m_LogoData = New Byte(1351) {}
                ' The last 1352 bytes of the source are kept whole in m_LogoData so Save can
                ' append them unchanged. The logo pixels are the final 1350 of those bytes.
                binaryStream.Seek(-1352, IO.SeekOrigin.End)
                ' This array is exactly what Save writes after the text. Saving and loading a file
                ' therefore keeps the same trailing block.
                m_LogoData = reader.ReadBytes(1352)

                'Logo is 1350 bytes - 45 rows of 30 bytes
                binaryStream.Seek(-1350, IO.SeekOrigin.End)
                ' The logo itself is the final 1350 bytes, read into readData for flipping.
                readData = reader.ReadBytes(1350)

                'reverse data
                For y = 0 To 21
                    For x = 0 To 29
                        ' Rows y and 44 − y are swapped through temp for y from 0 to 21. Row 22 is
                        ' the middle of the 45 rows and stays in place. For example, y = 0 swaps
                        ' bytes 0–29 with bytes 1320–1349.
                        temp(x) = readData(x + y * 30)
                    Next

                    For x = 0 To 29
                        ' The second row is copied into the first before the saved copy in temp is
                        ' written back. Without temp, one row of each pair would be lost.
                        readData(x + y * 30) = readData(x + (44 - y) * 30)
                    Next

                    For x = 0 To 29
                        readData(x + (44 - y) * 30) = temp(x)
                    Next
                Next

                'add 2 bytes to each row to make 32 bytes
                For y = 0 To 44
                    For x = 0 To 29
                        ' Each 30-byte row goes into a 32-byte slot starting at y × 32, e.g. row 1
                        ' starts at 32. BMP rows are stored padded to a multiple of 4 bytes, which
                        ' 32 satisfies.
                        returningData(x + y * 32) = readData(x + y * 30)
                    Next
                    ' The two padding bytes of each row are zeroed, giving 45 × 32 = 1440 bytes.
                    returningData(30 + y * 32) = 0
                    returningData(31 + y * 32) = 0
                Next

                'bring back image
                bitmapStream.Position = 62    'skip bitmap header
                ' The 1440 bytes overwrite the resource's pixel data in place. The header before
                ' offset 62 is left unchanged.
                bitmapStream.Write(returningData, 0, 1440)

                bitmapStream.Position = 0
                ' The position is rewound so the Bitmap decodes from the start of the patched BMP.
                returnBitmap = New Drawing.Bitmap(bitmapStream)
            Catch ex As System.IO.EndOfStreamException
                'EOF reached - the logo stays as the resource logo
            End Try
        End Using
        ' On EndOfStreamException this is still the resource logo, because the patched Bitmap was
        ' never created.
        Return returnBitmap
    End Function

    ''' <summary>
    ''' True only for F4500 data under a standard outside the eight listed: HTM02_MEDI, HTM02_DENT,
    ''' the five EU_PH members, or a value with no named member. F4000 and F6000 data always give
    ''' False.
    ''' </summary>
    ReadOnly Property ShowingF4500ExtraTubes() As Boolean
        Get
            ' m_TypeOfDevice is set by Create and by every Load branch, so this reflects the most
            ' recent of those calls.
            If (m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500) Then

                Select Case m_SelectedStandard
                    Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.EN12021_NOAMB, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.NL_REGEL
                        Return False
                    Case Else
                        Return True
                End Select
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' On F4500 this is True for HTM02_MEDI, HTM02_DENT, EU_PH_AIR, EU_PH_CO2, EU_PH_N2O and
    ''' EU_PH_AIR_HW. These are the six standards for which NOXPassFail grades the reading and
    ''' NOXNotes gives a 2 ppm limit.
    ''' </summary>
    ReadOnly Property ShowNOX() As Boolean
        Get
            If (m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500) Then

                Select Case m_SelectedStandard
                    Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.EN12021_NOAMB, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.EU_PH_N2, SelectedStandard.NL_REGEL
                        Return False
                    Case Else
                        Return True
                End Select
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' On F4500 this is True for the HTM02 pair, EU_PH_AIR, EU_PH_CO2 and EU_PH_AIR_HW. These are
    ''' exactly the standards SO2PassFail grades.
    ''' </summary>
    ReadOnly Property ShowSO2() As Boolean
        Get
            If (m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500) Then

                Select Case m_SelectedStandard
                    Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.EN12021_NOAMB, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.NL_REGEL
                        Return False
                    Case Else
                        Return True
                End Select
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' On F4500 this is True only for the HTM02 pair or a value with no named member. PolyPassFail
    ''' and PolyPassFailString grade the same pair.
    ''' </summary>
    ReadOnly Property ShowPoly() As Boolean
        Get
            If (m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500) Then

                Select Case m_SelectedStandard
                    Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.EN12021_NOAMB, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                        Return False
                    Case Else
                        Return True
                End Select
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' On F4500 this is True for EU_PH_CO2, the only standard H2SPassFail grades, and for any value
    ''' with no named member. The explicit EU_PH_CO2 case and Case Else return the same result.
    ''' </summary>
    ReadOnly Property ShowH2S() As Boolean
        Get
            If (m_TypeOfDevice = ENUM_TYPE_OF_DEVICE.F4500) Then

                Select Case m_SelectedStandard
                    Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.EN12021_NOAMB, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                        Return False
                    Case SelectedStandard.EU_PH_CO2
                        Return True
                    Case Else
                        Return True
                End Select
            End If

            Return False
        End Get
    End Property

    ReadOnly Property TypeOfTest() As TestType
        Get
            Return m_TypeOfTest
        End Get
    End Property

    ''' <summary>
    ''' Maps each standard to its display label for certificates.
    ''' </summary>
    ReadOnly Property CurrentStandard() As String
        Get
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021
                    Return "BS EN12021"
                Case SelectedStandard.EN12021
                    Return "EN12021:2014"
                Case SelectedStandard.American
                    Return "CGA G-7.1-2018"
                Case SelectedStandard.Canadian
                    Return "CSA Z180.1"
                Case SelectedStandard.AS1715
                    Return "AS/NZS 1715"
                Case SelectedStandard.AS2299
                    Return "AS/NZS 2299.1"
                Case SelectedStandard.HTM02_MEDI
                    Return "HTM02-01 Medical & Surgical Air"
                Case SelectedStandard.HTM02_DENT
                    Return "HTM02-01 Dental Compressed Air"
                Case SelectedStandard.EU_PH_AIR
                    Return "EU Pharmacopoeia - Air"
                Case SelectedStandard.EU_PH_CO2
                    Return "EU Pharmacopoeia - CO2"
                Case SelectedStandard.EU_PH_N2
                    Return "EU Pharmacopoeia - N2"
                Case SelectedStandard.EU_PH_N2O
                    Return "EU Pharmacopoeia - N2O"
                Case SelectedStandard.EN12021_NOAMB
                    Return "EN12021 NOAMB"
                Case SelectedStandard.NL_REGEL
                    Return "NLregelgeving"
                Case SelectedStandard.EU_PH_AIR_HW
                    Return "EU Pharmacopoeia - Air HW"
                ' Reached by a value cast from a file or driver that names no member, e.g. 20.
                Case Else
                    Return MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns "" when the subtype matches no case, such as Unused (100) or an uncast model number.
    ''' </summary>
    ReadOnly Property DeviceFileImportedFromType() As String
        Get
            Dim returnValue As String = ""
            Select Case m_TypeOfDevice
                Case ENUM_TYPE_OF_DEVICE.F4000
                    Select Case m_F4000DeviceType
                        Case ENUM_F4000_DEVICE_TYPE.F4000
                            returnValue = "F4000"
                        Case ENUM_F4000_DEVICE_TYPE.F4001
                            returnValue = "F4001"
                        Case ENUM_F4000_DEVICE_TYPE.F4000ED
                            returnValue = "F4000ED"
                        Case ENUM_F4000_DEVICE_TYPE.F4001ED
                            returnValue = "F4001ED"
                        Case ENUM_F4000_DEVICE_TYPE.Aerotest5000
                            returnValue = "Aerotest 5000"
                    End Select
                Case ENUM_TYPE_OF_DEVICE.F4500
                    Select Case m_F4500DeviceType
                        Case ENUM_F4500_DEVICE_TYPE.F4500
                            returnValue = "F4500"
                        Case ENUM_F4500_DEVICE_TYPE.F4501
                            returnValue = "F4501"
                        Case ENUM_F4500_DEVICE_TYPE.F4502
                            returnValue = "F4502"
                        Case ENUM_F4500_DEVICE_TYPE.F4503
                            returnValue = "F4503"
                        Case ENUM_F4500_DEVICE_TYPE.F4504
                            returnValue = "F4504"
                    End Select
                Case ENUM_TYPE_OF_DEVICE.F6000
                    Select Case m_F6000DeviceType
                        Case ENUM_F6000_DEVICE_TYPE.F6000
                            returnValue = "F6000"
                    End Select
            End Select
            ' The empty result also covers a device kind value outside the enum.
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Both device-kind properties return False for a kind value outside the enum, so neither F6000
    ''' nor F4500 is assumed.
    ''' </summary>
    ReadOnly Property DeviceIsF6000() As Boolean
        Get
            Select Case m_TypeOfDevice
                Case ENUM_TYPE_OF_DEVICE.F4000, ENUM_TYPE_OF_DEVICE.F4500
                    Return False
                Case ENUM_TYPE_OF_DEVICE.F6000
                    Return True
            End Select
            Return False
        End Get
    End Property

    ReadOnly Property DeviceIsF4500() As Boolean
        Get
            Select Case m_TypeOfDevice
                Case ENUM_TYPE_OF_DEVICE.F4000, ENUM_TYPE_OF_DEVICE.F6000
                    Return False
                Case ENUM_TYPE_OF_DEVICE.F4500
                    Return True
            End Select
            Return False
        End Get
    End Property

    'test result/certificate print out data
    Public Property TestLocation() As String
        Get
            ' TestLocation, CustomerName and CustomerAddress are stored in the m_F4500 fields.
            ' Save escapes these and writes them after the hash line, and a processed Load reads
            ' them back. None is part of the checksum, so setting them leaves m_ChecksumCurrent
            ' valid.
            Return m_F4500ExtraLocation
        End Get
        Set(ByVal value As String)
            m_F4500ExtraLocation = value
        End Set
    End Property

    Public Property CustomerName() As String
        Get
            Return m_F4500Name
        End Get
        Set(ByVal value As String)
            m_F4500Name = value
        End Set
    End Property

    Public Property CustomerAddress() As String
        Get
            Return m_F4500Address
        End Get
        Set(ByVal value As String)
            m_F4500Address = value
        End Set
    End Property

    ''' <summary>
    ''' Empty after a successful Load or Save. On failure it holds a resource message or, in
    ''' diagnostics mode, a step label. A declined overwrite leaves any earlier text in place.
    ''' </summary>
    ReadOnly Property ReasonFileImported() As String
        Get
            Return m_ImportedFileErrorString
        End Get
    End Property

    ReadOnly Property Logo() As Drawing.Bitmap
        Get
            Return m_ImportedFileLogo
        End Get
    End Property

    ''' <summary>
    ''' The version parsed by the last file Load. The driver branches leave it unchanged, so it is 0
    ''' for device data on a freshly constructed instance.
    ''' </summary>
    ReadOnly Property Version() As Byte
        Get
            Return m_Version
        End Get
    End Property

    ReadOnly Property TestDate() As Date
        Get
            Return m_TestTime
        End Get
    End Property

    Property NextTestDate() As Date
        Get
            ' Raw loads set this to Nothing (Date.MinValue), and the caller is expected to set it
            ' before Save writes it.
            Return m_NextTestDate
        End Get
        Set(ByVal value As Date)
            m_NextTestDate = value
        End Set
    End Property

    Property UseElapsedHours() As Boolean
        Get
            Return m_UseElapsedHours
        End Get
        Set(ByVal value As Boolean)
            m_UseElapsedHours = value
        End Set
    End Property

    Property ElapsedHours() As Integer
        Get
            Return m_ElapsedHours
        End Get
        Set(ByVal value As Integer)
            m_ElapsedHours = value
        End Set
    End Property

    Property CompressorHours() As Integer
        Get
            Return m_CompressorHours
        End Get
        Set(ByVal value As Integer)
            m_CompressorHours = value
        End Set
    End Property

    ReadOnly Property CalibrationDate() As Date
        Get
            Return m_TestCalDate
        End Get
    End Property

    ReadOnly Property SerialNumber() As UInt16
        Get
            Return m_CalibrationSerialNumber
        End Get
    End Property

    ReadOnly Property TestOperator() As String
        Get
            Return m_TestOperatorString
        End Get
    End Property

    ReadOnly Property AirlinePressure() As Single
        Get
            Return m_AirlinePressure
        End Get
    End Property

    ReadOnly Property SystemPressure() As Single
        Get
            Return m_SystemPressure
        End Get
    End Property

    ReadOnly Property UseSystemPressure() As Boolean
        Get
            Return m_UseSystemPressure
        End Get
    End Property

    ReadOnly Property FlowRate() As Single
        Get
            Return m_FlowRate
        End Get
    End Property

    ReadOnly Property AirlineTemperature() As Single
        Get
            Return m_AirlineTemp
        End Get
    End Property

    ReadOnly Property AmbientTemperature() As Single
        Get
            Return m_AmbientTemp
        End Get
    End Property

    ReadOnly Property OxygenLevel() As Single
        Get
            Return m_OxygenLevel
        End Get
    End Property

    ReadOnly Property DewPoint() As Single
        Get
            Return m_DewPoint
        End Get
    End Property

    ReadOnly Property AirlineType() As Byte
        Get
            Return m_AirlineType
        End Get
    End Property

    ''' <summary>
    ''' Airline types 1 and 2 pick texts by standard, with AS1715 and AS2299 getting their own. Type
    ''' 0 and any value above 4 both give the below-40-bar text.
    ''' </summary>
    ReadOnly Property AirlineTypeString() As String
        Get
            ' The same type numbers drive WaterPassFailString, WaterNotes and DewPointPassFail, so
            ' a new type needs cases in all four.
            Select Case m_AirlineType
                Case 0
                    Return MainForm.resourceMgr.GetString("Airline_below_40_Bar")
                Case 1
                    If m_SelectedStandard = SelectedStandard.AS1715 Then
                        Return MainForm.resourceMgr.GetString("High_Pressure_Cylinder")
                    ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                        Return MainForm.resourceMgr.GetString("High_Pressure_Cylinder_225_Bar")
                    Else
                        Return MainForm.resourceMgr.GetString("High_Pressure_Cylinder_below_200_Bar")
                    End If

                Case 2
                    If m_SelectedStandard = SelectedStandard.AS1715 Then
                        Return MainForm.resourceMgr.GetString("High_Pressure_Cylinder")
                    ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                        Return MainForm.resourceMgr.GetString("High_Pressure_Cylinder_330_Bar")
                    Else
                        Return MainForm.resourceMgr.GetString("High_Pressure_Cylinder_above_200_Bar")
                    End If

                Case 3
                    Return MainForm.resourceMgr.GetString("High_Pressure_Charging_Compressor")
                Case 4
                    Return MainForm.resourceMgr.GetString("MedicalAir")
            End Select

            ' The fallback text for types with no case is the same as for type 0.
            Return MainForm.resourceMgr.GetString("Airline_below_40_Bar")
        End Get
    End Property

    ReadOnly Property AirlineWaterRangeString() As String
        Get
            Return m_AirlineWaterRange.ToString()
        End Get
    End Property

    ReadOnly Property OilNameString() As String
        Get
            Return m_OilName
        End Get
    End Property

    ReadOnly Property OilTime() As UInt16
        Get
            Return m_OilTime
        End Get
    End Property

    ''' <summary>
    ''' This is the raw severity number. For F4000 loads 0 means pass and 5 means fail. For F4500
    ''' and F6000 the values 0–4 map to the ranges shown in OilMistPassFailString.
    ''' </summary>
    ReadOnly Property OilBlotSeverityEnum() As Integer
        Get
            Return m_OilMistSeverity
        End Get
    End Property

    ''' <summary>
    ''' True without looking at severity for EU_PH_CO2, EU_PH_N2 and EU_PH_N2O, and for any test
    ''' type other than normal. Otherwise the severity limit depends on the standard group. For
    ''' example, severity 1 passes under EN12021 but fails under HTM02_MEDI.
    ''' </summary>
    ReadOnly Property OilMistPassFail() As Boolean
        Get

            Dim returnValue As Boolean
            returnValue = True

            'reject some standards
            If (m_SelectedStandard <> SelectedStandard.EU_PH_CO2) AndAlso (m_SelectedStandard <> SelectedStandard.EU_PH_N2) AndAlso (m_SelectedStandard <> SelectedStandard.EU_PH_N2O) Then

                ' From here the result starts False, so a standard value with no named member
                ' fails the oil check.
                If m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then
                    returnValue = False

                    ' Limits by group: 0 for the strict group, at most 1 for the EN12021 group and
                    ' AS2299, and at most 2 for American, Canadian and AS1715.
                    ' OilMistPassFailString2 and OilNotes use the same groups.
                    Select Case m_SelectedStandard
                        Case SelectedStandard.HTM02_MEDI, _
                        SelectedStandard.HTM02_DENT, _
                        SelectedStandard.EU_PH_AIR, _
                        SelectedStandard.NL_REGEL, _
                        SelectedStandard.EU_PH_AIR_HW

                            If m_OilMistSeverity = 0 Then
                                returnValue = True
                            End If

                        Case SelectedStandard.BSEN12021, _
                        SelectedStandard.EN12021, _
                        SelectedStandard.AS2299, _
                        SelectedStandard.EN12021_NOAMB

                            If m_OilMistSeverity <= 1 Then
                                returnValue = True
                            End If

                        Case SelectedStandard.American, _
                        SelectedStandard.Canadian, _
                        SelectedStandard.AS1715
                            If m_OilMistSeverity <= 2 Then
                                returnValue = True
                            End If

                    End Select

                End If
            End If

            Return returnValue

        End Get
    End Property

    ''' <summary>
    ''' For F6000 data and the F4500, F4501 and F4504 models, normal tests show the severity band,
    ''' e.g. severity 2 gives "0.5 - 1.0". NOx and SO2 tests show the reading in tenths, e.g. 25
    ''' gives "2.5 ppm". Poly tests show Pass when the reading is 0.
    ''' </summary>
    ReadOnly Property OilMistPassFailString() As String
        Get
            Dim reading As Single
            Dim returnString As String = MainForm.resourceMgr.GetString("Fail")

            ' F4000 data and the F4502 and F4503 models take the Else branch, which shows Pass
            ' only for severity 0.
            If m_TypeOfDevice <> ENUM_TYPE_OF_DEVICE.F4000 AndAlso _
                (m_F6000DeviceType = ENUM_F6000_DEVICE_TYPE.F6000 OrElse m_F4500DeviceType = ENUM_F4500_DEVICE_TYPE.F4500 OrElse m_F4500DeviceType = ENUM_F4500_DEVICE_TYPE.F4501 OrElse m_F4500DeviceType = ENUM_F4500_DEVICE_TYPE.F4504) Then

                If m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then
                    If m_OilMistSeverity = 0 Then
                        returnString = "0 - 0.1"
                    ElseIf m_OilMistSeverity = 1 Then
                        returnString = "0.1 - 0.5"
                    ElseIf m_OilMistSeverity = 2 Then
                        returnString = "0.5 - 1.0"
                    ElseIf m_OilMistSeverity = 3 Then
                        returnString = "> 1.0"
                    ElseIf m_OilMistSeverity = 4 Then
                        returnString = "> 0.5"
                    End If
                Else
                    ' The F4500 raw branch never sets a non-normal test type, so the reading and
                    ' poly results here come from F6000 data or from files naming those tests.
                    Select Case m_TypeOfTest
                        Case TestType.TEST_TYPE_SO2, TestType.TEST_TYPE_NOX
                            reading = m_TestTypeReading
                            ' ToString uses the current culture, so the decimal separator in the
                            ' ppm text can be a comma.
                            reading /= 10.0F
                            returnString = reading.ToString()
                            returnString &= " ppm"
                        Case Else
                            If m_TestTypeReading = 0 Then
                                returnString = MainForm.resourceMgr.GetString("Pass")
                            Else
                                returnString = MainForm.resourceMgr.GetString("Fail")
                            End If
                    End Select
                End If
            Else
                ' This branch covers F4000 files: severity 0 (from a "1" pass flag) shows Pass,
                ' and 5 shows Fail.
                If m_OilMistSeverity = 0 Then
                    returnString = MainForm.resourceMgr.GetString("Pass")
                Else
                    returnString = MainForm.resourceMgr.GetString("Fail")
                End If
            End If

            Return returnString
        End Get
    End Property

    ReadOnly Property WaterReading() As UInt16
        Get
            Return m_WaterReading
        End Get
    End Property

    ReadOnly Property COReading() As Single
        Get
            Return m_COReading
        End Get
    End Property

    ReadOnly Property CO2Reading() As UInt16
        Get
            Return m_CO2Reading
        End Get
    End Property

    ReadOnly Property NOXReading() As UInt16
        Get
            Return m_NOXReading
        End Get
    End Property

    ReadOnly Property SO2Reading() As UInt16
        Get
            Return m_SO2Reading
        End Get
    End Property

    ReadOnly Property H2SReading() As UInt16
        Get
            Return m_H2SReading
        End Get
    End Property

    ReadOnly Property CalibrationPassFail() As Boolean
        Get
            Return m_CalibrationPassFail
        End Get
    End Property

    'certificate string
    ReadOnly Property CalibrationPassFailString() As String
        Get
            ' Only normal tests get an overall result. Other test types show " ----- ".
            If m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then
                ' All four conditions must hold. For the pass/fail fields, only the value 2 blocks
                ' a Pass, and 0, the raw-import default, does not.
                If m_CalibrationPassFail AndAlso OilMistPassFail AndAlso m_FlowRatePassFail <> 2 AndAlso m_PressurePassFail <> 2 Then
                    Return MainForm.resourceMgr.GetString("Pass")
                End If
                Return MainForm.resourceMgr.GetString("Fail")
            End If
            Return " ----- "
        End Get
    End Property

    ''' <summary>
    ''' This and CO2_Units_PassFailString return fixed text that does not depend on the readings.
    ''' </summary>
    ReadOnly Property CO_Units_PassFailString() As String
        Get
            Return " -- "
        End Get
    End Property

    ReadOnly Property CO2_Units_PassFailString() As String
        Get
            Return " -- "
        End Get
    End Property

    Public Property FlowRatePassFail() As Integer
        Get
            Return m_FlowRatePassFail
        End Get
        Set(ByVal value As Integer)
            m_FlowRatePassFail = value
        End Set
    End Property

    Public Property PressurePassFail() As Integer
        Get
            Return m_PressurePassFail
        End Get
        Set(ByVal value As Integer)
            m_PressurePassFail = value
        End Set
    End Property

    ''' <summary>
    ''' Always returns the Pass text, whatever the stored values.
    ''' </summary>
    Public ReadOnly Property SignPressurePassFailString() As String
        Get
            Return MainForm.resourceMgr.GetString("Pass")
        End Get
    End Property

    ''' <summary>
    ''' Inclusive oxygen bands per standard, matching OxygenNotes. For example, 20.9 passes EN12021
    ''' (20–22), but 20.3 fails EU_PH_AIR (20.4–21.4).
    ''' </summary>
    Public ReadOnly Property OxygenStandardPassFail() As String
        Get
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.AS2299, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL
                    ' Both bounds are inclusive, so exactly 20.0 or 22.0 passes.
                    If m_OxygenLevel >= 20.0F AndAlso m_OxygenLevel <= 22.0F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.American
                    If m_OxygenLevel >= 19.5F AndAlso m_OxygenLevel <= 23.5F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.Canadian
                    If m_OxygenLevel >= 19.5F AndAlso m_OxygenLevel <= 22.5F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.AS1715
                    If m_OxygenLevel >= 19.5F AndAlso m_OxygenLevel <= 22.0F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_AIR_HW
                    If m_OxygenLevel >= 20.4F AndAlso m_OxygenLevel <= 21.4F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                ' The three EU_PH gas standards have no oxygen limit here and always pass.
                Case SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O
                    Return MainForm.resourceMgr.GetString("Pass")

                Case Else
                    Return MainForm.resourceMgr.GetString("Fail")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' CO limits, inclusive and matching CONotes: NL_REGEL 3.3, most standards 5, and American,
    ''' AS1715 and AS2299 10. For example, an F6000 reading of 3.5 passes BSEN12021 but fails
    ''' NL_REGEL.
    ''' </summary>
    Public ReadOnly Property COStandardPassFail() As String
        Get
            ' A new standard needs a case here as well as in CONotes, or it gets a result its
            ' notes do not explain.
            Select Case m_SelectedStandard
                Case SelectedStandard.NL_REGEL
                    If m_COReading <= 3.3 Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.BSEN12021, SelectedStandard.Canadian, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.EN12021_NOAMB, SelectedStandard.EU_PH_AIR_HW
                    If m_COReading <= 5.0F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.EN12021
                    If m_COReading <= 5.0F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.American, SelectedStandard.AS1715, SelectedStandard.AS2299
                    If m_COReading <= 10.0F Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                ' Every named standard is handled by an earlier case, so this branch is reached
                ' only by values with no named member, and those return Fail.
                Case Else
                    If (m_SelectedStandard = SelectedStandard.BSEN12021 AndAlso m_COReading <= 5.0F) OrElse (m_SelectedStandard = SelectedStandard.EN12021_NOAMB AndAlso m_COReading <= 5.0F) OrElse (m_SelectedStandard = SelectedStandard.EN12021 AndAlso m_COReading <= 5.0F) Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' CO2 limits are inclusive and match CO2Notes, e.g. 480 passes AS2299 and 481 fails. Standard
    ''' values with no named member fail.
    ''' </summary>
    Public ReadOnly Property CO2StandardPassFail() As String
        Get
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.Canadian, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                    If m_CO2Reading <= 500 Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.American
                    If m_CO2Reading <= 1000 Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.AS1715
                    If m_CO2Reading <= 800 Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.AS2299
                    If m_CO2Reading <= 480 Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                Case SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O
                    If m_CO2Reading <= 300 Then
                        Return MainForm.resourceMgr.GetString("Pass")
                    End If
                    Return MainForm.resourceMgr.GetString("Fail")

                ' CO2 is not limited for the CO2 standard, which CO2Notes shows as an empty
                ' string.
                Case SelectedStandard.EU_PH_CO2
                    'No maximum limit
                    Return MainForm.resourceMgr.GetString("Pass")

                Case Else
                    Return MainForm.resourceMgr.GetString("Fail")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' NOx is graded only for the six standards ShowNOX enables, passing at 2 or less. Every other
    ''' standard shows "--".
    ''' </summary>
    ReadOnly Property NOXPassFail() As String
        Get
            'populate as pass/fail
            Dim returnValue As String = "--"

            Select Case m_SelectedStandard
                Case SelectedStandard.HTM02_MEDI, _
                SelectedStandard.HTM02_DENT, _
                SelectedStandard.EU_PH_AIR, _
                SelectedStandard.EU_PH_CO2, _
                SelectedStandard.EU_PH_N2O, _
                SelectedStandard.EU_PH_AIR_HW

                    If m_NOXReading <= 2 Then
                        returnValue = MainForm.resourceMgr.GetString("Pass")
                    Else
                        returnValue = MainForm.resourceMgr.GetString("Fail")
                    End If
            End Select

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' SO2 passes at 1 or less for the HTM02 pair and the air standards, and at 2 or less for
    ''' EU_PH_CO2. Other standards show "--".
    ''' </summary>
    ReadOnly Property SO2PassFail() As String
        Get
            'populate as pass/fail
            Dim returnValue As String = "--"

            Select Case m_SelectedStandard
                Case SelectedStandard.HTM02_MEDI, _
                SelectedStandard.HTM02_DENT, _
                SelectedStandard.EU_PH_AIR, _
                SelectedStandard.EU_PH_AIR_HW

                    If m_SO2Reading <= 1 Then
                        returnValue = MainForm.resourceMgr.GetString("Pass")
                    Else
                        returnValue = MainForm.resourceMgr.GetString("Fail")
                    End If

                ' EU_PH_CO2 allows a higher SO2 limit than the air standards, matching SO2Notes.
                Case SelectedStandard.EU_PH_CO2

                    If m_SO2Reading <= 2 Then
                        returnValue = MainForm.resourceMgr.GetString("Pass")
                    Else
                        returnValue = MainForm.resourceMgr.GetString("Fail")
                    End If
            End Select

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as PolyPassFail: the HTM02 pair is graded on m_PolyPass, and every
    ''' other standard shows "--".
    ''' </summary>
    ReadOnly Property PolyPassFailString() As String
        Get
            'populate as pass/fail
            Dim returnValue As String = "--"

            If (m_SelectedStandard = SelectedStandard.HTM02_MEDI OrElse m_SelectedStandard = SelectedStandard.HTM02_DENT) Then
                If m_PolyPass = True Then
                    Return MainForm.resourceMgr.GetString("Pass")
                End If
                Return MainForm.resourceMgr.GetString("Fail")
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' H2S is graded only under EU_PH_CO2, passing at 1 or less, matching H2SNotes.
    ''' </summary>
    ReadOnly Property H2SPassFail() As String
        Get
            Dim returnValue As String = "--"

            Select Case m_SelectedStandard
                Case SelectedStandard.EU_PH_CO2
                    If m_H2SReading <= 1 Then
                        returnValue = MainForm.resourceMgr.GetString("Pass")
                    Else
                        returnValue = MainForm.resourceMgr.GetString("Fail")
                    End If
            End Select

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Applies the same grading as OilMistPassFail but returns text. It shows "--" where
    ''' OilMistPassFail returns True without grading: the three EU_PH gas standards and non-normal
    ''' tests.
    ''' </summary>
    ReadOnly Property OilMistPassFailString2() As String
        Get
            'populate as pass/fail
            Dim returnValue As String = "--"

            If (m_SelectedStandard <> SelectedStandard.EU_PH_CO2) AndAlso (m_SelectedStandard <> SelectedStandard.EU_PH_N2) AndAlso (m_SelectedStandard <> SelectedStandard.EU_PH_N2O) Then

                If m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then

                    returnValue = MainForm.resourceMgr.GetString("Fail")

                    Select Case m_SelectedStandard
                        Case SelectedStandard.HTM02_MEDI, _
                        SelectedStandard.HTM02_DENT, _
                        SelectedStandard.EU_PH_AIR, _
                        SelectedStandard.NL_REGEL, _
                        SelectedStandard.EU_PH_AIR_HW

                            If m_OilMistSeverity = 0 Then
                                returnValue = MainForm.resourceMgr.GetString("Pass")
                            End If

                        Case SelectedStandard.BSEN12021, _
                        SelectedStandard.EN12021, _
                        SelectedStandard.AS2299, _
                        SelectedStandard.EN12021_NOAMB

                            If m_OilMistSeverity <= 1 Then
                                returnValue = MainForm.resourceMgr.GetString("Pass")
                            End If

                        Case SelectedStandard.American, _
                        SelectedStandard.Canadian, _
                        SelectedStandard.AS1715
                            If m_OilMistSeverity <= 2 Then
                                returnValue = MainForm.resourceMgr.GetString("Pass")
                            End If

                    End Select

                End If

            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' The water limit depends on airline type first, then standard, and the result starts as Fail.
    ''' For example, type 2 passes at 20 or less under American and at 35 or less under standards
    ''' with no case of their own. Any type and standard pair with no rule keeps Fail.
    ''' </summary>
    ReadOnly Property WaterPassFailString() As String
        Get
            Dim returnString As String = MainForm.resourceMgr.GetString("Fail")

            ' Types above 4 match no case and always show Fail.
            Select Case m_AirlineType
                Case 0
                    Select Case m_SelectedStandard
                        Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL
                            returnString = " -- "

                        ' Type 0 under AS1715 or AS2299 is graded only with water range 0 (100 or
                        ' less). Device imports force range 1, so their type-0 AS readings show "
                        ' -- ".
                        Case SelectedStandard.AS1715, SelectedStandard.AS2299
                            If m_AirlineWaterRange = 0 Then
                                If m_WaterReading <= 100 Then
                                    returnString = MainForm.resourceMgr.GetString("Pass")
                                End If
                            Else
                                returnString = " -- "
                            End If
                    End Select

                Case 1
                    If m_SelectedStandard = SelectedStandard.AS1715 Then
                        If m_WaterReading <= 100 Then
                            returnString = MainForm.resourceMgr.GetString("Pass")
                        End If
                    ElseIf m_WaterReading <= 50 Then
                        returnString = MainForm.resourceMgr.GetString("Pass")
                    End If

                Case 2
                    If m_SelectedStandard = SelectedStandard.AS1715 Then
                        If m_WaterReading <= 100 Then
                            returnString = MainForm.resourceMgr.GetString("Pass")
                        End If
                    ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                        If m_WaterReading <= 30 Then
                            returnString = MainForm.resourceMgr.GetString("Pass")
                        End If
                    ElseIf m_SelectedStandard = SelectedStandard.American Then
                        If m_WaterReading <= 20 Then
                            returnString = MainForm.resourceMgr.GetString("Pass")
                        End If
                    ElseIf m_WaterReading <= 35 Then
                        returnString = MainForm.resourceMgr.GetString("Pass")
                    End If

                Case 3
                    If m_WaterReading <= 25 Then
                        returnString = MainForm.resourceMgr.GetString("Pass")
                    End If

                ' Type 4 covers only the listed medical, dental and pharmacopoeia standards. Under
                ' the other standards it keeps the Fail default.
                Case 4
                    Select Case m_SelectedStandard
                        Case SelectedStandard.HTM02_MEDI, SelectedStandard.EU_PH_AIR
                            If m_WaterReading <= 50 Then
                                returnString = MainForm.resourceMgr.GetString("Pass")
                            Else
                                returnString = MainForm.resourceMgr.GetString("Fail")
                            End If

                        Case SelectedStandard.HTM02_DENT
                            If m_WaterReading <= 780 Then
                                returnString = MainForm.resourceMgr.GetString("Pass")
                            Else
                                returnString = MainForm.resourceMgr.GetString("Fail")
                            End If

                        Case SelectedStandard.EU_PH_AIR_HW
                            If m_WaterReading <= 640 Then
                                returnString = MainForm.resourceMgr.GetString("Pass")
                            Else
                                returnString = MainForm.resourceMgr.GetString("Fail")
                            End If

                        Case SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O
                            If m_WaterReading <= 45 Then
                                returnString = MainForm.resourceMgr.GetString("Pass")
                            Else
                                returnString = MainForm.resourceMgr.GetString("Fail")
                            End If
                    End Select
            End Select

            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' Shows the same limits WaterPassFailString applies, as text, and must change with it.
    ''' Combinations with no rule give an empty note.
    ''' </summary>
    ReadOnly Property WaterNotes() As String
        Get
            Dim returnString As String = ""
            Select Case m_AirlineType
                Case 1
                    If m_SelectedStandard = SelectedStandard.AS1715 Then
                        returnString = "100 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    Else
                        returnString = "50 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    End If

                Case 2
                    If m_SelectedStandard = SelectedStandard.AS1715 Then
                        returnString = "100 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    ElseIf m_SelectedStandard = SelectedStandard.AS2299 Then
                        returnString = "30 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    ElseIf m_SelectedStandard = SelectedStandard.American Then
                        returnString = "20 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    Else
                        returnString = "35 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    End If

                Case 3
                    returnString = "25 mg/m3 " & MainForm.resourceMgr.GetString("max")

                Case 4
                    Select Case m_SelectedStandard
                        Case SelectedStandard.HTM02_MEDI, SelectedStandard.EU_PH_AIR
                            returnString = "50 mg/m3 " & MainForm.resourceMgr.GetString("max")
                        Case SelectedStandard.HTM02_DENT
                            returnString = "780 mg/m3 " & MainForm.resourceMgr.GetString("max")
                        Case SelectedStandard.EU_PH_AIR_HW
                            returnString = "640 mg/m3 " & MainForm.resourceMgr.GetString("max")
                        Case SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O
                            returnString = "45 mg/m3 " & MainForm.resourceMgr.GetString("max")
                    End Select

                Case Else
                    Select Case m_SelectedStandard
                        Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL
                            returnString = ""

                        Case SelectedStandard.AS1715, SelectedStandard.AS2299
                            If m_AirlineWaterRange = 0 Then
                                returnString = "100 mg/m3 " & MainForm.resourceMgr.GetString("max")
                            Else
                                returnString = ""
                            End If
                    End Select
            End Select

            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' The note is empty where the oil result is not graded. Otherwise it joins the LessThan text
    ''' with the limit of the standard's group from OilMistPassFail.
    ''' </summary>
    ReadOnly Property OilNotes() As String
        Get
            Dim returnString As String = ""

            If (m_SelectedStandard <> SelectedStandard.EU_PH_CO2) AndAlso (m_SelectedStandard <> SelectedStandard.EU_PH_N2) AndAlso (m_SelectedStandard <> SelectedStandard.EU_PH_N2O) AndAlso m_TypeOfTest = TestType.TEST_TYPE_NORMAL Then

                returnString = MainForm.resourceMgr.GetString("LessThan")

                Select Case m_SelectedStandard
                    Case SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                        returnString &= " 0.1 mg/m3"

                    Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.AS2299, SelectedStandard.EN12021_NOAMB
                        returnString &= " 0.5 mg/m3"

                    Case SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715
                        returnString &= " 1 mg/m3"
                End Select
            End If

            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' These limits must stay in line with COStandardPassFail. Standard values with no named member
    ''' show UnknownStandard.
    ''' </summary>
    ReadOnly Property CONotes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.NL_REGEL
                    returnString = "3.3ppm (3.3ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.BSEN12021, SelectedStandard.Canadian, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.EN12021_NOAMB, SelectedStandard.EU_PH_AIR_HW
                    returnString = "5ppm (5ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.EN12021
                    returnString = "5ppm (5ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.American, SelectedStandard.AS1715, SelectedStandard.AS2299
                    returnString = "10ppm (10ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select

            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' Must match CO2StandardPassFail. EU_PH_CO2 has no limit and gets an empty note.
    ''' </summary>
    ReadOnly Property CO2Notes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.American
                    returnString = "1000ppm (1000ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.AS1715
                    returnString = "800ppm (800ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.AS2299
                    returnString = "480ppm (480ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.Canadian, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                    returnString = "500ppm (500ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O
                    returnString = "300ppm (300ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                ' This case is empty on purpose to match CO2StandardPassFail, so the note stays ""
                ' instead of falling to UnknownStandard.
                Case SelectedStandard.EU_PH_CO2

                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' The oxygen bands shown here must match OxygenStandardPassFail, e.g. "19.5 - 22.5%" for
    ''' Canadian.
    ''' </summary>
    ReadOnly Property OxygenNotes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.AS2299, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL
                    returnString = "20 - 22% " & MainForm.resourceMgr.GetString("byvolume")
                Case SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_AIR_HW
                    returnString = "20.4 - 21.4% " & MainForm.resourceMgr.GetString("byvolume")
                Case SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O
                    returnString = "--"
                Case SelectedStandard.AS1715
                    returnString = "19.5 - 22% " & MainForm.resourceMgr.GetString("byvolume")
                Case SelectedStandard.Canadian
                    returnString = "19.5 - 22.5% " & MainForm.resourceMgr.GetString("byvolume")
                Case SelectedStandard.American
                    returnString = "19.5 - 23.5% " & MainForm.resourceMgr.GetString("byvolume")
                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' The 2 ppm note appears for the same six standards ShowNOX and NOXPassFail handle.
    ''' </summary>
    ReadOnly Property NOXNotes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.EU_PH_N2, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL
                    returnString = "--"
                Case SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2O, SelectedStandard.EU_PH_AIR_HW
                    returnString = "2ppm (2ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
            Return returnString
        End Get
    End Property

    ReadOnly Property SO2Notes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL
                    returnString = "--"
                Case SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_AIR_HW
                    returnString = "1ppm (1ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case SelectedStandard.EU_PH_CO2
                    returnString = "2ppm (2ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' The Pass/Fail note appears only for the HTM02 pair graded by PolyPassFail.
    ''' </summary>
    ReadOnly Property PolyNotes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_CO2, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                    returnString = "--"
                Case SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT
                    returnString = MainForm.resourceMgr.GetString("Pass") & "/" & MainForm.resourceMgr.GetString("Fail")
                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' The 1 ppm note appears only for EU_PH_CO2, the one standard H2SPassFail grades.
    ''' </summary>
    ReadOnly Property H2SNotes() As String
        Get
            Dim returnString As String
            returnString = ""
            Select Case m_SelectedStandard
                Case SelectedStandard.BSEN12021, SelectedStandard.EN12021, SelectedStandard.American, SelectedStandard.Canadian, SelectedStandard.AS1715, SelectedStandard.AS2299, SelectedStandard.HTM02_MEDI, SelectedStandard.HTM02_DENT, SelectedStandard.EU_PH_AIR, SelectedStandard.EU_PH_N2, SelectedStandard.EU_PH_N2O, SelectedStandard.EN12021_NOAMB, SelectedStandard.NL_REGEL, SelectedStandard.EU_PH_AIR_HW
                    returnString = "--"
                Case SelectedStandard.EU_PH_CO2
                    returnString = "1ppm (1ml " & MainForm.resourceMgr.GetString("per") & " m3) " & MainForm.resourceMgr.GetString("max")
                Case Else
                    returnString = MainForm.resourceMgr.GetString("UnknownStandard")
            End Select
            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as PolyPassFailString.
    ''' </summary>
    ReadOnly Property PolyPassFail() As String
        Get
            'populate as pass/fail
            Dim returnValue As String = "--"

            If (m_SelectedStandard = SelectedStandard.HTM02_MEDI OrElse m_SelectedStandard = SelectedStandard.HTM02_DENT) Then
                If m_PolyPass = True Then
                    Return MainForm.resourceMgr.GetString("Pass")
                End If
                Return MainForm.resourceMgr.GetString("Fail")
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Dew point is graded only for airline type 0, and every other type shows "--". Under
    ''' American, ambient minus dew point must be at least 5.6, and under EN12021_NOAMB the dew
    ''' point itself must be −11 or lower. For example, ambient 20 with dew point 14.5 leaves a gap
    ''' of 5.5, which passes most standards but fails American.
    ''' </summary>
    ReadOnly Property DewPointPassFail() As String
        Get
            Dim returnString As String
            returnString = "--"
            Select Case m_AirlineType
                Case 0
                    If m_SelectedStandard = SelectedStandard.American Then
                        ' Readings are in °C, and 10 °F of difference is 10 × 5/9 ≈ 5.56 °C,
                        ' matching the note DewPointNotes gives for American.
                        If (m_AmbientTemp - m_DewPoint) >= 5.6F Then
                            returnString = MainForm.resourceMgr.GetString("Pass")
                        Else
                            returnString = MainForm.resourceMgr.GetString("Fail")
                        End If
                    ElseIf m_SelectedStandard = SelectedStandard.EN12021_NOAMB Then
                        ' This rule ignores ambient temperature, so a dew point of −12 passes even
                        ' on a cold day.
                        If m_DewPoint <= -11.0F Then
                            returnString = MainForm.resourceMgr.GetString("Pass")
                        Else
                            returnString = MainForm.resourceMgr.GetString("Fail")
                        End If
                    ElseIf (m_AmbientTemp - m_DewPoint) >= 5.0F Then
                        returnString = MainForm.resourceMgr.GetString("Pass")
                    Else
                        returnString = MainForm.resourceMgr.GetString("Fail")
                    End If
            End Select

            Return returnString
        End Get
    End Property

    ''' <summary>
    ''' The notes follow the same branch order as DewPointPassFail, and only airline type 0 gets
    ''' one.
    ''' </summary>
    ReadOnly Property DewPointNotes() As String
        Get
            Dim returnValue As String
            returnValue = ""

            Select Case m_AirlineType
                Case 0
                    If m_SelectedStandard = SelectedStandard.EN12021_NOAMB Then
                        returnValue = MainForm.resourceMgr.GetString("Must_be_at_least_11C_below_zero")
                    ElseIf m_SelectedStandard = SelectedStandard.American Then
                        returnValue = MainForm.resourceMgr.GetString("Must_be_at_least_10F_below_ambient")
                    Else
                        returnValue = MainForm.resourceMgr.GetString("Must_be_at_least_5C_below_ambient")
                    End If
            End Select
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Every call casts the parent form to read its unit choice. Celsius is rounded to a whole
    ''' degree.
    ''' </summary>
    ReadOnly Property AmbientTemperatureString() As String
        Get
            If CType(ltdParentForm, MainForm).TemperatureInCelsius Then
                Dim F_temp As Single = AmbientTemperature 'degrees C
                Return F_temp.ToString("0") & "°C"
            End If
            ' Celsius to Fahrenheit: 20 × 9/5 + 32 = 68, shown as "68°F".
            Return CSng(AmbientTemperature * 9 / 5 + 32).ToString("0") & "°F"
        End Get
    End Property

    ReadOnly Property AirlineTemperatureString() As String
        Get
            If CType(ltdParentForm, MainForm).TemperatureInCelsius Then
                Dim F_temp As Single = AirlineTemperature 'degrees C
                Return F_temp.ToString("0") & "°C"
            End If
            Return CSng(AirlineTemperature * 9 / 5 + 32).ToString("0") & "°F"
        End Get
    End Property

    ''' <summary>
    ''' The dew point keeps one decimal: −2.5 °C is shown as "-2.5°C" or converted to 27.5 °F.
    ''' </summary>
    ReadOnly Property DewpointString() As String
        Get
            If CType(ltdParentForm, MainForm).TemperatureInCelsius Then
                Dim F_temp As Single = DewPoint 'degrees C
                Return F_temp.ToString("0.0") & "°C"
            End If
            ' The conversion runs in Double before CSng, e.g. −2.5 × 9/5 + 32 = 27.5.
            Return CSng(DewPoint * 9 / 5 + 32).ToString("0.0") & "°F"
        End Get
    End Property

    ''' <summary>
    ''' Bar keeps one decimal. The Psi form multiplies by 14.504 and rounds to whole units, e.g. 7.1
    ''' bar gives 102.98, shown as "103 Psi".
    ''' </summary>
    ReadOnly Property AirlinePressureString() As String
        Get
            If CType(ltdParentForm, MainForm).PressureInBar Then
                Dim F_temp As Single = AirlinePressure
                Return F_temp.ToString("0.0") & " Bar"
            End If
            ' SystemPressureString below uses the same conversion for the system reading.
            Return CSng(AirlinePressure * 14.504).ToString("0") & " Psi"
        End Get
    End Property

    ReadOnly Property SystemPressureString() As String
        Get
            If CType(ltdParentForm, MainForm).PressureInBar Then
                Dim F_temp As Single = SystemPressure
                Return F_temp.ToString("0.0") & " Bar"
            End If
            Return CSng(SystemPressure * 14.504).ToString("0") & " Psi"
        End Get
    End Property

#Region "Enumerations"

    ''' <summary>
    ''' The numeric values are the digits written on a file's standard line and returned by the
    ''' drivers. Renumbering a member would change how existing files and checksums are read.
    ''' </summary>
    Public Enum SelectedStandard
        BSEN12021 = 0       'CE - EN12021:1997
        EN12021 = 1         'CE - EN12021:2014
        American = 2        'CGA G-7.1-2018
        Canadian = 3        'CSA Z180.1
        AS1715 = 4          'AS/NZS 1715
        AS2299 = 5          'AS/NZS 2299.1
        HTM02_MEDI = 6      'HTM02-01 Medical & Surgical Air
        HTM02_DENT = 7      'HTM02-01 Dental Compressed Air
        EU_PH_AIR = 8       'EU Pharmacopoeia - Air
        EU_PH_CO2 = 9       'EU Pharmacopoeia - CO2
        EU_PH_N2 = 10       'EU Pharmacopoeia - N2
        EU_PH_N2O = 11      'EU Pharmacopoeia - N2O
        EN12021_NOAMB = 12  'EN12021 NOAMB
        NL_REGEL = 13       'NLregelgeving
        EU_PH_AIR_HW = 14   'EU Pharmacopoeia - Air HW
    End Enum

    ''' <summary>
    ''' The F6000 driver returns these as integers. In files the test type is carried only through
    ''' the oil name text.
    ''' </summary>
    Public Enum TestType
        TEST_TYPE_NORMAL = 0
        TEST_TYPE_SO2 = 1
        TEST_TYPE_NOX = 2
        TEST_TYPE_POLY = 3
    End Enum

    ''' <summary>
    ''' The device kind selects which subtype field DeviceFileImportedFromType reads, and whether
    ''' the F4500-only display properties can return True.
    ''' </summary>
    Private Enum ENUM_TYPE_OF_DEVICE
        F4000 = 0
        F4500 = 1
        F6000 = 2
    End Enum

    ''' <summary>
    ''' The model values match the file's device-type line for F4000 files. Unused (100) marks that
    ''' no F4000 model applies.
    ''' </summary>
    Private Enum ENUM_F4000_DEVICE_TYPE
        F4000 = 0
        F4001 = 1
        F4000ED = 2
        F4001ED = 3
        Aerotest5000 = 4
        Unused = 100
    End Enum

    ''' <summary>
    ''' For F4500 files the device-type line holds one of these values. Create casts the driver's
    ''' model number to this enum.
    ''' </summary>
    Private Enum ENUM_F4500_DEVICE_TYPE
        F4500 = 0
        F4501 = 1
        F4502 = 2
        F4503 = 3
        F4504 = 4
        Unused = 100
    End Enum

    ''' <summary>
    ''' The single F6000 model has value 4, written as "4" on the device-type line.
    ''' </summary>
    Private Enum ENUM_F6000_DEVICE_TYPE
        F6000 = 4
        Unused = 100
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' The F6000 driver is typed from the F5E namespace and is used only by Create and the F6000
    ''' raw branch of Load.
    ''' </summary>
    Private ltd6000Driver As Seldevio.Calbevio.F5E.Driver
    Private ltd4500Driver As Seldevio.Calbevio.F4500.Driver

    ''' <summary>
    ''' The device kind set by Create and every Load branch. It decides which subtype field and
    ''' which display rules apply.
    ''' </summary>
    Private m_TypeOfDevice As ENUM_TYPE_OF_DEVICE       'F4000/F4500/F6000
    Private m_F4000DeviceType As ENUM_F4000_DEVICE_TYPE
    Private m_F4500DeviceType As ENUM_F4500_DEVICE_TYPE
    Private m_F6000DeviceType As ENUM_F6000_DEVICE_TYPE
    Private m_SelectedStandard As SelectedStandard
    ''' <summary>
    ''' The version parsed from the last loaded file. The saved version comes from
    ''' m_File_Version_String instead.
    ''' </summary>
    Private m_Version As Byte
    Private m_TypeOfTest As TestType

    Private m_TestTime As Date
    Private m_NextTestDate As Date
    Private m_TestCalDate As Date

    ''' <summary>
    ''' The device serial; only its five-digit text is hashed and saved.
    ''' </summary>
    Private m_CalibrationSerialNumber As UInt16
    Private m_TestOperatorString As String
    Private m_AirlinePressure As Single
    Private m_SystemPressure As Single
    Private m_UseSystemPressure As Boolean
    Private m_PressurePassFail As Integer
    Private m_FlowRate As Single
    Private m_FlowRatePassFail As Integer
    Private m_AirlineTemp As Single
    Private m_AmbientTemp As Single
    Private m_OxygenLevel As Single
    Private m_DewPoint As Single
    ''' <summary>
    ''' The airline type number, 0–4, selects the water and dew-point rules.
    ''' </summary>
    Private m_AirlineType As Byte           'airline/cylinder/compressor type 0-4
    Private m_AirlineWaterRange As Byte
    Private m_OilName As String
    Private m_OilTime As UInt16
    ''' <summary>
    ''' Severity for F4500 and F6000 data (0–4). For F4000 data it is 0 for pass and 5 for fail,
    ''' derived from the file's pass flag.
    ''' </summary>
    Private m_OilMistSeverity As Byte
    Private m_WaterReading As UInt16
    Private m_COReading As Single
    Private m_CO2Reading As UInt16
    Private m_NOXReading As UInt16
    Private m_SO2Reading As UInt16
    Private m_PolyPass As Boolean
    Private m_H2SReading As UInt16
    ''' <summary>
    ''' For F6000 NOx and SO2 tests this holds the reading in tenths of ppm. For poly tests, 0 means
    ''' pass.
    ''' </summary>
    Private m_TestTypeReading As Integer    'NOx or SO2 reading for those test types
    Private m_CalibrationPassFail As Boolean

    ''' <summary>
    ''' Computed over the file's own version line plus the hash text. Load compares it with the
    ''' stored hash.
    ''' </summary>
    Private m_ChecksumLastRead As Byte
    ''' <summary>
    ''' Computed over m_File_Version_String plus the hash text with any Chr(0) removed. Save writes
    ''' it on the hash line.
    ''' </summary>
    Private m_ChecksumCurrent As Byte

    'Logo image and data array
    Private m_ImportedFileLogo As System.Drawing.Bitmap
    ''' <summary>
    ''' Filled with a resource message or a diagnostic label on failure, and exposed through
    ''' ReasonFileImported.
    ''' </summary>
    Private m_ImportedFileErrorString As String
    ''' <summary>
    ''' The last 1352 bytes of the source the logo came from. Save appends them as they are.
    ''' </summary>
    Private m_LogoData As Byte()

    ''' <summary>
    ''' These three fields back TestLocation, CustomerName and CustomerAddress, and only processed
    ''' files store them.
    ''' </summary>
    Private m_F4500ExtraLocation As String
    Private m_F4500Name As String
    Private m_F4500Address As String

    ''' <summary>
    ''' Held as Object and cast to MainForm by the unit-dependent string properties.
    ''' </summary>
    Private ltdParentForm As Object

    Private m_UseElapsedHours As Boolean
    Private m_ElapsedHours As Integer
    Private m_CompressorHours As Integer

    ''' <summary>
    ''' The version text Save writes first and prefixes to m_ChecksumCurrent. Changing it changes
    ''' every checksum Save writes.
    ''' </summary>
    Private m_File_Version_String As String

#End Region

End Structure
