Imports Seldevio.FTDI232

''' <summary>
''' Driver for one F5E unit over an FTDI USB serial link. Every request goes through
''' sendF5CommandPacket. Several reply layouts depend on the versions cached by ReadFWVersion and
''' ReadHWVersion, so those need to run after Open. Each exchange purges the receive buffer, so two
''' calls running at once on one instance would discard each other's replies.
''' </summary>
Public Class Driver

    ''' <summary>
    ''' The error handler which is defined below
    ''' </summary>
    ''' <remarks></remarks>
    Public Event adviseDriverError As DriverErrorHandler

    ''' <summary>
    ''' Signature of adviseDriverError, which sendF5CommandPacket raises on the calling thread when
    ''' a command gets no valid reply.
    ''' </summary>
    Public Delegate Sub DriverErrorHandler(ByVal sender As Object, ByVal message As String)


    ''' <summary>
    ''' Must equal the description programmed into the FTDI chip exactly, or EnumerateDevices finds
    ''' no device.
    ''' </summary>
    Private Const DEVICE_DESCRIPTION As String = "F6000 Safe Air Tester"   'Device description in FTDI chip


    Private Const F5_STARTSTRING As Integer = 50
    Private Const DEFAULT_RETRIES As Integer = 3        'Default number of attempts to start communication with F5E
    ''' <summary>
    ''' Starts every command packet and is included in the checksum.
    ''' </summary>
    Private Const ESC As Integer = 27 '&H1B
    ''' <summary>
    ''' Marks an error report in CheckFWUpgradeResult.
    ''' </summary>
    Private Const NAK As Integer = 21 '&H15
    Private Const ACK As Integer = 6 '&H06

    'Code numbers for commands
    ''' <summary>
    ''' Members have no explicit values, so each one's position from 0 is the code byte sent in
    ''' packets and echoed back in replies. Inserting, removing or reordering members changes
    ''' every later code.
    ''' </summary>
    Private Enum MESSAGE_CODES As Integer
        CMD_FW_UPGRADE                  'Program binary in F5E
        CMD_GET_SW_VER                  'Read F5E software version
        CMD_GET_HW_VER                  'Read F5E Hardware version
        CMD_SET_PC_CONTROL
        CMD_SET_PC_SCREEN
        CMD_SET_PC_TEXT
        CMD_SET_PC_MACRO
        CMD_SET_SENSOR_POWER            'Switch sensors on/off
        CMD_GET_SENSOR_READINGS         'Measured sensor data
        CMD_SET_DEWPOINT_CAL            '$$$ Used for factory calibration - maybe remove from commissioning program
        CMD_GET_DEWPOINT_AVERAGE
        CMD_SET_FLOW_CAL                '$$$ Used for factory calibration - maybe remove from commissioning program
        CMD_GET_FLOW_AVERAGE
        CMD_SET_CO_CAL
        CMD_GET_CO_AVERAGE
        ''' <summary>
        ''' Has to stay in place; removing it would shift every later code down by one.
        ''' </summary>
        CMD_SET_CO2_CAL                 'No longer used - replaced by CMD_SET_CO2_CAL_AIR and CMD_SET_CO2_CAL_FINE
        CMD_SET_CAL_DEFAULTS            '$$$ Used for factory calibration - maybe remove from commissioning program
        CMD_SET_PORT_CAL                'Set port 1/2 calibration data
        CMD_SET_FAN                     'Switch power to fanportflo on/off
        CMD_SET_SOLENOIDS               'Switch solenoids on/off
        CMD_SET_RELAY                   'Switch 12V output on/off
        CMD_SET_DATETIME                'Set current date and time
        CMD_SET_CALDATE                 'Set date of latest calibration
        CMD_GET_CALDATE
        CMD_GET_TOTAL_TESTS             'Total number of tests that have been done
        CMD_RESET_TOTAL_TESTS           'Set total tests done number to zero
        CMD_GET_NUM_TESTS_STORED        'Number of tests stored in EEPROM
        CMD_GET_TEST_DATE_TIME          'Date/time of specific test
        CMD_GET_TEST_DETAILS            'Contents of test
        CMD_GET_TEST_LOGO               'Certificate logo text and images
        CMD_LOGO_START_WRITE            '1st part of sequence to store logo text and images: Start
        CMD_LOGO_CONTINUE_WRITE         '2nd part of sequence to store logo text and images: Write chunks
        CMD_SET_ALLOWED_STANDARDS
        CMD_GET_ALLOWED_STANDARDS       'All->CIMA->EN_MSA->EN_BA
        CMD_SET_HW_VERSION              'Set Hardware version (in EEPROM) - factory use only
        CMD_GET_HW_VERSION
        CMD_SET_SERIAL                  'Set serial number (in EEPROM) - factory use only
        CMD_GET_SERIAL
        CMD_LCD_START_PROG              'Enter programming mode for LCD and allow buffer/send of program chunks
        CMD_LCD_END_PROG                'Program and reset LCD
        CMD_LCD_DO_PROG                 'Send next chunk of LCD image
        CMD_LCD_START_RAW_PROG          'Allow raw bytes to be sent through to LCD and get ACK response (used for program image transfer)
        CMD_RESET                       'Reset the F5E
        CMD_ONLINE_OPTIONS_WRITE        'Set online config file parameters
        CMD_ONLINE_OPTIONS_READ         'Read back online config file parameters
        CMD_TEST_MMC                    'Test if memory card is plugged in
        CMD_RTCC_CAL_ON                 'Allow sysclock pin to export (MHz) clock for RTC
        CMD_RTCC_CAL_OFF                'Disable sysclock export
        CMD_RTCC_CAL_SET                'Set frequency calibration value for RTC
        CMD_RESET_CO2_SENSOR            'Reset the CO2 sensor
        CMD_SET_DEWPOINT_EXTENDED       'Write code for the H2O (dewpoint/humidity) sensor
        CMD_GET_DEWPOINT_EXTENDED
        CMD_SET_CO2_CAL_AIR             'Set CO2 expected value (calibration at 400ppm)
        CMD_SET_DEWPOINT_IS_AT_PRESSURE 'Set flag indicating if H2O sensor is at pressure
        CMD_GET_DEWPOINT_IS_AT_PRESSURE
        CMD_GET_COZIR_INFO              'Get zero,span and temperature for cozir CO2 sensor
        CMD_TEST_CO2_AUTO_CAL_DISABLED  'Response indicates whether cozir CO2 sensor autocal disabled
        CMD_SET_CO2_CAL_FINE            'Set expected/measured CO2 reading to calibrate
        CMD_SET_CO2_FILTER              'Set the "digital filter" value for CO2 sensor
        CMD_SET_CO2_MANUAL_ZERO         'Request the "manual zero" function for CO2 sensor
        CMD_GET_CO2_RAW                 'Return raw data for CO2 sensor
        CMD_GET_CALIBRATION_PARAMETERS  'Read all current calibration parameters
        CMD_ADD_CO2_CAL_RECORD          'Add a new batch of calibration errors to EEPROM store
        CMD_GET_CO2_CAL_RECORDS         'Read back the CO2 calibration records (batches)
        CMD_RESET_CO2_CAL_RECORDS       'Erase all stored CO2 calibrations records
        CMD_READ_CO2_EXTENDED_VALUES    'Read calibration reference value, actual sensor reading and temperature
        CMD_SET_CO2_ZERO                'Reset the zero or span points for CO2 sensor
        CMD_SET_CO2_SPAN
        CMD_SET_CO2_TEMP
        CMD_SET_CO2_FUDGE               'Write extra calibration terms for CO2 zero/span/temp and secs multiplier
        CMD_GET_CO2_FUDGE
        CMD_SET_DUAL_CO_CAPABILITY      'Set simgle/dual CO sensor capability flag
        CMD_GET_DUAL_CO_CAPABILITY
        CMD_GET_DUAL_CO_READINGS        'Get the two CO sensor readings
        CMD_SET_DUAL_CO_CAL             'Set the gain and sensitivity calibration for the dual CO sensors
        CMD_GET_DUAL_CO_CAL
        CMD_GET_CO_READING              'F5E specific
    End Enum

    ''' <summary>
    ''' Powers of two, sent as a single byte by SetSolenoids.
    ''' </summary>
    Public Enum SOLENOIDS As Integer
        SOL_OIL1_ON = 1
        SOL_OIL1_OFF = 2
        SOL_OIL2_ON = 4
        SOL_OIL2_OFF = 8
    End Enum

    'Standard baud rates - some are not supported by FTDI chip
    Public Enum BAUD_RATE As Integer
        FT_BAUD_300 = 300
        FT_BAUD_600 = 600
        FT_BAUD_1200 = 1200
        FT_BAUD_2400 = 2400
        FT_BAUD_4800 = 4800
        FT_BAUD_9600 = 9600
        FT_BAUD_14400 = 14400
        FT_BAUD_19200 = 19200
        FT_BAUD_38400 = 38400
        FT_BAUD_57600 = 57600
        FT_BAUD_115200 = 115200
        FT_BAUD_230400 = 230400
        FT_BAUD_460800 = 460800
        FT_BAUD_921600 = 921600
    End Enum

    ''' <summary>
    ''' Implicit values 0 to 7. CheckFWUpgradeResult casts the device's error digit 0–5 straight to
    ''' this type, so the first six members must keep their order.
    ''' </summary>
    Public Enum FW_LOAD_ERRORS As Integer
        ERROR_NO_MAIN = 0       'No main program detected - first entry into load mode
        ERROR_CHECKSUM          'Bad checksum for program
        ERROR_READING           'Could not read programming code from PC
        ERROR_SYNC_MISSING      'Could not find starting code of program data
        ERROR_INCOMPLETE        'Not all program data was sent to the F5E
        ERROR_OK                'Program updated successfully without errors
        ERROR_UNKNOWN           'Unkonown response from F5E
        ERROR_TIMEOUT           'Did not respond in time
    End Enum


    'FTDI driver instance used by this class
    Private theFTDIDriver As FTDI232Driver

    ''' <summary>
    ''' 0 until ReadFWVersion succeeds, and 0 selects the oldest reply layouts in every
    ''' version-dependent method.
    ''' </summary>
    Private f5ESWVersion As Integer         'Version number for the current connected F5E device
    Private f5EHWVersion As Integer
    ''' <summary>
    ''' 0 until EnterFWUpgradeMode sees the loader; ProgramBytes returns False while it is 0.
    ''' </summary>
    Private m_fwUpdatePresent As Integer     'Firmware upgrade mode detected (1 = blank response, 2 = download mode)


    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        theFTDIDriver = New FTDI232Driver
    End Sub

    ''' <summary>
    ''' Destructor
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Finalize()
        ' Close is a no-op once m_serial is empty, so an explicit Close before finalization is
        ' harmless.
        Me.Close()
    End Sub


    'Devices found by EnumerateDevices
    Private theDeviceList As ArrayList = New ArrayList(1)

    ''' <summary>
    ''' Set by Open even when opening fails and cleared only by Close. Close uses it as the guard
    ''' and as the key into theOpenDevices.
    ''' </summary>
    Private m_serial As String = ""

    'Devices currently opened by any driver instance
    Private Shared theOpenDevices As ArrayList = ArrayList.Synchronized(New ArrayList(1))

    ''' <summary>
    ''' Number of F5E devices that the driver has located via Enumerate command
    ''' </summary>
    Public ReadOnly Property NumDevices() As UInt32
        Get
            ' Each read clears and rebuilds the list, so indexes given to Open refer to the most
            ' recent read. Devices opened by any Driver instance are left out, and any exception
            ' gives 0.
            Try
                theDeviceList.Clear()

                Me.EnumerateDevices()

                Return CUInt(theDeviceList.Count)

            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property UsbSerialNumber As String
        Get
            Return m_serial
        End Get
    End Property

    ''' <summary>
    ''' Opens the device described by the index into the device list created by EnumerateDevices (which is called by NumDevices)
    ''' </summary>
    ''' <param name="devNum"></param>
    ''' <returns></returns>
    Public Function Open(ByVal devNum As UInt32, ByVal baud As BAUD_RATE) As Boolean

        Dim retOK As Boolean = False

        ' Throws "Invalid device number" unless devNum is below the count from the latest
        ' NumDevices call.
        m_serial = Me.GetDeviceSerialNumber(devNum)

        ' The serial is recorded as in use before opening, so EnumerateDevices skips it from now
        ' on even if the open fails. Close releases it, and Close works after a failed Open
        ' because m_serial is already set.
        theOpenDevices.Add(m_serial)

        ' Opens by serial number, so the list index only has to be valid at this moment.
        retOK = theFTDIDriver.Open(m_serial, 1)

        ' And (not AndAlso) evaluates both sides. Every configuration call still runs after an
        ' earlier one fails, and the result is False if any failed.
        retOK = retOK And theFTDIDriver.SetBaudRate(baud)

        'Set the data configuration
        retOK = retOK And theFTDIDriver.SetDataCharacteristics(8, 0, 0)
        'Configure the USB
        retOK = retOK And theFTDIDriver.SetUSBParameters(64, 64)
        'Configure the timeouts
        retOK = retOK And theFTDIDriver.SetTimeouts(3000, 3000)
        ' Only the handle is checked, and the cached firmware and hardware versions are not
        ' refreshed here.
        retOK = retOK And Me.VerifyOpen()

        Return retOK
    End Function


    ''' <summary>
    ''' Close a connection and free up resources
    ''' </summary>
    Public Sub Close()

        ' Empty m_serial means there is nothing to release. This also makes repeated calls,
        ' including the one from Finalize, do nothing.
        If m_serial = "" Then Exit Sub
        If theFTDIDriver.IsOpen Then
            theFTDIDriver.Close()
        End If
        ' theOpenDevices is shared, so this makes the device visible again to EnumerateDevices in
        ' every Driver instance.
        theOpenDevices.Remove(m_serial)
        m_serial = ""
    End Sub

    ''' <summary>
    ''' Enter firmware upgrade mode.
    ''' </summary>
    ''' <returns></returns>
    Public Function EnterFWUpgradeMode(ByVal fileSize As Long, ByVal timeoutMS As Integer) As Boolean

        ' Handshake into the firmware loader, which must succeed before ProgramBytes. Sets
        ' m_fwUpdatePresent, which chooses how ProgramBytes paces chunks. Returns True only after
        ' the START block is sent and the loader's answer ends in ACK, NUL, ACK, '='.

        'Create a number of reusable byte arrays
        Dim xByteStartBlock(14) As Byte
        Dim xByteBufferRead(499) As Byte

        Dim numBytesAvailable As UInteger = 0
        ' One deadline for every wait in this method, including repeats of the outer loop.
        Dim timeout As DateTime = DateTime.Now.AddMilliseconds(timeoutMS)
        Dim retOK As Boolean
        Dim byteResponse As String

        'Used to convert file size into a series of hex CHARACTERS that represent the file length
        Dim ulFileSize As Long = fileSize

        'Blank command response - used to test for communications problem
        Dim theBlankResponse As String = Chr(ESC) + Chr(ESC) + Chr(ACK) + Chr(ESC) + Chr(ESC) + Chr(NAK) + Chr(ESC) + Chr(ESC)

        'ACK response
        Dim theAckResponse As String = Chr(ESC) + Chr(ESC) + Chr(ACK) + Chr(ESC) + Chr(2) + Chr(NAK) + Chr(ESC) + Chr(ESC)

        Dim theString As String
        Dim gotResp As Boolean
        Dim theLastChars() As Char

        'Prepare the byte-block used to pass the START command to the F5E
        'ie     0x3A 0x06 0x06 0x1B 0x06 0x1B + 8x (ASC-II hex representing file size) + 0x0A
        xByteStartBlock(0) = &H3A
        xByteStartBlock(1) = ACK
        xByteStartBlock(2) = ACK
        xByteStartBlock(3) = ESC
        xByteStartBlock(4) = ACK
        xByteStartBlock(5) = ESC

        'Convert the double word representing the file size to write into the bytes into a string of ASC-II hex codes
        xByteStartBlock(13) = hex_conv(ulFileSize)
        ' Each shift brings the next nibble down, filling indexes 13 back to 6, so the most
        ' significant digit comes first. Example: fileSize 70000 = 0x11170 gives "00011170". Only
        ' the low 32 bits fit in eight characters; higher bits are dropped.
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(12) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(11) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(10) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(9) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(8) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(7) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4
        xByteStartBlock(6) = hex_conv(ulFileSize)
        ulFileSize = ulFileSize >> 4

        'Add the carriage return at the end of the block
        xByteStartBlock(14) = &HA
        'At this point, the array is ready to pass to the FTDI interface



        '------------------------------------------------------------------------------------------------------------------------------------------------
        'Ask the F5E to respond - if we get no response then the factory application may already be running on the F5E
        'Try the comms again and look for an ACK packet back

        retOK = False

        'Purge the RX buffer prior to sending
        theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
        byteResponse = ""

        ' This loop only listens until one of the two patterns is seen; this method sends nothing
        ' before then.
        Do While Not retOK AndAlso DateTime.Now < timeout

            'Small pause to allow char response to cockpit communications
            System.Threading.Thread.Sleep(10)

            'Get the ESC/ACK response from the F5E.  Build this into a byte array
            numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)

            For i As Integer = 0 To CInt(numBytesAvailable) - 1
                ' Bytes accumulate across reads, so a pattern split over two reads is still found.
                byteResponse &= ChrW(xByteBufferRead(i))
            Next i

            'Only continue once either the BLANK or the ACK response has been seen
            If byteResponse.Contains(theBlankResponse) OrElse byteResponse.Contains(theAckResponse) Then
                ' Discards what was already read so the following waits start with fresh bytes.
                theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)

                gotResp = False
                theString = ""

                'Looking for the BLANK response indicates we are already in the factory application
                If byteResponse.Contains(theBlankResponse) Then
                    ' Value 1 selects the prompt-and-echo transfer in ProgramBytes.
                    m_fwUpdatePresent = 1

                    'Keep on checking until we see the "+" or timeout has occured
                    Do While Not gotResp AndAlso DateTime.Now < timeout

                        ' Waits for the '+' prompt before sending START. The prompt may be split
                        ' over reads, so characters accumulate in theString.
                        numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)

                        If numBytesAvailable <> 0 Then
                            For iByte As Integer = 0 To CInt(numBytesAvailable) - 1

                                theString &= ChrW(xByteBufferRead(iByte))
                                If theString.Contains("+") Then
                                    gotResp = True
                                    Exit For
                                End If

                            Next
                        End If
                    Loop

                    'The ACK response indicates we are in download mode waiting for the download command
                ElseIf byteResponse.Contains(theAckResponse) Then
                    ' Value 2 selects the CTS-paced transfer in ProgramBytes.
                    m_fwUpdatePresent = 2
                    ' This loop also ends on timeout, so CTS is tested again before sending.
                    Do While Not theFTDIDriver.GetCTS() AndAlso DateTime.Now < timeout
                        System.Threading.Thread.Sleep(10)
                    Loop
                End If

                'If we have gotten to download mode then send the START command
                If (m_fwUpdatePresent = 1 AndAlso gotResp) OrElse (m_fwUpdatePresent = 2 AndAlso theFTDIDriver.GetCTS()) Then

                    'Purge before sending download command
                    theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
                    retOK = theFTDIDriver.WriteBytes(xByteStartBlock, 15)

                    'Send command completed OK - now wait for DWNLD response
                    'the F5E will reply with DWNLD response indicating it is ready for file transfer
                    If retOK Then

                        gotResp = False
                        theString = ""

                        'Keep on checking until we see the DWNLD response or timeout has occured
                        Do While Not gotResp AndAlso DateTime.Now < timeout

                            numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)
                            If numBytesAvailable <> 0 Then
                                For iByte As Integer = 0 To CInt(numBytesAvailable) - 1
                                    theString &= ChrW(xByteBufferRead(iByte))
                                    ' '=' (0x3D) ends the DWNLD answer; bytes after it in the same
                                    ' read are ignored.
                                    If xByteBufferRead(iByte) = &H3D Then
                                        gotResp = True
                                        Exit For
                                    End If
                                Next iByte
                            End If
                        Loop

                        ' No '=' before the deadline leaves the START block unanswered.
                        retOK = gotResp
                        If gotResp Then

                            'Strip out the "+" and "_" symbols from the answerstring leaving the actual data
                            theString = theString.Replace("+", "")
                            ' Prompt and progress characters are removed so the tail holds only
                            ' status bytes.
                            theString = theString.Replace("_", "")

                            'Now get the last 4 characters out of the response string and compare with the DWNLD ACK codes
                            theLastChars = theString.ToCharArray(theString.Length - 4, 4)

                            ' Accepted tail is the four bytes 0x06 0x00 0x06 0x3D.
                            retOK = (theLastChars(0) = ChrW(ACK) AndAlso theLastChars(1) = ChrW(0) AndAlso theLastChars(2) = ChrW(ACK) AndAlso theLastChars(3) = "="c)
                            ' Leaves the outer loop even when the tail check fails, so a wrong
                            ' tail is final. Without '=' the inner wait only ended because the
                            ' deadline passed, so the outer loop ends too, with False.
                            Exit Do
                        End If
                    End If
                End If
            End If

        Loop

        ' False covers a timeout, a failed write and a wrong tail alike.
        Return retOK
    End Function


    ''' <summary>
    ''' Check result of firmware upgrade.
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckFWUpgradeResult(ByVal timeoutMS As Integer) As FW_LOAD_ERRORS


        ' Waits for the loader's final report after the last chunk. After removing '+' and '_',
        ' its last six characters are ESC ESC ACK ACK ESC '-' for success, or ESC ESC NAK digit
        ' ESC '-' for a numbered error.
        Dim xByteBufferRead(999) As Byte

        Dim numBytesAvailable As UInteger = 0
        Dim timeout As DateTime = DateTime.Now.AddMilliseconds(timeoutMS)
        Dim retOK As Boolean
        Dim errCode As Integer

        Dim fwResult As FW_LOAD_ERRORS = FW_LOAD_ERRORS.ERROR_UNKNOWN

        retOK = False

        'Keep reading the response from the F5E until timeout or the program has completed - indicated by "-" sign
        Dim byteResponse As String = ""
        ' Only listens. Bytes accumulate until '-' (0x2D) arrives or the deadline passes.
        Do While Not retOK AndAlso DateTime.Now < timeout

            numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)

            If numBytesAvailable <> 0 Then
                For i As Integer = 0 To CInt(numBytesAvailable) - 1
                    byteResponse &= ChrW(xByteBufferRead(i))
                    ' Bytes after '-' in the same read are dropped.
                    If xByteBufferRead(i) = &H2D Then
                        retOK = True
                        Exit For
                    End If
                Next
            End If

        Loop

        If retOK Then
            byteResponse = byteResponse.Replace("+", "")
            byteResponse = byteResponse.Replace("_", "")

            'Now get the last 6 characters out of the byteResponse string and compare with the result codes
            Dim theLastChars() As Char = byteResponse.ToCharArray(byteResponse.Length - 6, 6)
            If ((theLastChars(0) = ChrW(ESC) AndAlso theLastChars(1) = ChrW(ESC) AndAlso theLastChars(2) = ChrW(ACK) AndAlso theLastChars(3) = ChrW(ACK) AndAlso theLastChars(4) = ChrW(ESC)) AndAlso theLastChars(5) = "-"c) Then
                fwResult = FW_LOAD_ERRORS.ERROR_OK
            Else
                ' The fourth character is read as an error digit only when this exact shape
                ' matches; any other tail stays ERROR_UNKNOWN.
                If ((theLastChars(0) = ChrW(ESC) AndAlso theLastChars(1) = ChrW(ESC) AndAlso theLastChars(2) = ChrW(NAK) AndAlso theLastChars(4) = ChrW(ESC)) AndAlso theLastChars(5) = "-"c) Then
                    'The error digit maps onto the first entries of FW_LOAD_ERRORS
                    errCode = AscW(theLastChars(3)) - 48
                    ' '1' (49 − 48) gives ERROR_CHECKSUM and '5' gives ERROR_OK. A character
                    ' outside '0'–'5' keeps ERROR_UNKNOWN.
                    If errCode >= 0 AndAlso errCode <= 5 Then
                        fwResult = CType(errCode, FW_LOAD_ERRORS)
                    End If
                End If
            End If
            Return fwResult
        Else
            ' No '-' before the deadline is also reported as ERROR_UNKNOWN.
            Return FW_LOAD_ERRORS.ERROR_UNKNOWN
        End If
    End Function

    'The conversion function used to convert a byte into hex characters
    Private Function hex_conv(ByVal N As Long) As Byte

        ' Only the low nibble of N is used. Returns its upper-case ASCII hex digit: 7 gives 0x37
        ' ('7'), 11 gives 0x42 ('B').
        Dim theByte As Byte = CType(N And &HF, Byte)

        If theByte > &H9 Then
            ' 10–15 map to 'A'–'F' (0x41–0x46).
            theByte -= 10
            theByte += &H41
        Else
            theByte += &H30
        End If
        Return theByte
    End Function

    'Handle the sending of block to the F5E via the serial port
    ''' <summary>
    ''' Send a number of bytes to the serial port
    ''' </summary>
    ''' <param name="bytes"> Byte array containing data to send </param>
    ''' <param name="numBytes"> Number of bytes to send </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProgramBytes(ByRef bytes() As Byte, ByVal numBytes As Integer, ByVal timeoutMS As Integer) As Boolean

        ' Sends one firmware chunk and requires the loader to echo it back. Chunks may carry
        ' trailing NUL padding, which is left out of the comparison but still sent.
        Dim retOK As Boolean = theFTDIDriver.IsOpen
        Dim xByteBufferRead(499) As Byte

        ' One deadline for waiting for the prompt, the write and the echo together.
        Dim timeout As DateTime = DateTime.Now.AddMilliseconds(timeoutMS)
        Dim gotResp As Boolean

        'Convert the byte buffer to a string for comparison purposes
        Dim byteBuffer As String = System.Text.Encoding.UTF8.GetString(bytes, 0, numBytes)
        Dim byteResponse As String
        Dim numBytesAvailable As UInteger
        'Strip out any ending padding which may have been used by the calling function
        byteBuffer = byteBuffer.TrimEnd(New Char() {Chr(&H0)})


        If theFTDIDriver.IsOpen Then

            'Null pointer check
            If bytes IsNot Nothing Then

                ' Mode 1: the loader asks for each chunk with '+'.
                If m_fwUpdatePresent = 1 Then
                    If retOK Then

                        'Purge the RX buffer prior to sending
                        theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
                        gotResp = False
                        byteResponse = ""

                        Do While Not gotResp AndAlso DateTime.Now < timeout

                            numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)

                            If numBytesAvailable <> 0 Then
                                For i As Integer = 0 To CInt(numBytesAvailable) - 1
                                    byteResponse &= ChrW(xByteBufferRead(i))
                                    If byteResponse.Contains("+") Then
                                        gotResp = True
                                        Exit For
                                    End If
                                Next i
                            End If
                        Loop

                        ' No '+' before the deadline leaves the chunk unsent.
                        retOK = gotResp
                        'If we got the relevant response from the F5E then send next chunk
                        If gotResp Then
                            'Purge the RX buffer prior to sending
                            theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
                            ' Writes numBytes bytes exactly as given, padding included.
                            retOK = theFTDIDriver.WriteBytes(bytes, numBytes)

                            If retOK Then
                                gotResp = False
                                byteResponse = ""

                                Do While Not gotResp AndAlso DateTime.Now < timeout

                                    numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)

                                    If numBytesAvailable <> 0 Then
                                        For i As Integer = 0 To CInt(numBytesAvailable) - 1

                                            byteResponse &= ChrW(xByteBufferRead(i))

                                            ' The echo ends with a line feed (0x0A); bytes after
                                            ' it in the same read are ignored.
                                            If xByteBufferRead(i) = &HA Then
                                                gotResp = True
                                                Exit For
                                            End If
                                        Next i
                                    End If
                                Loop

                                If gotResp Then
                                    byteResponse = byteResponse.Replace("+", "")
                                    byteResponse = byteResponse.Replace("_", "")
                                End If

                                'If the response does not echo the byte buffer then the fw upgrade has failed
                                If byteResponse <> byteBuffer Then retOK = False
                            End If
                        End If
                    End If

                ElseIf m_fwUpdatePresent = 2 Then

                    'Purge the RX buffer prior to sending
                    theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)

                    gotResp = False
                    byteResponse = ""
                    ' Stays False when CTS does not rise before the deadline.
                    retOK = False

                    ' Mode 2: the loader paces chunks with CTS instead of a prompt.
                    Do While Not theFTDIDriver.GetCTS() AndAlso DateTime.Now < timeout
                    Loop

                    If theFTDIDriver.GetCTS() Then
                        System.Threading.Thread.Sleep(10)

                        'Send the bytes
                        theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
                        retOK = theFTDIDriver.WriteBytes(bytes, numBytes)

                        If retOK Then
                            gotResp = False
                            byteResponse = ""

                            'While it times out wait for the response to come back
                            Do While Not gotResp AndAlso DateTime.Now < timeout

                                ' Sleeps 10 ms when nothing is queued instead of calling ReadBytes
                                ' repeatedly.
                                If theFTDIDriver.NumInBytes <> 0 Then
                                    numBytesAvailable = theFTDIDriver.ReadBytes(xByteBufferRead)

                                    If numBytesAvailable <> 0 Then
                                        For i As Integer = 0 To CInt(numBytesAvailable) - 1

                                            byteResponse &= ChrW(xByteBufferRead(i))

                                            If xByteBufferRead(i) = &HA Then
                                                gotResp = True
                                                Exit For
                                            End If
                                        Next i
                                    End If
                                Else

                                    'Add some pause here
                                    System.Threading.Thread.Sleep(10)
                                End If

                            Loop

                            If gotResp Then
                                byteResponse = byteResponse.Replace("+", "")
                                byteResponse = byteResponse.Replace("_", "")
                            End If

                            'If the response does not echo the byte buffer then the fw upgrade has failed
                            If byteResponse <> byteBuffer Then retOK = False

                        End If
                    End If

                Else
                    ' Reached when EnterFWUpgradeMode has not chosen a transfer mode.
                    Return False
                End If
            End If
        End If


        Return retOK

    End Function

    Public Function SetPCControl() As Boolean

        Dim xByteBufferRead(3) As Byte

        Dim retOK As Boolean = False

        ' Set commands expect a 2-byte reply, ACK and the echoed code. The 1 s deadline covers up
        ' to four sends.
        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_PC_CONTROL, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function SetPCScreen() As Boolean

        Dim xByteBufferRead(3) As Byte

        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_PC_SCREEN, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    Public Function SetPCText(ByVal font As Integer, ByVal code As Char, ByVal x As Integer, ByVal y As Integer, ByVal text As String) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        ' 47 bytes: font, character code, x and y as 16-bit big-endian, then 40 text bytes
        ' zero-padded.
        Dim xByteBufferWrite(46) As Byte    'Command to send to F5E: Font, code, position and text

        Dim retOK As Boolean = False

        'Clear out the buffer
        For i = 0 To xByteBufferWrite.Length - 1
            xByteBufferWrite(i) = 0
        Next i

        xByteBufferWrite(0) = CType(font, Byte)
        xByteBufferWrite(1) = CType(AscW(code) And &HFF, Byte)
        xByteBufferWrite(2) = CType((x >> 8) And &HFF, Byte)
        xByteBufferWrite(3) = CType(x And &HFF, Byte)
        xByteBufferWrite(4) = CType(((y >> 8) And &HFF), Byte)
        xByteBufferWrite(5) = CType((y And &HFF), Byte)

        ' Each character also keeps only its low byte, so characters above U+00FF are altered.
        If text.Length > 40 Then
            text = text.Substring(0, 40)    'Limit length of data to send
        End If

        For i = 0 To text.Length - 1
            xByteBufferWrite(i + 6) = CType(AscW(text.Chars(i)) And &HFF, Byte)
        Next i

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_PC_TEXT, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    Public Function SendMacro(ByVal code As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = CType(code, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_PC_MACRO, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    Public Function SetSensorsPower(ByVal [on] As Boolean) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        If [on] Then
            xByteBufferWrite(0) = 1
        Else
            xByteBufferWrite(0) = 0
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_SENSOR_POWER, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)
        Return retOK

    End Function


    Public Function ReadSensorValues(ByRef OnBattery As Boolean, ByRef BatteryPercent As Integer, ByRef AirTemp As Integer, ByRef AmbTemp As Integer, ByRef Oxygen As Single, ByRef Pressure As Single, ByRef CO As Single, ByRef CO2 As Integer, ByRef Flow As Integer, ByRef Dewpoint As Single, ByRef Gas As Boolean, ByRef ExtOil As Integer, ByRef ExtFlow As Integer, ByRef RawDewpoint As Single) As Integer
        ' Decodes one live reading. Multi-byte values are big-endian. Returns ExtFlow, which is at
        ' least 40 after a good read, or 0 when the read fails.
        Dim xByteBufferRead(29) As Byte  'Response from F5E
        Dim ThisReadSize As Integer   'Amount of bytes to read back from the F5E for this type of command
        Dim retOK As Boolean = False
        Dim myint As Integer = 0
        Dim idx As Integer

        ' Firmware up to 124 sends 24 bytes. Above 124 the reply has 27 bytes, with a 3-byte raw
        ' dewpoint after the dewpoint.
        If f5ESWVersion <= 124 Then
            ThisReadSize = 24
        Else
            ThisReadSize = 27
        End If

        retOK = Me.sendF5CommandPacket(ThisReadSize, ThisReadSize, MESSAGE_CODES.CMD_GET_SENSOR_READINGS, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)

        If retOK Then 'sendF5CommandPacket will set retOK to FALSE if read fails

            ' 0x4D ('M') in byte 2 means mains; any other value means battery.
            If xByteBufferRead(2) = &H4D Then
                OnBattery = False
            Else
                OnBattery = True
            End If

            'This will be the mains voltage when on DC and % remaining in the battery when on battery
            BatteryPercent = xByteBufferRead(3)

            ' Single unsigned bytes, so 0 to 255 only.
            AirTemp = xByteBufferRead(4)
            AmbTemp = xByteBufferRead(5)

            ' Tenths: bytes 0x00 0xD1 (209) give 20.9.
            myint = xByteBufferRead(6) * 256 + xByteBufferRead(7)
            Oxygen = myint
            Oxygen = Oxygen / 10

            ' Hundredths: bytes 0x01 0xF4 (500) give 5.00.
            myint = xByteBufferRead(8) * 256 + xByteBufferRead(9)
            Pressure = myint
            Pressure = Pressure / 100

            myint = xByteBufferRead(10) * 256 + xByteBufferRead(11)
            CO = myint
            CO = CO / 10

            myint = xByteBufferRead(12) * 256 + xByteBufferRead(13)
            CO2 = myint

            myint = xByteBufferRead(14) * 256 + xByteBufferRead(15)
            Flow = myint

            ' Byte 16 is a sign byte and '-' (45) negates; bytes 17–18 hold the magnitude.
            ' Example: 45, 0x01, 0x2C gives -3.00 above firmware 124 and -30.0 up to 124.
            myint = xByteBufferRead(17) * 256 + xByteBufferRead(18)
            If xByteBufferRead(16) = 45 Then
                myint = -myint
            End If
            Dewpoint = myint
            If f5ESWVersion <= 124 Then
                Dewpoint = Dewpoint / 10
            Else
                Dewpoint = Dewpoint / 100
            End If

            ' Start of the version-dependent tail: 19 for the short layout, 22 when the raw
            ' dewpoint is present.
            idx = 19
            ' With firmware up to 124, RawDewpoint is not assigned even on success.
            If f5ESWVersion > 124 Then
                myint = xByteBufferRead(idx + 1) * 256 + xByteBufferRead(idx + 2)
                If xByteBufferRead(idx) = 45 Then     'a '-' precedes the dewpoint value, so negate it
                    myint = -myint
                End If
                RawDewpoint = myint
                ' Always tenths, while Dewpoint on the same firmware is in hundredths.
                RawDewpoint = RawDewpoint / 10
                idx += 3
            End If

            If xByteBufferRead(idx) = 0 Then
                Gas = False
            Else
                Gas = True
            End If
            idx += 1

            myint = xByteBufferRead(idx) * 256 + xByteBufferRead(idx + 1)
            idx += 2
            ' raw × 160 \ 786 + 40 with integer division: raw 0 gives 40, 393 gives 120, 786 gives
            ' 200.
            myint *= 160
            myint \= 786
            myint += 40
            ExtOil = myint

            myint = xByteBufferRead(idx) * 256 + xByteBufferRead(idx + 1)
            idx += 2
            myint *= 160
            myint \= 786
            myint += 40
            ExtFlow = myint

        Else
            ' OnBattery is not reset on failure and keeps the caller's value.
            BatteryPercent = 0
            AirTemp = 0
            AmbTemp = 0
            Oxygen = 0.0
            Pressure = 0.0
            CO = 0.0
            CO2 = 0
            Flow = 0
            Dewpoint = 0.0
            Gas = False
            ExtOil = 0
            ExtFlow = 0
            RawDewpoint = 0
        End If

        Return myint


    End Function

    ''' <summary>
    ''' Read two (uncalibrated) CO sensor ADC values (SENSE and AUX)
    ''' </summary>
    ''' <param name="Sense"></param>
    ''' <param name="Aux"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadDualCOValues(<System.Runtime.InteropServices.Out()> ByRef Sense As Integer, <System.Runtime.InteropServices.Out()> ByRef Aux As Integer) As Boolean

        Dim xByteBufferRead(5) As Byte      'Response from F5E
        Dim myint As Integer = 0
        Dim retOK As Boolean = False

        ' ACK, code, then SENSE and AUX as 16-bit big-endian values.
        retOK = Me.sendF5CommandPacket(6, 6, MESSAGE_CODES.CMD_GET_DUAL_CO_READINGS, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)

        If retOK Then 'sendF5CommandPacket will set retOK to FALSE if read fails

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
            Sense = myint

            myint = xByteBufferRead(4) * 256 + xByteBufferRead(5)
            Aux = myint

        Else
            Sense = 0
            Aux = 0
        End If

        Return retOK

    End Function

    ''' <summary>
    ''' Set dual CO gain and sensitivity calibration values
    ''' </summary>
    ''' <param name="gain"></param>
    ''' <param name="sensitivity"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDualCOCalibration(ByVal gain As Integer, ByVal sensitivity As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(3) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        ' Sent as 16-bit big-endian, so only 0–65535 survives a round trip through
        ' GetDualCOCalibration.
        xByteBufferWrite(0) = CType((gain >> 8) And &HFF, Byte)
        xByteBufferWrite(1) = CType(gain And &HFF, Byte)
        xByteBufferWrite(2) = CType((sensitivity >> 8) And &HFF, Byte)
        xByteBufferWrite(3) = CType(sensitivity And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DUAL_CO_CAL, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    ''' <summary>
    ''' Get dual CO gain and sensitivity calibration values
    ''' </summary>
    ''' <param name="gain"></param>
    ''' <param name="sensitivity"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDualCOCalibration(<System.Runtime.InteropServices.Out()> ByRef gain As Integer, <System.Runtime.InteropServices.Out()> ByRef sensitivity As Integer) As Boolean

        Dim xByteBufferRead(5) As Byte      'Response from F5E
        Dim myint As Integer = 0
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(6, 6, MESSAGE_CODES.CMD_GET_DUAL_CO_CAL, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)

        If retOK Then 'sendF5CommandPacket will set retOK to FALSE if read fails

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
            gain = myint

            myint = xByteBufferRead(4) * 256 + xByteBufferRead(5)
            sensitivity = myint

        Else
            ' On failure sensitivity becomes 1, not 0.
            gain = 0
            sensitivity = 1
        End If

        Return retOK

    End Function


    ''' <summary>
    ''' Read CO sensor ADC value
    ''' </summary>
    ''' <param name="co_reading"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCOReading(<System.Runtime.InteropServices.Out()> ByRef co_reading As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim myint As Integer = 0
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_CO_READING, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)

        If retOK Then 'sendF5CommandPacket will set retOK to FALSE if read fails

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
            co_reading = myint

        Else
            co_reading = 0
        End If

        Return retOK

    End Function

    Public Function ReadDewpointAverage() As Integer
        Dim xByteBufferRead(4) As Byte
        Dim myint As Integer

        Dim retOK As Boolean = Me.sendF5CommandPacket(5, 5, MESSAGE_CODES.CMD_GET_DEWPOINT_AVERAGE, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)
        If retOK Then
            myint = xByteBufferRead(3) * 256 + xByteBufferRead(4)
        Else
            myint = 0
        End If

        ' On a failed read the buffer is still all zero, so the sign test cannot fire and 0 is
        ' returned.
        If xByteBufferRead(2) = 45 Then ' 45 = -
            myint = -myint
        End If

        Return myint


    End Function
    Public Function SetDewpointCalibration(ByVal slope As Integer, ByVal offset As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(7) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        ' Both values go as 32-bit big-endian, so negative numbers travel as two's complement.
        ' ReadCalibrationInfo reads them back the same way.
        xByteBufferWrite(0) = CType((slope >> 24) And &HFF, Byte)
        xByteBufferWrite(1) = CType((slope >> 16) And &HFF, Byte)
        xByteBufferWrite(2) = CType((slope >> 8) And &HFF, Byte)
        xByteBufferWrite(3) = CType(slope And &HFF, Byte)
        xByteBufferWrite(4) = CType((offset >> 24) And &HFF, Byte)
        xByteBufferWrite(5) = CType((offset >> 16) And &HFF, Byte)
        xByteBufferWrite(6) = CType((offset >> 8) And &HFF, Byte)
        xByteBufferWrite(7) = CType(offset And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DEWPOINT_CAL, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function ReadFlowPressureAverage() As Integer
        Dim xByteBufferRead(3) As Byte
        Dim myint As Integer

        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_FLOW_AVERAGE, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
        Else
            myint = 0
        End If

        Return myint

    End Function

    Public Function SetFlowCalibration(ByVal slope As Integer, ByVal offset As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(5) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = CType((slope >> 24) And &HFF, Byte)
        xByteBufferWrite(1) = CType((slope >> 16) And &HFF, Byte)
        xByteBufferWrite(2) = CType((slope >> 8) And &HFF, Byte)
        xByteBufferWrite(3) = CType(slope And &HFF, Byte)
        ' The offset goes as 16 bits while the slope takes 32; ReadCalibrationInfo uses the same
        ' widths.
        xByteBufferWrite(4) = CType((offset >> 8) And &HFF, Byte)
        xByteBufferWrite(5) = CType(offset And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_FLOW_CAL, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK
    End Function

    Public Function ReadCOAverage() As Integer
        Dim xByteBufferRead(3) As Byte
        Dim myint As Integer


        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_CO_AVERAGE, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
        Else
            myint = 0
        End If

        Return myint
    End Function
    Public Function ReadCO2Raw() As Integer
        Dim xByteBufferRead(3) As Byte
        Dim myint As Integer

        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_CO2_RAW, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
        Else
            myint = 0
        End If

        Return myint
    End Function

    'Read all the calibration parameters currently set for the machine
    Public Function ReadCalibrationInfo(<System.Runtime.InteropServices.Out()> ByRef flowSlope As Integer, <System.Runtime.InteropServices.Out()> ByRef flowOffset As Integer, <System.Runtime.InteropServices.Out()> ByRef coSlope As Integer, <System.Runtime.InteropServices.Out()> ByRef coOffset As Integer, <System.Runtime.InteropServices.Out()> ByRef port1FlowRate As Integer, <System.Runtime.InteropServices.Out()> ByRef port2FlowRate As Integer, <System.Runtime.InteropServices.Out()> ByRef dewpointSlope As Integer, <System.Runtime.InteropServices.Out()> ByRef dewpointOffset As Integer) As Boolean

        ' Layout after ACK and code: flow slope 4, flow offset 2, CO slope 2, CO offset 1, port 1
        ' and port 2 rates 4 each, dewpoint slope and offset 4 each. 2 + 25 = 27.
        Dim xByteBufferRead(26) As Byte     'Size of the response packet is 27 bytes
        Dim retOK As Boolean = False

        ' Zeroed first so a failed read returns zeros.
        flowSlope = 0
        flowOffset = 0
        coSlope = 0
        coOffset = 0
        port1FlowRate = 0
        port2FlowRate = 0
        dewpointSlope = 0
        dewpointOffset = 0

        If Me.sendF5CommandPacket(27, 27, MESSAGE_CODES.CMD_GET_CALIBRATION_PARAMETERS, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES) Then 'sendF5CommandPacket will return FALSE if read fails

            ' The top byte shifts into the sign bit, so a first byte of 0x80 or more reads back
            ' negative, matching the two's complement the Set methods send.
            flowSlope = (CType(xByteBufferRead(2), Integer) << 24) + (CType(xByteBufferRead(3), Integer) << 16) + (CType(xByteBufferRead(4), Integer) << 8) + xByteBufferRead(5)
            ' The 16-bit and 8-bit fields always come back non-negative.
            flowOffset = (CType(xByteBufferRead(6), Integer) << 8) + xByteBufferRead(7)

            coSlope = (CType(xByteBufferRead(8), Integer) << 8) + xByteBufferRead(9)
            coOffset = xByteBufferRead(10)

            port1FlowRate = (CType(xByteBufferRead(11), Integer) << 24) + (CType(xByteBufferRead(12), Integer) << 16) + (CType(xByteBufferRead(13), Integer) << 8) + xByteBufferRead(14)
            port2FlowRate = (CType(xByteBufferRead(15), Integer) << 24) + (CType(xByteBufferRead(16), Integer) << 16) + (CType(xByteBufferRead(17), Integer) << 8) + xByteBufferRead(18)

            dewpointSlope = (CType(xByteBufferRead(19), Integer) << 24) + (CType(xByteBufferRead(20), Integer) << 16) + (CType(xByteBufferRead(21), Integer) << 8) + xByteBufferRead(22)
            dewpointOffset = (CType(xByteBufferRead(23), Integer) << 24) + (CType(xByteBufferRead(24), Integer) << 16) + (CType(xByteBufferRead(25), Integer) << 8) + xByteBufferRead(26)

            retOK = True

        End If

        Return retOK

    End Function

    Public Function SetCOCalibration(ByVal slope As Integer, ByVal offset As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(2) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = CType((slope >> 8) And &HFF, Byte)
        xByteBufferWrite(1) = CType(slope And &HFF, Byte)
        ' Offset is one byte, so only 0–255 round-trips; the slope is 16-bit.
        xByteBufferWrite(2) = CType(offset And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO_CAL, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    Public Function SetCO2Calibration(ByVal val As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(3) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        ' Sends val as four ASCII characters, right-aligned with leading spaces. 400 gives " 400",
        ' 5 gives "   5", 1234 gives "1234", and zero or negative gives "   1". Expects 0–9999; a
        ' thousands digit above 9 is not a digit character.
        Dim d_1000, d_100, d_10, d_1 As Byte
        Dim digitWritten As Boolean = False

        If val >= 1000 Then
            d_1000 = CType(val \ 1000, Byte)
            xByteBufferWrite(0) = CType(d_1000 + 48, Byte)
            val -= d_1000 * 1000
            digitWritten = True
        Else
            xByteBufferWrite(0) = 32
        End If
        ' digitWritten forces inner zeros once a higher digit is written, so 1005 gives "1005" rather
        ' than "1  5".
        If val >= 100 OrElse digitWritten Then
            d_100 = CType(val \ 100, Byte)
            xByteBufferWrite(1) = CType(d_100 + 48, Byte)
            val -= d_100 * 100
            digitWritten = True
        Else
            xByteBufferWrite(1) = 32
        End If
        If val >= 10 OrElse digitWritten Then
            d_10 = CType(val \ 10, Byte)
            xByteBufferWrite(2) = CType(d_10 + 48, Byte)
            val -= d_10 * 10
            digitWritten = True
        Else
            xByteBufferWrite(2) = 32
        End If
        If val >= 1 OrElse digitWritten Then
            d_1 = CType(val, Byte)
            xByteBufferWrite(3) = CType(d_1 + 48, Byte)
        Else
            xByteBufferWrite(3) = 49     '1
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_CAL_AIR, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    'Code to handle the CO2 calibration record parameters
    Public Function AddCO2CalRecord(ByVal reading As Integer, ByVal cal_val As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(9) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        Dim dd, mm, yy, hh, nn, ss As Integer

        'Get the current date/time
        Dim td As DateTime = DateTime.Now

        'Extract the content of the DateTime for delivery to the F5E
        dd = td.Day : mm = td.Month : yy = td.Year - 2000
        hh = td.Hour : nn = td.Minute : ss = td.Second

        ' PC local time. The year is an offset from 2000 in one byte, so only 2000–2255 fit.
        xByteBufferWrite(0) = CType(dd, Byte)       'Day
        xByteBufferWrite(1) = CType(mm, Byte)       'Month
        xByteBufferWrite(2) = CType(yy, Byte)       'Year
        xByteBufferWrite(3) = CType(hh, Byte)       'Hours
        xByteBufferWrite(4) = CType(nn, Byte)       'Minutes
        xByteBufferWrite(5) = CType(ss, Byte)       'Seconds

        ' Big-endian 16-bit, read back in the same order by GetCO2CalRecords.
        xByteBufferWrite(6) = CType(reading >> 8 And &HFF, Byte)
        xByteBufferWrite(7) = CType(reading And &HFF, Byte)
        xByteBufferWrite(8) = CType(cal_val >> 8 And &HFF, Byte)
        xByteBufferWrite(9) = CType(cal_val And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_ADD_CO2_CAL_RECORD, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    'Retrieve all CO2 sensor calibration records and give back start date/time, sensor reading and calibration value (expected)
    Public Function GetCO2CalRecords(ByRef numFound As Integer, ByRef DateTimes() As Date, ByRef Readings() As Integer, ByRef CalVals() As Integer, ByRef TestsSinceLastCal() As Integer) As Boolean

        ' Byte 2 is the record count, and records follow from index 3. A record is 10 bytes: day,
        ' month, year − 2000, hour, minute, second, 16-bit reading, 16-bit cal value. From
        ' firmware 1.19 (119) it is 11 bytes, with a one-byte test count. 103 = 3 + 10 × 10 and 113 = 3 +
        ' 10 × 11, so one reply carries up to ten records.
        Dim xByteBufferRead(112) As Byte      'Response from F5E

        Dim dd, mm, yy, hh, nn, ss As Integer
        Dim idx As Integer = 3
        Dim reading As Integer
        Dim cal_val As Integer
        Dim testCount As Integer      '1.19
        Dim numBytes As Integer = 103   'Default size of the response packet (1.18 etc)

        Dim dt As DateTime = DateTime.MinValue

        ' The threshold here is 119, unlike the 124 used by the sensor and test readers.
        If f5ESWVersion >= 119 Then
            numBytes = 113  'Size of response is bigger as it contains the 'tests since last cal' (1.19+)
        End If

        Dim retOK As Boolean = Me.sendF5CommandPacket(numBytes, numBytes, MESSAGE_CODES.CMD_GET_CO2_CAL_RECORDS, xByteBufferRead, Nothing, 1500, DEFAULT_RETRIES)

        If retOK Then

            ' The caller's arrays must have at least numFound elements; they are filled in place.
            numFound = xByteBufferRead(2)

            For i As Integer = 0 To numFound - 1
                dd = xByteBufferRead(idx) : idx += 1
                mm = xByteBufferRead(idx) : idx += 1
                yy = xByteBufferRead(idx) : idx += 1 : yy += 2000
                hh = xByteBufferRead(idx) : idx += 1
                nn = xByteBufferRead(idx) : idx += 1
                ss = xByteBufferRead(idx) : idx += 1
                ' An impossible date in any record returns False, and earlier records are already
                ' written to the arrays.
                Try
                    dt = New DateTime(yy, mm, dd, hh, nn, ss)
                Catch
                    Return False
                End Try
                reading = xByteBufferRead(idx) * 256 + xByteBufferRead(idx + 1) : idx += 2
                cal_val = xByteBufferRead(idx) * 256 + xByteBufferRead(idx + 1) : idx += 2
                If f5ESWVersion >= 119 Then
                    testCount = xByteBufferRead(idx) : idx += 1
                    TestsSinceLastCal(i) = testCount
                Else
                    ' -1 marks firmware that does not store the test count.
                    TestsSinceLastCal(i) = -1
                End If
                DateTimes(i) = dt
                Readings(i) = reading
                CalVals(i) = cal_val
            Next

        End If

        Return retOK

    End Function

    'Set the CO2 expected/actual readings for the calibration (it takes two parameters)
    Public Function SetCO2CalibrationFine(ByVal measured As Integer, ByVal expected As Integer) As Boolean

        ' Two four-character fields: measured in bytes 0–3 and expected in bytes 4–7. Each is
        ' formatted as in SetCO2Calibration, right-aligned with "   1" for zero.
        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(7) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        Dim d_1000, d_100, d_10, d_1 As Byte
        Dim digitWritten As Boolean = False

        'The first block is the measured value
        If measured >= 1000 Then
            d_1000 = CType(measured \ 1000, Byte)
            xByteBufferWrite(0) = CType(d_1000 + 48, Byte)
            measured -= d_1000 * 1000
            digitWritten = True
        Else
            xByteBufferWrite(0) = 32
        End If
        If measured >= 100 OrElse digitWritten Then
            d_100 = CType(measured \ 100, Byte)
            xByteBufferWrite(1) = CType(d_100 + 48, Byte)
            measured -= d_100 * 100
            digitWritten = True
        Else
            xByteBufferWrite(1) = 32
        End If
        If measured >= 10 OrElse digitWritten Then
            d_10 = CType(measured \ 10, Byte)
            xByteBufferWrite(2) = CType(d_10 + 48, Byte)
            measured -= d_10 * 10
            digitWritten = True
        Else
            xByteBufferWrite(2) = 32
        End If
        If measured >= 1 OrElse digitWritten Then
            d_1 = CType(measured, Byte)
            xByteBufferWrite(3) = CType(d_1 + 48, Byte)
        Else
            xByteBufferWrite(3) = 49     '1
        End If

        ' Reset so the expected value is padded independently of the measured one.
        digitWritten = False

        'The second block is the expected value
        If expected >= 1000 Then
            d_1000 = CType(expected \ 1000, Byte)
            xByteBufferWrite(4) = CType(d_1000 + 48, Byte)
            expected -= d_1000 * 1000
            digitWritten = True
        Else
            xByteBufferWrite(4) = 32
        End If
        If expected >= 100 OrElse digitWritten Then
            d_100 = CType(expected \ 100, Byte)
            xByteBufferWrite(5) = CType(d_100 + 48, Byte)
            expected -= d_100 * 100
            digitWritten = True
        Else
            xByteBufferWrite(5) = 32
        End If
        If expected >= 10 OrElse digitWritten Then
            d_10 = CType(expected \ 10, Byte)
            xByteBufferWrite(6) = CType(d_10 + 48, Byte)
            expected -= d_10 * 10
            digitWritten = True
        Else
            xByteBufferWrite(6) = 32
        End If
        If expected >= 1 OrElse digitWritten Then
            d_1 = CType(expected, Byte)
            xByteBufferWrite(7) = CType(d_1 + 48, Byte)
        Else
            xByteBufferWrite(7) = 49     '1
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_CAL_FINE, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)


        ' The power cycle runs whether or not the command succeeded; the result reflects only the
        ' calibration command.
        Me.SetSensorsPower(False)
        System.Threading.Thread.Sleep(500)
        Me.SetSensorsPower(True)

        Return retOK

    End Function


    Public Function SetCalDefaults() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CAL_DEFAULTS, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    Public Function SetPortCalibration(ByVal port1 As Integer, ByVal port2 As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(7) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = CType((port1 >> 24) And &HFF, Byte)
        xByteBufferWrite(1) = CType((port1 >> 16) And &HFF, Byte)
        xByteBufferWrite(2) = CType((port1 >> 8) And &HFF, Byte)
        xByteBufferWrite(3) = CType(port1 And &HFF, Byte)
        xByteBufferWrite(4) = CType((port2 >> 24) And &HFF, Byte)
        xByteBufferWrite(5) = CType((port2 >> 16) And &HFF, Byte)
        xByteBufferWrite(6) = CType((port2 >> 8) And &HFF, Byte)
        xByteBufferWrite(7) = CType(port2 And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_PORT_CAL, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK
    End Function

    Public Function SetFan(ByVal [on] As Boolean) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        If [on] Then
            xByteBufferWrite(0) = 1
        Else
            xByteBufferWrite(0) = 0
        End If

        ' The 100 ms deadline covers the CTS wait, all resends and the reply.
        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_FAN, xByteBufferRead, xByteBufferWrite, 100, DEFAULT_RETRIES)
        Return retOK

    End Function

    Public Function SetSolenoids(ByVal solCode As SOLENOIDS, ByVal [on] As Boolean) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(1) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        ' solCode goes as its numeric value in one byte, followed by 1 or 0 for on.
        xByteBufferWrite(0) = CType(solCode, Byte)

        If [on] Then
            xByteBufferWrite(1) = 1
        Else
            xByteBufferWrite(1) = 0
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_SOLENOIDS, xByteBufferRead, xByteBufferWrite, 100, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function SetStandards(ByVal standards As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(1) As Byte      'Command to send to F5E
        Dim retOK As Boolean = False

        ' 16-bit big-endian, the form ReadAllowedStandards returns; that method returns 0 on
        ' failure.
        xByteBufferWrite(0) = CType((standards >> 8) And &HFF, Byte)
        xByteBufferWrite(1) = CType(standards And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_ALLOWED_STANDARDS, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function SetRelay(ByVal [on] As Boolean) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        If [on] Then
            xByteBufferWrite(0) = 1
        Else
            xByteBufferWrite(0) = 0
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_RELAY, xByteBufferRead, xByteBufferWrite, 100, DEFAULT_RETRIES)
        Return retOK

    End Function
    Public Function ResetF5E() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        ' The 100 ms deadline covers the CTS wait, all resends and the reply.
        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_RESET, xByteBufferRead, Nothing, 100, DEFAULT_RETRIES)
        Return retOK
    End Function

    ''' <summary>
    ''' set the system clock to current date/time
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDateTime() As Boolean

        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(5) As Byte
        Dim retOK As Boolean = False

        Dim dd, mm, yy, hh, nn, ss As Integer

        'Get the current date/time
        Dim td As DateTime = DateTime.Now

        'Extract the content of the DateTime for delivery to the F5E
        dd = td.Day : mm = td.Month : yy = td.Year - 2000
        hh = td.Hour : nn = td.Minute : ss = td.Second

        ' One byte per field. The year is an offset from 2000, so 2024 goes as 24 and only
        ' 2000–2255 fit.
        xByteBufferWrite(0) = CType(dd, Byte)
        xByteBufferWrite(1) = CType(mm, Byte)
        xByteBufferWrite(2) = CType(yy, Byte)
        xByteBufferWrite(3) = CType(hh, Byte)
        xByteBufferWrite(4) = CType(nn, Byte)
        xByteBufferWrite(5) = CType(ss, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DATETIME, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)
        Return retOK

    End Function

    ''' <summary>
    ''' Set the system clock to a particular date/time
    ''' </summary>
    ''' <param name="datetime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDateTime(ByVal datetime As DateTime) As Boolean

        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(5) As Byte
        Dim retOK As Boolean = False

        Dim dd, mm, yy, hh, nn, ss As Integer

        'Extract the content of the DateTime for delivery to the F5E
        dd = datetime.Day : mm = datetime.Month : yy = datetime.Year - 2000
        hh = datetime.Hour : nn = datetime.Minute : ss = datetime.Second

        xByteBufferWrite(0) = CType(dd, Byte)
        xByteBufferWrite(1) = CType(mm, Byte)
        xByteBufferWrite(2) = CType(yy, Byte)
        xByteBufferWrite(3) = CType(hh, Byte)
        xByteBufferWrite(4) = CType(nn, Byte)
        xByteBufferWrite(5) = CType(ss, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DATETIME, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)
        Return retOK

    End Function

    ''' <summary>
    ''' Set calibration date as the same day (but at time 0000) as RTCC date
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCalDate() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CALDATE, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    Public Function SetHWVer(ByVal Maj As Integer, ByVal Min As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(1) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = CType(Maj, Byte)
        xByteBufferWrite(1) = CType(Min, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_HW_VERSION, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        If retOK Then
            ' Cached as major × 100 + minor, the same form ReadHWVersion produces, so the LCD
            ' methods follow the new value without a re-read. 4, 0 gives 400.
            f5EHWVersion = (Maj * 100) + Min
        End If

        Return retOK
    End Function
    Public Function SetSerial(ByVal serial As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(1) As Byte
        Dim retOK As Boolean = False

        ' 16-bit big-endian, the width GetSerial reads back.
        xByteBufferWrite(0) = CType((serial >> 8) And &HFF, Byte)
        xByteBufferWrite(1) = CType(serial And &HFF, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_SERIAL, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)
        Return retOK

    End Function

    Public Function GetSerial() As Integer

        Dim xByteBufferRead(3) As Byte
        Dim myint As Integer = 0

        ' The 50 ms deadline covers the CTS wait, all resends and the reply. 0 is returned on
        ' failure as well as for serial 0.
        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_SERIAL, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
        End If

        Return myint
    End Function


    Public Function SetCO2Filter(ByVal filter As Integer) As Boolean

        ' Three ASCII characters, right-aligned: 5 gives "  5", 25 gives " 25". Expects 0–999.
        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(2) As Byte
        Dim retOK As Boolean = False

        Dim d_100, d_10 As Byte
        Dim digitWritten As Boolean = False

        If filter >= 100 Then
            d_100 = CType(filter \ 100, Byte)
            xByteBufferWrite(0) = CType(d_100 + 48, Byte)
            filter -= d_100 * 100
            digitWritten = True
        Else
            xByteBufferWrite(0) = 32
        End If
        If filter >= 10 OrElse digitWritten Then
            d_10 = CType(filter \ 10, Byte)
            xByteBufferWrite(1) = CType(d_10 + 48, Byte)
            filter -= d_10 * 10
            digitWritten = True
        Else
            xByteBufferWrite(1) = 32
        End If
        ' The units position is always a digit, so 0 is sent as "  0", unlike the "1" fallback of
        ' the CO2 calibration writers.
        xByteBufferWrite(2) = CType(filter + 48, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_FILTER, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function SetCO2ManualZero(ByVal zero As Integer) As Boolean

        ' Five ASCII characters, right-aligned: 400 gives "  400", 12345 gives "12345". Expects
        ' 0–99999.
        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(4) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        Dim d_10000, d_1000, d_100, d_10 As Byte
        Dim digitWritten As Boolean = False

        If zero >= 10000 Then
            d_10000 = CType(zero \ 10000, Byte)
            xByteBufferWrite(0) = CType(d_10000 + 48, Byte)
            zero -= d_10000 * 10000
            digitWritten = True
        Else
            xByteBufferWrite(0) = 32
        End If
        If zero >= 1000 OrElse digitWritten Then
            d_1000 = CType(zero \ 1000, Byte)
            xByteBufferWrite(1) = CType(d_1000 + 48, Byte)
            zero -= d_1000 * 1000
            digitWritten = True
        Else
            xByteBufferWrite(1) = 32
        End If
        If zero >= 100 OrElse digitWritten Then
            d_100 = CType(zero \ 100, Byte)
            xByteBufferWrite(2) = CType(d_100 + 48, Byte)
            zero -= d_100 * 100
            digitWritten = True
        Else
            xByteBufferWrite(2) = 32
        End If
        If zero >= 10 OrElse digitWritten Then
            d_10 = CType(zero \ 10, Byte)
            xByteBufferWrite(3) = CType(d_10 + 48, Byte)
            zero -= d_10 * 10
            digitWritten = True
        Else
            xByteBufferWrite(3) = 32
        End If
        xByteBufferWrite(4) = CType(zero + 48, Byte)

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_MANUAL_ZERO, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function
    ''' <summary>
    ''' Set H2O type
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetH2OCode(ByVal code As Byte) As Boolean

        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(0) As Byte
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = code

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DEWPOINT_EXTENDED, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    ''' <summary>
    ''' Get H2O type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetH2OCode() As Byte

        Dim xByteBufferRead(2) As Byte
        Dim theCode As Byte = 0

        Dim retOK As Boolean = Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_GET_DEWPOINT_EXTENDED, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            theCode = xByteBufferRead(2)
        End If

        Return theCode
    End Function

    ''' <summary>
    ''' Enable of disable H2O "at pressure"
    ''' </summary>
    ''' <param name="at_pressure"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDewpointIsAtPressure(ByVal at_pressure As Boolean) As Boolean

        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(0) As Byte
        Dim retOK As Boolean = False

        If at_pressure Then
            xByteBufferWrite(0) = 1
        Else
            xByteBufferWrite(0) = 0
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DEWPOINT_IS_AT_PRESSURE, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    ''' <summary>
    ''' Read if H2O is "at pressure"
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDewpointIsAtPressure() As Boolean

        Dim xByteBufferRead(2) As Byte
        Dim retOK As Boolean = False
        Dim isAtPressure As Boolean = False

        retOK = Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_GET_DEWPOINT_IS_AT_PRESSURE, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)

        If retOK Then

            If xByteBufferRead(2) = 1 Then
                isAtPressure = True
            End If
        End If

        Return isAtPressure

    End Function


    ''' <summary>
    ''' Set single/dual CO sensor capability
    ''' </summary>
    ''' <param name="dual"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDualCOCapability(ByVal dual As Boolean) As Boolean

        Dim xByteBufferRead(3) As Byte
        Dim xByteBufferWrite(0) As Byte
        Dim retOK As Boolean = False

        If dual Then
            xByteBufferWrite(0) = 1
        Else
            xByteBufferWrite(0) = 0
        End If

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_DUAL_CO_CAPABILITY, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function


    ''' <summary>
    ''' Read if CO section is single or dual
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDualCOCapability() As Boolean

        Dim xByteBufferRead(2) As Byte
        Dim retOK As Boolean = False
        Dim isAtDual As Boolean = False

        retOK = Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_GET_DUAL_CO_CAPABILITY, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)

        If retOK Then

            If xByteBufferRead(2) = 1 Then
                isAtDual = True
            End If
        End If

        Return isAtDual

    End Function


    Public Function GetTotalNumTests() As Integer

        Dim xByteBufferRead(3) As Byte
        Dim myint As Integer = 0

        ' 0 on failure, the same as a unit that has done no tests.
        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_TOTAL_TESTS, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
        End If

        Return myint
    End Function
    ''' <summary>
    ''' Returns True if the connected unit answers the total tests request
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIsPointTester() As Boolean

        Dim xByteBufferRead(3) As Byte

        ' Any valid reply to the total-tests request counts as True; the count itself is ignored.
        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_TOTAL_TESTS, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then
            Return True
        End If
        Return False
    End Function

    Public Function GetNumTestsStored() As Integer

        Dim xByteBufferRead(2) As Byte
        Dim myint As Integer = 0

        ' Single byte, so 0–255. The test readers send the test number as one byte as well.
        Dim retOK As Boolean = Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_GET_NUM_TESTS_STORED, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2)
        Else
            myint = 0
        End If

        Return myint
    End Function

    ''' <summary>
    ''' Read a series of report test codes from 1 (most recent) to Numtestsstored (oldest).  Each test consists of 4 bytes and is converted to a
    ''' hex string for ease of interpretation at the PC.  All tests are read back in ascending order (starting with most recent)
    ''' </summary>
    ''' <param name="testNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTestDateTimeCodedString(ByVal testNumber As Integer) As String

        Dim xByteBufferRead(5) As Byte
        Dim myint As Integer = 0

        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        xByteBufferWrite(0) = CType(testNumber, Byte)

        Dim retOK As Boolean = Me.sendF5CommandPacket(6, 6, MESSAGE_CODES.CMD_GET_TEST_DATE_TIME, xByteBufferRead, xByteBufferWrite, 500, DEFAULT_RETRIES)
        If retOK Then

            myint = (CType(xByteBufferRead(2), Integer) << 24) + (CType(xByteBufferRead(3), Integer) << 16) + (CType(xByteBufferRead(4), Integer) << 8) + xByteBufferRead(5)
        End If

        ' Upper-case hex without leading zeros: 0x01020304 gives "1020304", and a failed read
        ' gives "0". With the first byte at 0x80 or above the value is negative and prints as
        ' eight digits of its two's complement.
        Dim retCodeString As String = myint.ToString("X")

        Return retCodeString
    End Function


    Public Function GetCalDate() As DateTime

        Dim xByteBufferRead(4) As Byte
        Dim dd, MM, YY As Integer

        Dim calDate As DateTime = DateTime.MinValue

        Dim retOK As Boolean = Me.sendF5CommandPacket(5, 5, MESSAGE_CODES.CMD_GET_CALDATE, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)

        If retOK Then
            dd = xByteBufferRead(2) : MM = xByteBufferRead(3) : YY = xByteBufferRead(4) : YY += 2000
            ' Time is always 00:00. Unlike GetCO2CalRecords, nothing catches the exception the
            ' DateTime constructor throws for an impossible day or month. A failed read returns
            ' DateTime.MinValue.
            calDate = New DateTime(YY, MM, dd, 0, 0, 0)

        End If

        Return calDate

    End Function

    ''' <summary>
    ''' Read all parameters associated with a test
    ''' </summary>
    ''' <param name="testNumber"></param>
    ''' <param name="TestDate">$$$</param>
    ''' <param name="TestType">Code indicating which test was done</param>
    ''' <param name="AirTemp"></param>
    ''' <param name="AmbTemp"></param>
    ''' <param name="Dewpoint"></param>
    ''' <param name="Pressure"></param>
    ''' <param name="Flow"></param>
    ''' <param name="OilTime"></param>
    ''' <param name="UseOilImpactor"></param>
    ''' <param name="OilResult">NOT SURE IF RELEVANT ANY MORE - CAN ONLY BE OIL?</param>
    ''' <param name="WaterResult">NOT SURE IF RELEVANT ANY MORE</param>
    ''' <param name="CO2Result">NOT SURE IF RELEVANT ANY MORE</param>
    ''' <param name="COResult">NOT SURE IF RELEVANT ANY MORE</param>
    ''' <param name="TubeResult">NOT SURE IF RELEVANT ANY MORE</param>
    ''' <param name="AirSource"></param>
    ''' <param name="PassFail"></param>
    ''' <param name="Location">$$$</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTestValues(ByVal testNumber As Integer, ByRef TestDate As DateTime, ByRef TestType As Integer,
                                  ByRef AirTemp As Single, ByRef AmbTemp As Single, ByRef Dewpoint As Single, ByRef Oxygen As Single, ByRef Pressure As Single,
                                  ByRef SystemPressure As Single, ByRef UseSystemPressure As Boolean, ByRef Flow As Single,
                                  ByRef OilTime As UInt16, ByRef UseOilImpactor As Boolean, ByRef OilResult As Byte,
                                  ByRef WaterResult As UInt16, ByRef CO2Result As UInt16, ByRef COResult As Single, ByRef TubeResult As Integer,
                                  ByRef Spare2Result As Integer, ByRef Spare3Result As Integer, ByRef Spare4Result As Integer, ByRef Spare5Result As Integer,
                                  ByRef AirSource As Byte, ByRef PassFail As Boolean, ByRef Standard As Integer, ByRef Location As String) As Boolean

        Dim xByteBufferRead(64) As Byte
        Dim myint As Integer = 0

        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        Dim dd, MM, YY, i As Integer
        Dim retCode As Boolean
        ' 65 bytes up to firmware 124: fixed fields to byte 31, four spare words at 32–39, air
        ' source 40, pass/fail 41, standard 42, location length 43, location at 44–64. Above 124
        ' the spares are absent, giving 57 bytes and a location from byte 36.
        Dim numBytes As Integer = 65
        retCode = False
        xByteBufferWrite(0) = CType(testNumber, Byte)

        ' Same 124 threshold as ReadSensorValues; depends on ReadFWVersion having run.
        If f5ESWVersion > 124 Then
            numBytes = 57       'Smaller response packet (without the spare results) for newer versions of software
        End If

        If Me.sendF5CommandPacket(numBytes, numBytes, MESSAGE_CODES.CMD_GET_TEST_DETAILS, xByteBufferRead, xByteBufferWrite, 500, DEFAULT_RETRIES) Then

            'We are assuming a precise content and therefore size for this data

            dd = xByteBufferRead(2) : MM = xByteBufferRead(3) : YY = xByteBufferRead(4) : YY += 2000
            ' Date only, at midnight; an impossible date throws from the DateTime constructor.
            TestDate = New DateTime(YY, MM, dd, 0, 0, 0)

            TestType = xByteBufferRead(5)
            AirTemp = xByteBufferRead(6)
            AmbTemp = xByteBufferRead(7)

            ' Tenths regardless of firmware, unlike the live dewpoint reading.
            myint = xByteBufferRead(9) * 256 + xByteBufferRead(10)
            If xByteBufferRead(8) = 45 Then
                myint = -myint
            End If
            Dewpoint = myint : Dewpoint = Dewpoint / 10

            myint = xByteBufferRead(11) * 256 + xByteBufferRead(12)
            Oxygen = myint : Oxygen = Oxygen / 10

            myint = xByteBufferRead(13) * 256 + xByteBufferRead(14)
            Pressure = myint : Pressure = Pressure / 100

            myint = xByteBufferRead(15) * 256 + xByteBufferRead(16)
            SystemPressure = myint : SystemPressure = SystemPressure / 100

            If xByteBufferRead(17) = 0 Then
                UseSystemPressure = False
            Else
                UseSystemPressure = True
            End If

            myint = xByteBufferRead(18) * 256 + xByteBufferRead(19) : Flow = myint

            myint = xByteBufferRead(20) * 256 + xByteBufferRead(21) : OilTime = CType(myint, UInt16)

            If xByteBufferRead(22) = 0 Then
                UseOilImpactor = False
            Else
                UseOilImpactor = True
            End If

            OilResult = xByteBufferRead(23)

            myint = xByteBufferRead(24) * 256 + xByteBufferRead(25) : WaterResult = CType(myint, UInt16)
            myint = xByteBufferRead(26) * 256 + xByteBufferRead(27) : CO2Result = CType(myint, UInt16)

            myint = xByteBufferRead(28) * 256 + xByteBufferRead(29) : COResult = myint
            COResult = COResult / 10

            myint = xByteBufferRead(30) * 256 + xByteBufferRead(31) : TubeResult = myint

            i = 32
            ' Same split as the size check above. On newer firmware the spare outputs keep the
            ' caller's values.
            If f5ESWVersion < 125 Then
                myint = xByteBufferRead(i) * 256 + xByteBufferRead(i + 1)
                Spare2Result = myint
                i += 2
                myint = xByteBufferRead(i) * 256 + xByteBufferRead(i + 1)
                Spare3Result = myint
                i += 2
                myint = xByteBufferRead(i) * 256 + xByteBufferRead(i + 1)
                Spare4Result = myint
                i += 2
                myint = xByteBufferRead(i) * 256 + xByteBufferRead(i + 1)
                Spare5Result = myint
                i += 2
            End If

            AirSource = xByteBufferRead(i) : i += 1

            If xByteBufferRead(i) = 0 Then
                PassFail = False
            Else
                PassFail = True
            End If
            i += 1
            Standard = xByteBufferRead(i) : i += 1

            Location = ""
            Dim LocLen As Integer = xByteBufferRead(i) : i += 1
            ' Capped at 21, the space both layouts reserve, so a bad length byte cannot read past
            ' the reply.
            LocLen = Math.Min(LocLen, 21)
            For idx As Integer = 0 To LocLen - 1
                ' One char per byte, so only single-byte characters come through unchanged.
                Location &= ChrW(xByteBufferRead(i + idx))
            Next

            retCode = True
        Else

            TestDate = DateTime.MinValue
            TestType = 0
            AirTemp = 0.0
            AmbTemp = 0.0
            Dewpoint = 0.0
            Oxygen = 0.0
            Pressure = 0.0
            SystemPressure = 0.0
            UseSystemPressure = False
            Flow = 0.0

            OilTime = 0
            UseOilImpactor = False
            OilResult = 0

            WaterResult = 0
            CO2Result = 0
            COResult = 0.0
            TubeResult = 0
            Spare2Result = 0
            Spare3Result = 0
            Spare4Result = 0
            Spare5Result = 0
            AirSource = 0

            PassFail = False

            Standard = 0
            Location = DriverDefaults.NoLocation

            retCode = False

        End If


        Return retCode
    End Function

    'the logo is sent as a ~1350 bytes
    Public Function GetCertificateLogoAsStream() As IO.Stream

        ' 1354 bytes: ACK, code, then 1352 bytes of logo data.
        Dim xByteBufferRead(1353) As Byte      'Response from F5E
        Dim xByteBufferImage(1351) As Byte   'Memory stream
        Dim retStream As IO.Stream = Nothing
        Dim retOK As Boolean
        Dim i As Integer

        retOK = Me.sendF5CommandPacket(1354, 1354, MESSAGE_CODES.CMD_GET_TEST_LOGO, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)
        ' Nothing is returned on failure.
        If Not retOK Then Return retStream

        For i = 0 To xByteBufferImage.Length - 1
            xByteBufferImage(i) = xByteBufferRead(i + 2)
        Next i

        ' A MemoryStream over the copied bytes, positioned at 0.
        retStream = New IO.MemoryStream(xByteBufferImage)

        Return retStream

    End Function

    'Factory-only operations on F5E
    Public Function ResetTotalNumTests() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_RESET_TOTAL_TESTS, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function ResetCO2CalRecords() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_RESET_CO2_CAL_RECORDS, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)

        Return retOK

    End Function

    Public Function ReadCO2ExtendedValues(ByRef reference As Integer, ByRef actual As Integer, ByRef temperature As Integer) As Boolean

        Dim xByteBufferRead(38) As Byte      'Response from F5E block is 39 bytes vs others being 24
        Dim retOK As Boolean = False
        Dim wordval As Integer

        retOK = Me.sendF5CommandPacket(39, 39, MESSAGE_CODES.CMD_READ_CO2_EXTENDED_VALUES, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)

        If retOK Then 'sendF5CommandPacket will set retOK to FALSE if read fails

            'Extract the V=<value> section (bytes 4-8, MSB first)
            wordval = (xByteBufferRead(4) - 48)
            wordval *= 10
            wordval += xByteBufferRead(5) - 48
            wordval *= 10
            wordval += xByteBufferRead(6) - 48
            wordval *= 10
            wordval += xByteBufferRead(7) - 48
            wordval *= 10
            wordval += xByteBufferRead(8) - 48
            reference = wordval

            'Extract the Z=<value> section (bytes 14-18, MSB first)
            wordval = (xByteBufferRead(14) - 48)
            wordval *= 10
            wordval += xByteBufferRead(15) - 48
            wordval *= 10
            wordval += xByteBufferRead(16) - 48
            wordval *= 10
            wordval += xByteBufferRead(17) - 48
            wordval *= 10
            wordval += xByteBufferRead(18) - 48
            actual = wordval

            'Extract the T=<value> section (bytes 24-28, MSB first)
            wordval = (xByteBufferRead(24) - 48)
            wordval *= 10
            wordval += xByteBufferRead(25) - 48
            wordval *= 10
            wordval += xByteBufferRead(26) - 48
            wordval *= 10
            wordval += xByteBufferRead(27) - 48
            wordval *= 10
            wordval += xByteBufferRead(28) - 48
            temperature = wordval
        End If


        Return retOK

    End Function


    'New EEprom functions
    ''' <summary>
    ''' Tell the F5 that we are about to update the certificate logo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LogoStartProgram() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_LOGO_START_WRITE, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)

        Return retOK

    End Function

    ''' <summary>
    ''' Send a block of logo data to the F5 - return TRUE when the block was acknowledged
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <param name="numBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LogoDoProgram(ByVal bytes() As Byte, ByVal numBytes As Integer) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        ' Payload is always 101 bytes: a length byte and up to 100 data bytes, zero-padded.
        ' numBytes must be 0–100.
        Dim xByteBufferWrite(100) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False
        Dim i As Integer

        'Clear out the buffer
        For i = 0 To xByteBufferWrite.Length - 1
            xByteBufferWrite(i) = 0
        Next i
        xByteBufferWrite(0) = CType((numBytes And &HFF), Byte)
        For i = 0 To numBytes - 1
            xByteBufferWrite(i + 1) = bytes(i)
        Next i

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_LOGO_CONTINUE_WRITE, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        If retOK Then

            ' Success needs ACK followed by the code of CMD_LOGO_CONTINUE_WRITE echoed back.
            retOK = (xByteBufferRead(0) = ACK AndAlso xByteBufferRead(1) = MESSAGE_CODES.CMD_LOGO_CONTINUE_WRITE)
        End If

        Return retOK

    End Function

    Public Function LCDStartProgram() As Boolean
        Dim xByteBufferRead(3) As Byte      'Response from F5E

        Dim retOK As Boolean = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_LCD_START_PROG, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)


        ' Hardware 400 and above: the host switches to 230400 baud, then waits 1 s before any
        ' chunk. And also runs SetBaudRate when the command failed. With f5EHWVersion at 0 the
        ' older path is used.
        If Me.f5EHWVersion >= 400 Then
            retOK = retOK And Me.theFTDIDriver.SetBaudRate(FTDI232Driver.BAUD_RATE.FT_BAUD_230400)
            System.Threading.Thread.Sleep(1000)
        End If

        Return retOK
    End Function


    Public Function LCDEndProgram() As Boolean
        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False
        Dim xByteBufferWrite(54) As Byte     'Command to send to F5E
        Dim i As Integer
        ' Hardware 400 and above: the host returns to 115200 baud, not the rate passed to Open,
        ' and sends 55 bytes of 0x1B. If nothing arrives within 500 ms they are sent once more,
        ' and the reply is checked for 06 1B 06 at its start.
        If Me.f5EHWVersion >= 400 Then

            'HW Revision 4.0 , strange LCD Programmer behaviour
            System.Threading.Thread.Sleep(100)
            Me.theFTDIDriver.SetBaudRate(FTDI232Driver.BAUD_RATE.FT_BAUD_115200)

            For i = 0 To 54
                xByteBufferWrite(i) = ESC
            Next

            Me.theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)

            Me.theFTDIDriver.WriteBytes(xByteBufferWrite, 55)
            System.Threading.Thread.Sleep(500)
            If Me.theFTDIDriver.NumInBytes = 0 Then

                Me.theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
                Me.theFTDIDriver.WriteBytes(xByteBufferWrite, 55)
                System.Threading.Thread.Sleep(500)
            End If
            If Me.theFTDIDriver.NumInBytes >= 1 Then
                Dim retbufferread() As Byte
                ' Sized to what is queued, so one ReadBytes call drains it.
                ReDim retbufferread(CType(Me.theFTDIDriver.NumInBytes, Integer) - 1)
                Dim NumBytesRead As Integer = CInt(Me.theFTDIDriver.ReadBytes(retbufferread))

                If NumBytesRead >= 3 Then
                    If retbufferread(0) = ACK AndAlso retbufferread(1) = ESC AndAlso retbufferread(2) = ACK Then
                        Console.Write("ok" + vbCrLf)
                        retOK = True
                    End If

                End If

            End If

        Else
            ' Older hardware ends programming with the ordinary command.
            retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_LCD_END_PROG, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES)
        End If

        Return retOK
    End Function

    Public Function LCDDoProgram(ByVal bytes() As Byte, ByVal numBytes As Integer, ByVal totalBytes As Integer) As Boolean
        ' 258 bytes: start byte 0x11, length byte, up to 255 data bytes and a checksum.
        Dim xByteBufferWrite(257) As Byte     'Command to send to F5E
        Dim i As Integer
        Dim realnumread As Integer
        Dim CheckSum As Byte
        Dim k As Integer
        Dim thebyte As Byte
        Dim xRetArray(499) As Byte
        Dim xreadbuffer(3) As Byte      'Response from F5E
        Dim xByteBufferPayload(totalBytes + 1) As Byte      'Command payload for older hardware

        ' The older path sends at most totalBytes bytes even when numBytes is larger.
        Dim realnumbytes As Integer = Math.Min(numBytes, totalBytes)
        Dim timeout As DateTime
        Dim retOK As Boolean = False


        ' Hardware 400 and above: the image goes out raw in frames of up to 255 bytes, bypassing
        ' sendF5CommandPacket. Each frame waits up to 2 s for at least one reply byte, and the
        ' reply content is not checked.
        If Me.f5EHWVersion >= 400 Then
            i = 0
            retOK = True
            xByteBufferWrite(0) = &H11
            While i < numBytes AndAlso retOK

                If i + 255 <= numBytes Then
                    realnumread = 255
                Else
                    realnumread = numBytes - i
                End If
                ' Checksum is (0x11 + length + sum of data) mod 256. Data 01 02 gives the frame 11
                ' 02 01 02 16.
                CheckSum = &H11
                xByteBufferWrite(1) = CType(realnumread, Byte)
                CheckSum = CType((CInt(CheckSum) + realnumread) And &HFF, Byte)
                For k = 0 To realnumread - 1
                    thebyte = bytes(i + k)
                    xByteBufferWrite(k + 2) = thebyte
                    CheckSum = CType((CInt(CheckSum) + thebyte) And &HFF, Byte)
                Next

                ' After the loop k equals realnumread, so the checksum lands right after the data.
                xByteBufferWrite(k + 2) = CheckSum

                i += realnumread

                ' Drains whatever is queued, such as the previous frame's reply, so the wait below
                ' sees only the new reply.
                Me.theFTDIDriver.ReadBytes(xRetArray)
                ' realnumread + 3 bytes: start, length, data and checksum.
                Me.theFTDIDriver.WriteBytes(xByteBufferWrite, realnumread + 3)
                timeout = DateTime.Now
                timeout = timeout.AddSeconds(2)
                While Me.theFTDIDriver.NumInBytes < 1
                    If DateTime.Now > timeout Then
                        retOK = False
                        Exit While
                    End If
                End While

            End While


        Else

            ' Older hardware: the payload is always totalBytes + 2 bytes, a 16-bit big-endian
            ' length and then the data, zero-padded.
            For k = 0 To totalBytes + 1
                xByteBufferPayload(k) = 0
            Next
            xByteBufferPayload(0) = CType((realnumbytes >> 8) And &HFF, Byte)
            xByteBufferPayload(1) = CType(realnumbytes And &HFF, Byte)
            For k = 0 To realnumbytes - 1
                xByteBufferPayload(k + 2) = bytes(k)
            Next

            If Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_LCD_DO_PROG, xreadbuffer, xByteBufferPayload, 1000, DEFAULT_RETRIES) Then
                ' ACK followed by the code of CMD_LCD_DO_PROG echoed back.
                retOK = (xreadbuffer(0) = ACK AndAlso xreadbuffer(1) = MESSAGE_CODES.CMD_LCD_DO_PROG)
            End If
        End If

        Return retOK
    End Function


    Public Function ReadFWVersion() As Integer

        Dim xByteBufferRead(3) As Byte
        Dim theSWVer As Integer = 0


        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_SW_VER, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            ' major × 100 + minor: bytes 1 and 24 give 124. The thresholds 119, 120 and 124 used
            ' elsewhere compare against this form.
            theSWVer = (xByteBufferRead(2) * 100) + xByteBufferRead(3)

        End If

        ' A failed read stores 0, which selects the oldest layouts everywhere.
        f5ESWVersion = theSWVer             'Save current version locally so that firmware-specific code can work correctly
        Return theSWVer

    End Function
    Public Function ReadHWVersion() As Integer

        Dim xByteBufferRead(3) As Byte
        Dim theHWVer As Integer = 0


        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_HW_VER, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            theHWVer = (xByteBufferRead(2) * 100) + xByteBufferRead(3)

        End If

        ' A failed read stores 0, which selects the older LCD programming path.
        f5EHWVersion = theHWVer             'Save current version locally so that hardware-specific code can work correctly
        Return theHWVer

    End Function


    Public Function ReadAllowedStandards() As Integer

        Dim xByteBufferRead(3) As Byte
        Dim myint As Integer = 0


        Dim retOK As Boolean = Me.sendF5CommandPacket(4, 4, MESSAGE_CODES.CMD_GET_ALLOWED_STANDARDS, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)
        If retOK Then

            myint = xByteBufferRead(2) * 256 + xByteBufferRead(3)
        Else
            myint = 0
        End If

        Return myint


    End Function


    'Code here to read/write the online config options
    'New parameter set for FW v1.19/1.20 as soon as available.  v1.19 changes reading interval to 30 minutes; v1.20 changes standard (from 0=All, 1=CIMA, 2=EN BA, 3=EN MSA) to (0=EN BA, 1=EN MSA, 2=ISO 8573)
    Public Function ReadOnlineConfig(<System.Runtime.InteropServices.Out()> ByRef configured As Boolean, <System.Runtime.InteropServices.Out()> ByRef standard As Integer,
                                     <System.Runtime.InteropServices.Out()> ByRef alarm_holdoff As Integer, <System.Runtime.InteropServices.Out()> ByRef show_dewpoint_at_pressure As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef warn_mains_fail As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef dim_after As Integer, <System.Runtime.InteropServices.Out()> ByRef seconds_commission_delay As Integer,
                                     <System.Runtime.InteropServices.Out()> ByRef minutes_per_reading As Integer, <System.Runtime.InteropServices.Out()> ByRef minutes_per_reminder As Integer,
                                     <System.Runtime.InteropServices.Out()> ByRef work_day_start As Integer, <System.Runtime.InteropServices.Out()> ByRef work_day_end As Integer,
                                     <System.Runtime.InteropServices.Out()> ByRef warn_anytime As Boolean, <System.Runtime.InteropServices.Out()> ByRef remind_anytime As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef beep_on_error As Boolean, <System.Runtime.InteropServices.Out()> ByRef alarm_on_error As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef show_dewpoint_not_h2o As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef skt1_used As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt1_name As String, <System.Runtime.InteropServices.Out()> ByRef skt1_units As String, <System.Runtime.InteropServices.Out()> ByRef skt1_max As Integer, <System.Runtime.InteropServices.Out()> ByRef skt1_min As Integer, <System.Runtime.InteropServices.Out()> ByRef skt1_num_decimals As Integer, <System.Runtime.InteropServices.Out()> ByRef skt1_test_upper As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt1_upper_limit As Integer, <System.Runtime.InteropServices.Out()> ByRef skt1_test_lower As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt1_lower_limit As Integer, <System.Runtime.InteropServices.Out()> ByRef skt1_beep_on_error As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt1_alarm_on_error As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef skt2_used As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt2_name As String, <System.Runtime.InteropServices.Out()> ByRef skt2_units As String, <System.Runtime.InteropServices.Out()> ByRef skt2_max As Integer, <System.Runtime.InteropServices.Out()> ByRef skt2_min As Integer, <System.Runtime.InteropServices.Out()> ByRef skt2_num_decimals As Integer, <System.Runtime.InteropServices.Out()> ByRef skt2_test_upper As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt2_upper_limit As Integer, <System.Runtime.InteropServices.Out()> ByRef skt2_test_lower As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt2_lower_limit As Integer, <System.Runtime.InteropServices.Out()> ByRef skt2_beep_on_error As Boolean, <System.Runtime.InteropServices.Out()> ByRef skt2_alarm_on_error As Boolean,
                                     <System.Runtime.InteropServices.Out()> ByRef co_max As Integer, <System.Runtime.InteropServices.Out()> ByRef co2_max As Integer, <System.Runtime.InteropServices.Out()> ByRef o2_max As Integer, <System.Runtime.InteropServices.Out()> ByRef o2_min As Integer, <System.Runtime.InteropServices.Out()> ByRef h2o_max As Integer, <System.Runtime.InteropServices.Out()> ByRef dew_max As Integer, <System.Runtime.InteropServices.Out()> ByRef dew_min As Integer, <System.Runtime.InteropServices.Out()> ByRef flags As Byte, <System.Runtime.InteropServices.Out()> ByRef warn_pressure_low As Integer) As Boolean

        ' These presets are what the caller gets when the read fails.
        configured = False      '0
        standard = 0        '1
        warn_mains_fail = False     '2
        alarm_holdoff = 0           '3
        show_dewpoint_at_pressure = False   '4
        dim_after = 1               '5 6
        seconds_commission_delay = 0    '7 8
        minutes_per_reading = 60        '9 10
        minutes_per_reminder = 0        '11 12 13 14
        work_day_start = 0   '15 16
        work_day_end = 0     '17 18
        warn_anytime = True         '19
        remind_anytime = True       '20
        beep_on_error = True        '21
        alarm_on_error = True       '22
        show_dewpoint_not_h2o = True  '23
        skt1_used = False           '24
        skt1_name = ""              '25-35
        skt1_units = ""             '36-40
        skt1_max = 0    '41 42
        skt1_min = 0    '43 44
        skt1_num_decimals = 0         'after test_lower and alarm_on_error (firmware sends 53)
        skt1_test_upper = False            '45
        skt1_upper_limit = 0       '46 47
        skt1_test_lower = False    '48
        skt1_lower_limit = 0       '49 50
        skt1_beep_on_error = False  '51
        skt1_alarm_on_error = False  '52
        skt2_used = False           '53
        skt2_name = ""              '54-64
        skt2_units = ""             '65-69
        skt2_max = 0    '70 71
        skt2_min = 0     '72 73
        skt2_num_decimals = 0         '(firmware sends 82)
        skt2_test_upper = False    '74
        skt2_upper_limit = 0   '75 76
        skt2_test_lower = False    '77
        skt2_lower_limit = 0       '78 79
        skt2_beep_on_error = False  '80
        skt2_alarm_on_error = False  '81
        co_max = 0
        co2_max = 0
        o2_max = 0
        o2_min = 0
        h2o_max = 0
        dew_max = 0
        dew_min = 0
        flags = 0
        warn_pressure_low = 0

        Dim gotNull As Boolean
        Dim length As Integer = 0
        Dim xByteBufferRead() As Byte      'Response from F5E
        Dim charNum As Integer
        Dim idx As Integer
        Dim tempChar As Char
        Dim tempbyte As Byte


        ' 105 bytes from firmware 120, 103 before. After ACK and code: configured, standard, mains
        ' warning, hold-off, then dim_after, commission delay and reading interval (2 bytes each).
        ' Next come reminder (4), work day start and end (2 each), six flag bytes and two 31-byte
        ' socket blocks. Then co_max (1); co2_max, o2_max, o2_min and h2o_max (2 each); dew_max
        ' and dew_min (sign byte plus 2 each); and from 120 flags and warn_pressure_low.
        If f5ESWVersion >= 120 Then
            length = 105    'Larger packet from version 1.20 onwards
        Else
            length = 103    'Default size of the response packet up to version 1.19
        End If

        ReDim xByteBufferRead(length - 1)
        ' Data starts after ACK and the command code.
        idx = 2

        Dim retOK As Boolean = Me.sendF5CommandPacket(length, length, MESSAGE_CODES.CMD_ONLINE_OPTIONS_READ, xByteBufferRead, Nothing, 500, DEFAULT_RETRIES)
        If retOK Then

            'This is a large block read but all elements are returned for FUTURE CHANGES TO SOFTWARE
            configured = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            standard = xByteBufferRead(idx) : idx += 1    '0 = All, 1 = CIMA, 2 = EN BA, 3 = EN MSA
            warn_mains_fail = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            alarm_holdoff = xByteBufferRead(idx) : idx += 1   'max 255!
            dim_after = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            seconds_commission_delay = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            minutes_per_reading = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            minutes_per_reminder = (CType(xByteBufferRead(idx), Integer) << 24) + (CType(xByteBufferRead(idx + 1), Integer) << 16) + (CType(xByteBufferRead(idx + 2), Integer) << 8) + xByteBufferRead(idx + 3) : idx += 4
            work_day_start = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            work_day_end = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            warn_anytime = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            remind_anytime = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            beep_on_error = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            alarm_on_error = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            show_dewpoint_not_h2o = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            show_dewpoint_at_pressure = If(xByteBufferRead(idx) > 0, True, False) : idx += 1

            'Skt1
            skt1_used = If(xByteBufferRead(idx) > 0, True, False) : idx += 1

            gotNull = False
            ' All 11 bytes are consumed even after the terminating NUL, so idx stays aligned with
            ' the fixed layout.
            For charNum = 0 To 11 - 1 'Fixed length name field
                tempChar = ChrW(xByteBufferRead(idx)) : idx += 1
                If Not gotNull Then
                    If tempChar <> ControlChars.NullChar Then      'Null = string end
                        skt1_name = skt1_name & tempChar
                    Else
                        gotNull = True
                    End If
                End If
            Next

            gotNull = False
            For charNum = 0 To 6 - 1 'Fixed length units field
                tempChar = ChrW(xByteBufferRead(idx)) : idx += 1
                If Not gotNull Then
                    If tempChar <> ControlChars.NullChar Then      'Null = string end
                        skt1_units = skt1_units & tempChar
                    Else
                        gotNull = True
                    End If
                End If
            Next

            skt1_max = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt1_min = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt1_test_upper = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt1_upper_limit = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt1_test_lower = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt1_lower_limit = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt1_beep_on_error = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt1_alarm_on_error = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            ' Decimals follow the alarm flag, the same order WriteOnlineConfig writes.
            skt1_num_decimals = xByteBufferRead(idx) : idx += 1     '0 = no decimals.  Set to 2 as far as possible.

            'Skt2
            skt2_used = If(xByteBufferRead(idx) > 0, True, False) : idx += 1

            gotNull = False
            For charNum = 0 To 11 - 1 'Fixed length name field
                tempChar = ChrW(xByteBufferRead(idx)) : idx += 1
                If Not gotNull Then
                    If tempChar <> ControlChars.NullChar Then      'Null = string end
                        skt2_name = skt2_name & tempChar
                    Else
                        gotNull = True
                    End If
                End If
            Next

            gotNull = False
            For charNum = 0 To 6 - 1 'Fixed length units field
                tempChar = ChrW(xByteBufferRead(idx)) : idx += 1
                If Not gotNull Then
                    If tempChar <> ControlChars.NullChar Then      'Null = string end
                        skt2_units = skt2_units & tempChar
                    Else
                        gotNull = True
                    End If
                End If
            Next

            skt2_max = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt2_min = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt2_test_upper = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt2_upper_limit = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt2_test_lower = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt2_lower_limit = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            skt2_beep_on_error = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt2_alarm_on_error = If(xByteBufferRead(idx) > 0, True, False) : idx += 1
            skt2_num_decimals = xByteBufferRead(idx) : idx += 1     'Set to 2 as far as possible.  0 = no decimals.

            co_max = xByteBufferRead(idx) : idx += 1
            co2_max = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            o2_max = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            o2_min = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            h2o_max = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2

            ' Dewpoint limits carry a separate sign byte, where '-' (0x2D) negates the following
            ' 16-bit magnitude. WriteOnlineConfig sends them as plain 16-bit values instead.
            tempbyte = xByteBufferRead(idx) : idx += 1
            dew_max = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            If tempbyte = &H2D Then dew_max = -dew_max

            tempbyte = xByteBufferRead(idx) : idx += 1
            dew_min = (CType(xByteBufferRead(idx), Integer) << 8) + xByteBufferRead(idx + 1) : idx += 2
            If tempbyte = &H2D Then dew_min = -dew_min

            ' These two bytes exist only in the 105-byte reply.
            If f5ESWVersion >= 120 Then
                flags = xByteBufferRead(idx) : idx += 1
                warn_pressure_low = xByteBufferRead(idx) : idx += 1
            End If

            retOK = True

        End If

        Return retOK

    End Function


    ''' <summary>
    ''' Write the online config options back to the F5 machine
    ''' </summary>
    ''' <param name="standard">Standard to use (0 = EN BA from FW 1.20; 1 = EN MSA from FW 1.20; 2 = ISO 8573 FW 1.20)</param>
    ''' <param name="warn_mains_fail"></param>
    ''' <param name="alarm_holdoff">Alarm hold-off time (secs, default 7, range ()) </param>
    ''' <param name="show_dewpoint_at_pressure">Show dew-point at measuring pressure</param>
    ''' <param name="dim_after">Set the screen to dim after X seconds (default 120)</param>
    ''' <param name="seconds_commission_delay">Time to wait before commissioning (prevents "Adviser connected---Performing test" if cockpit already connected</param>
    ''' <param name="minutes_per_reading">Interval between readings in minutes</param>
    ''' <param name="minutes_per_reminder">Time after which re-sampling reminder message appears (default 1 year = 525600)</param>
    ''' <param name="work_day_start">Start of working day (0-2400 where 1200 = 12:00PM</param>
    ''' <param name="work_day_end">End of working day (0-2400 where 1200 = 12:00PM</param>
    ''' <param name="warn_anytime">Bypass work hours and warn at any time</param>
    ''' <param name="remind_anytime">Bypass work hours and show reminder at any time</param>
    ''' <param name="beep_on_error">If beep is disabled in device then hardware acknowledgement of warnings can be disabled</param>
    ''' <param name="alarm_on_error">If an alarm is installed then hardware acknowledgement of warnings can be disabled</param>
    ''' <param name="show_dewpoint_not_h2o">Show dew-point or amount of water</param>
    ''' <param name="skt1_used"></param>
    ''' <param name="skt1_name">8 Chars max?/11 total</param>
    ''' <param name="skt1_units">Five digits max?/6 total</param>
    ''' <param name="skt1_max">max 3 digits</param>
    ''' <param name="skt1_min">max 3 digits</param>
    ''' <param name="skt1_num_decimals">Set to 2 as far as possible.  0 = no decimals.</param>
    ''' <param name="skt1_test_upper"></param>
    ''' <param name="skt1_upper_limit"></param>
    ''' <param name="skt1_test_lower"></param>
    ''' <param name="skt1_lower_limit"></param>
    ''' <param name="skt1_beep_on_error"></param>
    ''' <param name="skt1_alarm_on_error"></param>
    ''' <param name="skt2_used"></param>
    ''' <param name="skt2_name">8 Chars max?/11 total</param>
    ''' <param name="skt2_units">Five digits max?/6 total</param>
    ''' <param name="skt2_max">max 3 digits</param>
    ''' <param name="skt2_min">max 3 digits</param>
    ''' <param name="skt2_num_decimals">Set to 2 as far as possible.  0 = no decimals.</param>
    ''' <param name="skt2_test_upper"></param>
    ''' <param name="skt2_upper_limit"></param>
    ''' <param name="skt2_test_lower"></param>
    ''' <param name="skt2_lower_limit"></param>
    ''' <param name="skt2_beep_on_error"></param>
    ''' <param name="skt2_alarm_on_error"></param>
    ''' <param name="co_max">Maximum reading for CO test (max 3 digits)</param>
    ''' <param name="co2_max">Maximum reading for CO2 test (max 4 digits)</param>
    ''' <param name="o2_max">Maximum reading for O2 test (max 3 digits)</param>
    ''' <param name="o2_min">Minimum reading for O2 test (max 3 digits)</param>
    ''' <param name="h2o_max">Maximum reading for H2O test (max 3 digits)</param>
    ''' <param name="dew_max">Maximum reading for DEWPOINT test(max 3 digits)</param>
    ''' <param name="dew_min">Minimum reading for DEWPOINT test(max 3 digits)</param>
    ''' <param name="flags"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Please note that the payload sent to ONLINE_OPTIONS_WRITE should EXCLUDE the "configured" flag.  Setting the above parameters automatically sets the configured flag
    ''' </remarks>
    Public Function WriteOnlineConfig(ByVal standard As Integer,
                                      ByVal warn_mains_fail As Boolean, ByVal alarm_holdoff As Integer, ByVal show_dewpoint_at_pressure As Boolean,
                                      ByVal dim_after As Integer, ByVal seconds_commission_delay As Integer,
                                      ByVal minutes_per_reading As Integer, ByVal minutes_per_reminder As Integer,
                                      ByVal work_day_start As Integer, ByVal work_day_end As Integer,
                                      ByVal warn_anytime As Boolean, ByVal remind_anytime As Boolean, ByVal beep_on_error As Boolean, ByVal alarm_on_error As Boolean,
                                      ByVal show_dewpoint_not_h2o As Boolean,
                                      ByVal skt1_used As Boolean, ByVal skt1_name As String, ByVal skt1_units As String, ByVal skt1_max As Integer, ByVal skt1_min As Integer, ByVal skt1_num_decimals As Integer, ByVal skt1_test_upper As Boolean, ByVal skt1_upper_limit As Integer, ByVal skt1_test_lower As Boolean,
                                      ByVal skt1_lower_limit As Integer, ByVal skt1_beep_on_error As Boolean, ByVal skt1_alarm_on_error As Boolean,
                                      ByVal skt2_used As Boolean, ByVal skt2_name As String, ByVal skt2_units As String, ByVal skt2_max As Integer, ByVal skt2_min As Integer, ByVal skt2_num_decimals As Integer, ByVal skt2_test_upper As Boolean, ByVal skt2_upper_limit As Integer, ByVal skt2_test_lower As Boolean,
                                      ByVal skt2_lower_limit As Integer, ByVal skt2_beep_on_error As Boolean, ByVal skt2_alarm_on_error As Boolean,
                                      ByVal co_max As Integer, ByVal co2_max As Integer, ByVal o2_max As Integer, ByVal o2_min As Integer, ByVal h2o_max As Integer, ByVal dew_max As Integer, ByVal dew_min As Integer, ByVal flags As Byte, ByVal warn_pressure_secs As Integer) As Boolean

        Dim xByteBufferRead3(3) As Byte     'Response
        Dim length As Integer = 0
        Dim xByteBufferWrite2() As Byte     'Write buffer array
        Dim idx As Integer
        Dim charNum As Integer

        ' 98 bytes, 100 from firmware 120: the read layout without ACK, code and the configured
        ' flag. Dewpoint limits are plain 16-bit values here. Size and extra fields depend on
        ' ReadFWVersion having run.
        If f5ESWVersion >= 120 Then
            length = 100
        Else
            length = 98
        End If

        ReDim xByteBufferWrite2(length - 1)
        idx = 0
        xByteBufferWrite2(idx) = CType(standard, Byte) : idx += 1
        If warn_mains_fail Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        ' Only the low 8 bits go out: 300 is sent as 44.
        xByteBufferWrite2(idx) = CType(alarm_holdoff And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((dim_after >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(dim_after And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((seconds_commission_delay >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(seconds_commission_delay And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((minutes_per_reading >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(minutes_per_reading And &HFF, Byte) : idx += 1

        xByteBufferWrite2(idx) = CType((minutes_per_reminder >> 24) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((minutes_per_reminder >> 16) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((minutes_per_reminder >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(minutes_per_reminder And &HFF, Byte) : idx += 1

        xByteBufferWrite2(idx) = CType((work_day_start >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(work_day_start And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((work_day_end >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(work_day_end And &HFF, Byte) : idx += 1

        If warn_anytime Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If remind_anytime Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If beep_on_error Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If alarm_on_error Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If show_dewpoint_not_h2o Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If show_dewpoint_at_pressure Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1

        'Skt1
        If skt1_used Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        ' Each character keeps only its low byte. Names must be at most 11 characters and units at
        ' most 6; longer strings push every later field out of place.
        For charNum = 0 To skt1_name.Length - 1
            xByteBufferWrite2(idx) = CType(AscW(skt1_name(charNum)) And &HFF, Byte)
            idx += 1
        Next

        ' NUL padding to the fixed width; ReadOnlineConfig ends the string at the first NUL.
        For charNum = skt1_name.Length To 11 - 1
            xByteBufferWrite2(idx) = 0     'Null = string end
            idx += 1
        Next


        For charNum = 0 To skt1_units.Length - 1
            xByteBufferWrite2(idx) = CType(AscW(skt1_units(charNum)) And &HFF, Byte)
            idx += 1
        Next

        For charNum = skt1_units.Length To 6 - 1
            xByteBufferWrite2(idx) = 0     'Null = string end
            idx += 1
        Next

        xByteBufferWrite2(idx) = CType((skt1_max >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt1_max And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((skt1_min >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt1_min And &HFF, Byte) : idx += 1
        If skt1_test_upper Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        xByteBufferWrite2(idx) = CType((skt1_upper_limit >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt1_upper_limit And &HFF, Byte) : idx += 1
        If skt1_test_lower Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        xByteBufferWrite2(idx) = CType((skt1_lower_limit >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt1_lower_limit And &HFF, Byte) : idx += 1
        If skt1_beep_on_error Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If skt1_alarm_on_error Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        'Set to 2 as far as possible.  0 = no decimals.
        xByteBufferWrite2(idx) = CType(skt1_num_decimals, Byte)
        idx += 1

        'Skt2
        If skt2_used Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        For charNum = 0 To skt2_name.Length - 1
            xByteBufferWrite2(idx) = CType(AscW(skt2_name(charNum)) And &HFF, Byte)
            idx += 1
        Next

        For charNum = skt2_name.Length To 11 - 1
            xByteBufferWrite2(idx) = 0     'Null = string end
            idx += 1
        Next


        For charNum = 0 To skt2_units.Length - 1
            xByteBufferWrite2(idx) = CType(AscW(skt2_units(charNum)) And &HFF, Byte)
            idx += 1
        Next

        For charNum = skt2_units.Length To 6 - 1
            xByteBufferWrite2(idx) = 0     'Null = string end
            idx += 1
        Next

        xByteBufferWrite2(idx) = CType((skt2_max >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt2_max And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((skt2_min >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt2_min And &HFF, Byte) : idx += 1
        If skt2_test_upper Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        xByteBufferWrite2(idx) = CType((skt2_upper_limit >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt2_upper_limit And &HFF, Byte) : idx += 1
        If skt2_test_lower Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        xByteBufferWrite2(idx) = CType((skt2_lower_limit >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(skt2_lower_limit And &HFF, Byte) : idx += 1
        If skt2_beep_on_error Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        If skt2_alarm_on_error Then xByteBufferWrite2(idx) = 1 Else xByteBufferWrite2(idx) = 0
        idx += 1
        'Set to 2 as far as possible.  0 = no decimals.
        xByteBufferWrite2(idx) = CType(skt2_num_decimals, Byte)
        idx += 1

        ' One byte, so values above 255 wrap.
        xByteBufferWrite2(idx) = CType(co_max And &HFF, Byte) : idx += 1    'Result boundary which produces a PASS -> Limited to 3 digits
        xByteBufferWrite2(idx) = CType((co2_max >> 8) And &HFF, Byte) : idx += 1    'Result boundary which produces a PASS -> Limited to 4 digits
        xByteBufferWrite2(idx) = CType(co2_max And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((o2_max >> 8) And &HFF, Byte) : idx += 1     'Result boundary which produces a PASS -> Limited to 3 digits
        xByteBufferWrite2(idx) = CType(o2_max And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((o2_min >> 8) And &HFF, Byte) : idx += 1     'Result boundary which produces a PASS -> Limited to 3 digits
        xByteBufferWrite2(idx) = CType(o2_min And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((h2o_max >> 8) And &HFF, Byte) : idx += 1    'Result boundary which produces a PASS -> Limited to 3 digits
        xByteBufferWrite2(idx) = CType(h2o_max And &HFF, Byte) : idx += 1
        ' Negative limits go as 16-bit two's complement: -40 becomes FF D8.
        xByteBufferWrite2(idx) = CType((dew_max >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(dew_max And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType((dew_min >> 8) And &HFF, Byte) : idx += 1
        xByteBufferWrite2(idx) = CType(dew_min And &HFF, Byte) : idx += 1

        If f5ESWVersion >= 120 Then
            'Extra parameters for FW v1.20+
            xByteBufferWrite2(idx) = flags : idx += 1                       '1BYTE
            ' One byte; values above 255 wrap.
            xByteBufferWrite2(idx) = CType(warn_pressure_secs And &HFF, Byte) : idx += 1        '1 BYTE
        End If

        Dim retOK As Boolean = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_ONLINE_OPTIONS_WRITE, xByteBufferRead3, xByteBufferWrite2, 1000, DEFAULT_RETRIES)

        If retOK Then
            ' ACK followed by the code of CMD_ONLINE_OPTIONS_WRITE echoed back.
            If xByteBufferRead3(0) = ACK AndAlso xByteBufferRead3(1) = MESSAGE_CODES.CMD_ONLINE_OPTIONS_WRITE Then
                Return True
            Else
                Return False
            End If

        End If

        Return False

    End Function

    Public Function TestMMC() As Boolean
        Dim xByteBufferRead(2) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        ' Three-byte reply; True only when the data byte is ACK.
        If Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_TEST_MMC, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES) Then
            retOK = (xByteBufferRead(2) = ACK)
        End If

        Return retOK
    End Function

    Public Function ResetCozirSensor() As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        ' The power cycle below runs whether the reset command succeeded or not; the result
        ' reflects only the reset command.
        If Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_RESET_CO2_SENSOR, xByteBufferRead, Nothing, 2000, DEFAULT_RETRIES) Then
            retOK = (xByteBufferRead(2) = ACK)
        End If

        'The instrument can suffer an I2C "latch-up" in rare circumstances, especially on start-up but maybe through a fault on the sensor itself.
        'Do a complete reset of the sensor power (off/on) to clear this problem
        Me.SetSensorsPower(False)
        System.Threading.Thread.Sleep(500)
        Me.SetSensorsPower(True)

        Return retOK

    End Function

    Public Function InspectCozirSensor(<System.Runtime.InteropServices.Out()> ByRef str As String) As Boolean

        Dim xByteBufferRead(152) As Byte    'Response buffer
        Dim retOK As Boolean = False
        Dim i As Integer

        str = ""        'Output string

        'Large response asks for CO2 sensor info.  This can fail on poweron if the I2C stream between sensor and I3 processor has "hung".

        For i = 0 To 2
            ' Up to three attempts, each after a 1.5 s pause, with 2 s per exchange. A call takes
            ' at least 1.5 s and about 10.5 s when all fail, leaving str as "Failed".
            str = "Failed"        'Output string
            System.Threading.Thread.Sleep(1500)
            If Me.sendF5CommandPacket(141, 141, MESSAGE_CODES.CMD_GET_COZIR_INFO, xByteBufferRead, Nothing, 2000, DEFAULT_RETRIES) Then
                ' 137 bytes from offset 2 of the 141-byte reply, decoded as UTF-8.
                str = System.Text.Encoding.UTF8.GetString(xByteBufferRead, 2, 137)
                retOK = True
                Exit For
            End If
        Next i

        Return retOK

    End Function


    Public Function InspectCozirSensorValues(<System.Runtime.InteropServices.Out()> ByRef ver As Integer, <System.Runtime.InteropServices.Out()> ByRef zero As Double, <System.Runtime.InteropServices.Out()> ByRef span As Double, <System.Runtime.InteropServices.Out()> ByRef tcal As Double) As Boolean

        Dim xByteBufferRead(152) As Byte    'Response buffer
        Dim retOK As Boolean = False
        Dim theString As String = ""        'The string from the I3 processor
        Dim outStr As String                'Stripped string
        Dim i As Integer

        ver = 0         'Version as an integer number
        zero = 0.0      'Zero value as a double
        span = 0.0      'Span value as a double
        tcal = 0.0      'TCAL value as a double

        For i = 0 To 2
            theString = "Failed"    'The string from the I3 processor
            System.Threading.Thread.Sleep(1500)
            If Me.sendF5CommandPacket(141, 141, MESSAGE_CODES.CMD_GET_COZIR_INFO, xByteBufferRead, Nothing, 2000, DEFAULT_RETRIES) Then
                theString = System.Text.Encoding.UTF8.GetString(xByteBufferRead, 2, 137)
                theString = theString.TrimEnd(New Char() {" "c})
                ' An attempt counts only when the text starts with "*Ver="; any other reply is
                ' retried.
                If theString.StartsWith("*Ver=") Then
                    retOK = True
                    Exit For
                End If
            End If
        Next i

        If retOK Then
            ' Fixed positions: version at 5–7, zero at 14–20, span at 27–32, temperature at 39–42.
            ' Text with other spacing makes Integer.Parse throw or read the wrong digits.
            outStr = theString.Substring(5, 3)
            ver = Integer.Parse(outStr)

            outStr = theString.Substring(14, 7)
            ' Divided by 1,000,000: "0123456" gives 0.123456.
            zero = Integer.Parse(outStr)
            zero /= 1000000
            outStr = theString.Substring(27, 6)
            span = Integer.Parse(outStr)
            span /= 1000000
            outStr = theString.Substring(39, 4)
            tcal = Integer.Parse(outStr)
            ' (raw − 2731) / 10: "2981" gives 25.0.
            tcal -= 2731
            tcal /= 10
        End If

        Return retOK

    End Function


    ''' <summary>
    ''' The newly-calibrated cozir sensor has a number of factory cal values which can be adjusted.  They are the sensor ZERO, SPAN and TEMP values
    ''' </summary>
    ''' <param name="co2Zero"></param>
    ''' <param name="co2Span"></param>
    ''' <param name="co2Temp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCo2SensorCalValues(ByVal co2Zero As Integer, ByVal co2Span As Integer, ByVal co2Temp As Integer) As Boolean
        Dim xByteBufferRead(2) As Byte      'Response from F5E
        Dim xByteBufferWrite(3) As Byte     'Command to send to F5E
        Dim xByteBufferWriteShort(1) As Byte     'Short command to send to F5E
        Dim retOK As Boolean = True

        ' Writes zero, span and temperature in that order and stops at the first failure, so later
        ' values are then not sent. Zero and span go as 32-bit big-endian, temperature as 16-bit.
        System.Threading.Thread.Sleep(1500)

        '******* Co2 Zero
        xByteBufferWrite(0) = CType((co2Zero >> 24) And &HFF, Byte)
        xByteBufferWrite(1) = CType((co2Zero >> 16) And &HFF, Byte)
        xByteBufferWrite(2) = CType((co2Zero >> 8) And &HFF, Byte)
        xByteBufferWrite(3) = CType(co2Zero And &HFF, Byte)
        If Not Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_ZERO, xByteBufferRead, xByteBufferWrite, 1500, DEFAULT_RETRIES) Then
            retOK = False

        End If

        If retOK Then
            '******* Co2 Span
            System.Threading.Thread.Sleep(500)
            xByteBufferWrite(0) = CType((co2Span >> 24) And &HFF, Byte)
            xByteBufferWrite(1) = CType((co2Span >> 16) And &HFF, Byte)
            xByteBufferWrite(2) = CType((co2Span >> 8) And &HFF, Byte)
            xByteBufferWrite(3) = CType(co2Span And &HFF, Byte)
            If Not Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_SPAN, xByteBufferRead, xByteBufferWrite, 1500, DEFAULT_RETRIES) Then
                retOK = False

            End If
        End If

        '******* Co2 Temp
        If retOK Then

            System.Threading.Thread.Sleep(500)
            xByteBufferWriteShort(0) = CType((co2Temp >> 8) And &HFF, Byte)
            xByteBufferWriteShort(1) = CType(co2Temp And &HFF, Byte)
            If Not Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_TEMP, xByteBufferRead, xByteBufferWriteShort, 1500, DEFAULT_RETRIES) Then
                retOK = False
            End If

        End If


        System.Threading.Thread.Sleep(500)

        Return retOK

    End Function

    Public Function SetCo2FudgeValues(ByVal co2At500 As Integer, ByVal co2At0 As Integer, ByVal co2SecsAdjust As Integer, ByVal co2SecsMultiplier As Integer) As Boolean

        Dim xByteBufferRead(2) As Byte      'Response from F5E
        Dim xByteBufferWrite(6) As Byte     'Command to send to F5E
        Dim retOK As Boolean = True

        ' Seven-byte payload: three 16-bit big-endian values and one byte, the order
        ' GetCo2FudgeValues reads back.
        xByteBufferWrite(0) = CType((co2At500 >> 8) And &HFF, Byte)     'Value of CO2 at 500 PPM
        xByteBufferWrite(1) = CType(co2At500 And &HFF, Byte)

        xByteBufferWrite(2) = CType((co2At0 >> 8) And &HFF, Byte)     'Value of CO2 at 0 PPM
        xByteBufferWrite(3) = CType(co2At0 And &HFF, Byte)

        xByteBufferWrite(4) = CType((co2SecsAdjust >> 8) And &HFF, Byte)    'Value defining the adjustment per millisecond since last calibration
        xByteBufferWrite(5) = CType(co2SecsAdjust And &HFF, Byte)

        xByteBufferWrite(6) = CType(co2SecsMultiplier And &HFF, Byte)       '0-5 = 1 - 1024 increment factor

        If Not Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_SET_CO2_FUDGE, xByteBufferRead, xByteBufferWrite, 1500, DEFAULT_RETRIES) Then
            retOK = False
        End If

        Return retOK

    End Function
    Public Function GetCo2FudgeValues(<System.Runtime.InteropServices.Out()> ByRef co2At500 As Integer, <System.Runtime.InteropServices.Out()> ByRef co2At0 As Integer, <System.Runtime.InteropServices.Out()> ByRef co2SecsAdjust As Integer, <System.Runtime.InteropServices.Out()> ByRef co2SecsMultiplier As Integer) As Boolean

        Dim xByteBufferRead(8) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        co2At500 = 0
        co2At0 = 0
        co2SecsAdjust = 0
        co2SecsMultiplier = 0

        ' Nine bytes: ACK, code, three 16-bit values and one byte.
        If Me.sendF5CommandPacket(9, 9, MESSAGE_CODES.CMD_GET_CO2_FUDGE, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES) Then 'sendF5CommandPacket will return FALSE if read fails
            co2At500 = (CType(xByteBufferRead(2), Integer) << 8) + xByteBufferRead(3)
            co2At0 = (CType(xByteBufferRead(4), Integer) << 8) + xByteBufferRead(5)
            co2SecsAdjust = (CType(xByteBufferRead(6), Integer) << 8) + xByteBufferRead(7)
            co2SecsMultiplier = xByteBufferRead(8)

            retOK = True
        End If

        Return retOK

    End Function
    Public Function CheckCO2AutoCalDisabled() As Boolean

        Dim xByteBufferRead(2) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        ' Three-byte reply; True only when the data byte is ACK.
        If Me.sendF5CommandPacket(3, 3, MESSAGE_CODES.CMD_TEST_CO2_AUTO_CAL_DISABLED, xByteBufferRead, Nothing, 1000, DEFAULT_RETRIES) Then
            retOK = (xByteBufferRead(2) = ACK)
        End If

        Return retOK
    End Function

    Public Function RTCCCalOn() As Boolean
        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_RTCC_CAL_ON, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)

        Return retOK
    End Function

    Public Function RTCCCalOff() As Boolean
        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim retOK As Boolean = False

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_RTCC_CAL_OFF, xByteBufferRead, Nothing, 50, DEFAULT_RETRIES)

        Return retOK
    End Function

    Public Function RTCCCalSet(ByVal cal As Byte) As Boolean

        Dim xByteBufferRead(3) As Byte      'Response from F5E
        Dim xByteBufferWrite(0) As Byte     'Command to send to F5E
        Dim retOK As Boolean = False

        xByteBufferWrite(0) = cal

        retOK = Me.sendF5CommandPacket(2, 2, MESSAGE_CODES.CMD_RTCC_CAL_SET, xByteBufferRead, xByteBufferWrite, 1000, DEFAULT_RETRIES)

        Return retOK
    End Function

    Private Function GetDeviceSerialNumber(ByVal devNum As UInt32) As String

        ' The list reflects only the latest NumDevices call.
        If Not (devNum < theDeviceList.Count) Then Me.throwBadNumberException()

        Return CStr(theDeviceList(CInt(devNum)))

    End Function

    ''' <summary>
    ''' Build the command packet (ESC, command code, payload, checksum) and send it to the F5E
    ''' </summary>
    ''' <param name="messageCode">Message code field</param>
    ''' <param name="xByteBufferSend">Payload to send (may be Nothing)</param>
    ''' <returns></returns>
    Private Function sendF5Command(ByVal messageCode As MESSAGE_CODES, ByVal xByteBufferSend() As Byte) As Boolean

        Dim xByteBufferWrite() As Byte
        Dim checkSum As Byte = 0
        Dim i As Integer

        ' Packet is ESC, command code, optional payload, checksum. The checksum is the sum of all
        ' preceding bytes modulo 256. Example: CMD_GET_SW_VER (1) with no payload gives 27, 1, 28;
        ' CMD_SET_SENSOR_POWER (7) with payload 1 gives 27, 7, 1, 35.
        If theFTDIDriver.IsOpen Then
            If xByteBufferSend IsNot Nothing Then
                ' Upper bound Length + 2 gives Length + 3 bytes: two header bytes, the payload and
                ' the checksum.
                ReDim xByteBufferWrite(xByteBufferSend.Length + 2)
                xByteBufferWrite(0) = ESC
                xByteBufferWrite(1) = CType(messageCode, Byte)
                checkSum = xByteBufferWrite(0)
                checkSum = CType((CInt(checkSum) + xByteBufferWrite(1)) And &HFF, Byte)
                For i = 0 To xByteBufferSend.Length - 1
                    xByteBufferWrite(i + 2) = xByteBufferSend(i)
                    checkSum = CType((CInt(checkSum) + xByteBufferSend(i)) And &HFF, Byte)
                Next i
                ' After the loop i equals the payload length, so the checksum lands in the last
                ' slot.
                xByteBufferWrite(i + 2) = checkSum
            Else
                ReDim xByteBufferWrite(2)
                xByteBufferWrite(0) = ESC
                xByteBufferWrite(1) = CType(messageCode, Byte)
                checkSum = xByteBufferWrite(0)
                checkSum = CType((CInt(checkSum) + xByteBufferWrite(1)) And &HFF, Byte)
                xByteBufferWrite(2) = checkSum
            End If
            ' Only reports whether the write went out. sendF5CommandPacket ignores this and judges
            ' by the reply instead.
            Return theFTDIDriver.WriteBytes(xByteBufferWrite, xByteBufferWrite.Length)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Check that we can communicate with the F5E
    ''' </summary>
    ''' <returns></returns>
    Private Function VerifyOpen() As Boolean

        ' Only the handle state is checked; nothing is exchanged with the device here.
        If theFTDIDriver.IsOpen Then Return True     'Device is apparently open

        Return False
    End Function

    'Throw an exception if there are no F5E devices connected and attempt to open one is made
    Private Sub throwBadNumberException()
        Throw New Exception("Invalid device number")
    End Sub

    ''' <summary>
    ''' Find out how many F5E devices are connected to the system
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EnumerateDevices() As Boolean

        Dim retCode As FTDI232Driver.FT_STATUS = FTDI232Driver.FT_STATUS.FT_NOT_SUPPORTED
        Dim numDevs As UInt32

        retCode = FTDI232Driver.NumberOfDevices(numDevs)
        Dim infoString As String
        ' The numDevs <> 0 test also keeps numDevs - 1 below from wrapping the unsigned count.
        If retCode = FTDI232Driver.FT_STATUS.FT_OK AndAlso numDevs <> 0 Then

            For i As Short = 0 To CShort(numDevs - 1)
                retCode = FTDI232Driver.DeviceInfo(CUInt(i), infoString, FTDI232Driver.DEVICE_INFO.DESCRIPTION)
                If retCode = FTDI232Driver.FT_STATUS.FT_OK Then
                    ' Exact, case-sensitive match against the description stored in the FTDI chip.
                    If infoString = DEVICE_DESCRIPTION Then     'Look for only the particular F5E device(s)
                        retCode = FTDI232Driver.DeviceInfo(CUInt(i), infoString, FTDI232Driver.DEVICE_INFO.SERIAL_NUMBER)
                        If retCode = FTDI232Driver.FT_STATUS.FT_OK Then
                            If Not theOpenDevices.Contains(infoString) Then   'Skip devices that are already open
                                theDeviceList.Add(infoString)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Always True; devices whose description or serial query fails are skipped silently.
        Return True

    End Function

    ''' <summary>
    ''' Format the command packet and read in the response from the F5
    ''' </summary>
    ''' <param name="retLen">Number of bytes expected in the response packet</param>
    ''' <param name="maxLen">Maximum length of a single response packet</param>
    ''' <param name="messageCode">Message code field</param>
    ''' <param name="xByteBufferRead">Buffer containing response from F5E</param>
    ''' <param name="xByteBufferSend">Buffer containing payload to send to F5E</param>
    ''' <param name="timeoutMS">Time to wait for response from the F5E (usually up to 1000ms)</param>
    ''' <param name="retries">Number of attempts to get a response from the F5E</param>
    ''' <returns></returns>
    ''' <remarks>The structure of the message response from the F5E consists of a number of bytes</remarks>
    Private Function sendF5CommandPacket(ByVal retLen As Integer, ByVal maxLen As Integer, ByVal messageCode As MESSAGE_CODES,
                                         ByRef xByteBufferRead() As Byte, ByVal xByteBufferSend() As Byte,
                                         ByVal timeoutMS As Integer, ByVal retries As Integer) As Boolean

        ' Shared request and reply engine for every command. The reply buffer passed in must hold
        ' at least retLen bytes. On failure it is left untouched, so callers that pass freshly
        ' declared, all-zero buffers then read zeros.
        Dim retOK As Boolean = False
        Dim retry As Integer
        ' Sized above maxLen, and never below 55 bytes, so a reply that arrives behind extra bytes
        ' can still be read in one call and found by the scan.
        Dim xByteBufferRawRead(Math.Max(55, maxLen + 2) - 1) As Byte      'Response buffer
        Dim numBytesIn As UInteger = 0
        ' One deadline covers the CTS wait, every resend and the reply. A 50 ms timeout with 3
        ' retries still gives the whole exchange only 50 ms.
        Dim timeout As DateTime = DateTime.Now.AddMilliseconds(timeoutMS)
        Dim idx As Integer = 0

        ' A command is sent while retry is 0 or more, so retries = 3 allows up to four
        ' transmissions. After the last one the loop only keeps waiting for bytes until the
        ' deadline.
        retry = retries

        'Wait until the F5E is ready to receive
        Do While Not theFTDIDriver.GetCTS()
            ' The CTS wait uses up the same deadline. If CTS stays low until the deadline passes,
            ' the loop below never runs and the call fails with the comms-error event without
            ' sending anything.
            System.Threading.Thread.Sleep(10)
            If DateTime.Now > timeout Then Exit Do
        Loop

        'Wait until the timeout has elapsed before deciding the command did not return a value on time
        Do While Not retOK AndAlso DateTime.Now < timeout

            ' Set True first so each branch below only has to clear it. The loop ends as soon as
            ' one pass leaves it True.
            retOK = True
            If retry >= 0 Then
                retry -= 1
                ' Purging before each send drops any partial reply to the previous attempt, so
                ' bytes from two attempts are never mixed in one read.
                theFTDIDriver.PurgeIO(FTDI232Driver.PURGE.RX)
                Me.sendF5Command(messageCode, xByteBufferSend)
            End If

            'Wait for the expected number of bytes to arrive
            Do While theFTDIDriver.NumInBytes < retLen AndAlso DateTime.Now < timeout
                ' Waits for the full reply length rather than the first byte. A reply shorter than
                ' retLen counts as no reply.
                System.Threading.Thread.Sleep(10)
            Loop

            If theFTDIDriver.NumInBytes >= retLen Then

                ' Reads everything queued. This can be more than retLen when stray or late bytes
                ' arrived ahead of the reply.
                numBytesIn = theFTDIDriver.ReadBytes(xByteBufferRawRead)

                ' A read no longer than maxLen is taken as exactly one reply starting at offset 0.
                ' Only its ACK is checked here, not the echoed command code.
                If numBytesIn <= maxLen Then
                    idx = 0
                    retOK = (xByteBufferRawRead(0) = ACK)
                Else
                    'Look for the command code in the response
                    retOK = False
                    ' Longer reads are scanned for the command code at idx + 1, with at least
                    ' retLen bytes from idx onward. Example: an 8-byte read with retLen 4 and the
                    ' code at position 5 gives idx 4, and bytes 4 to 7 become the reply.
                    idx = 0
                    Do While idx + retLen <= numBytesIn
                        If xByteBufferRawRead(idx + 1) = CInt(messageCode) Then
                            retOK = True
                            Exit Do
                        Else
                            idx += 1
                        End If
                    Loop

                    ' idx = -1 marks a long read with no matching code. It selects the "Wrong
                    ' Command Received" message below.
                    If Not retOK Then
                        idx = -1
                    End If
                End If
            Else
                retOK = False   'Data not available yet
            End If
        Loop

        ' Failure is reported twice: through the return value and through adviseDriverError. The
        ' event is raised synchronously on the calling thread before returning.
        If idx = -1 OrElse Not retOK Then
            If idx = -1 Then
                RaiseEvent adviseDriverError(Me, "Wrong Command Received")
            Else
                RaiseEvent adviseDriverError(Me, "USB comms error - invalid after repeated attempts")
            End If
        Else
            'Write the response from the F5E to the read buffer

            If retLen = maxLen Then
                ' Every caller passes retLen = maxLen, so exactly retLen bytes are copied from
                ' idx. The layout is ACK, the command code that the scan above looks for, then
                ' data from index 2.
                For j As Integer = 0 To retLen - 1
                    xByteBufferRead(j) = xByteBufferRawRead(j + idx)
                Next
            Else
                ' This path copies numBytesIn bytes, so the caller's buffer would need to be as
                ' long as the whole read.
                For j As Integer = 0 To CInt(numBytesIn) - 1
                    xByteBufferRead(j) = xByteBufferRawRead(j + idx)
                Next
            End If

        End If

        Return retOK

    End Function


End Class
