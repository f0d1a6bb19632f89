' Drives a USB serial test unit through the FTDI232Driver wrapper. It lists attached devices whose
' description matches a fixed string, opens one of them by index and exchanges short framed
' commands with it. Most public methods build a payload and pass it to WriteAndRead, which waits
' for CTS, sends the frame through WriteCommand and retries until a deadline, then copies back an
' ACK-led reply that the caller unpacks as big-endian fields. Firmware upgrade and display
' programming use their own text and packet exchanges: EnterFWUpgradeMode must succeed before
' ProgramBytes will send anything, and CheckFWUpgradeResult reads the final status. A list of
' serial numbers shared by all instances keeps two Driver objects from claiming one device, and
' NumDevices must be read before Open because it fills the index list that Open uses.
Imports Seldevio.FTDI232
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class Driver

    ''' <summary>
    ''' BuildDeviceNames compares each device's description with this string for exact equality, and
    ''' only devices that match are offered to Open.
    ''' </summary>
    Private Const FTDESCRIPTION_STRING As String = "F45xx Safe Air Tester"
    ''' <summary>
    ''' The reply deadline used only by GetNumTestsStored. It is much shorter than the 150 to 1000
    ''' ms used by the other queries.
    ''' </summary>
    Private Const NUM_TESTS_TIMEOUT_MS As Integer = 50
    Private Const PURGE_GAP_TIME_MS As Integer = 3
    ''' <summary>
    ''' The Location that GetTestValues leaves when the stored test cannot be read.
    ''' </summary>
    Private Const FW_ERROR_STRING As String = "Firmware error"

    ''' <summary>
    ''' Each member's value is the bit rate in bits per second, and Open passes it straight to
    ''' SetBaudRate.
    ''' </summary>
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
    ''' Signature of adviseDriverError. WriteAndRead raises it with a text message when a command
    ''' gets no valid reply before its deadline, or when a long reply never contains the command
    ''' code.
    ''' </summary>
    Public Delegate Sub DriverErrorHandler(ByVal sender As Object, ByVal message As String)
    Public Event adviseDriverError As DriverErrorHandler

    ''' <summary>
    ''' Members take ordinals from 0 in declaration order. That ordinal is the second byte of every
    ''' frame WriteCommand sends and the byte WriteAndRead looks for in over-long replies, so
    ''' inserting, removing or reordering members changes the codes on the wire. For example,
    ''' CMD_GET_SW_VER is 1 and CMD_SET_PC_CONTROL is 6.
    ''' </summary>
    Private Enum F4500_DRIVER_COMMANDS As Integer
        CMD_FW_UPGRADE

        CMD_GET_SW_VER
        CMD_GET_HW_VER
        CMD_GET_SERIAL

        CMD_SET_HW_VERSION
        CMD_SET_SERIAL
        CMD_SET_PC_CONTROL
        CMD_SET_PC_SCREEN
        CMD_SET_PC_TEXT
        CMD_SET_PC_MACRO
        CMD_RESET
        CMD_SET_SENSOR_POWER
        CMD_GET_SENSOR_READINGS

        CMD_SET_CAL_DEFAULTS
        CMD_SET_SOLENOIDS
        CMD_SET_PORT_CAL
        CMD_SET_FAN
        CMD_SET_DEWPOINT_CAL
        CMD_GET_DEWPOINT_AVERAGE
        CMD_SET_DATETIME
        CMD_SET_CALDATE
        CMD_GET_CALIBRATION_PARAMETERS
        CMD_GET_CALDATE
        CMD_SET_DEWPOINT_IS_AT_PRESSURE
        CMD_GET_DEWPOINT_IS_AT_PRESSURE
        CMD_SET_DEWPOINT_CODE
        CMD_GET_DEWPOINT_CODE
        CMD_SET_ALLOWED_STANDARDS
        CMD_GET_ALLOWED_STANDARDS
        CMD_GET_TOTAL_TESTS
        CMD_RESET_TOTAL_TESTS
        CMD_LOGO_START_WRITE
        CMD_LOGO_CONTINUE_WRITE
        CMD_GET_SWITCHES_CODE
        CMD_CAL_GET_MODEL_NUM
        CMD_CAL_SET_MODEL_NUM
        CMD_GET_FLOW_AVERAGE
        CMD_SET_FLOW_CAL

        CMD_GET_NUM_TESTS_STORED
        CMD_GET_TEST_DATE_TIME
        CMD_GET_TEST_DETAILS
        CMD_GET_TEST_LOGO

        CMD_LCD_START_PROG

        CMD_RTCC_CAL_ON
        CMD_RTCC_CAL_OFF
        CMD_RTCC_CAL_SET
    End Enum

    ''' <summary>
    ''' CheckFWUpgradeResult turns an ASCII digit into a member by ordinal, so '0' gives
    ''' ERROR_NO_MAIN and '5' gives ERROR_OK. Reordering the first six members changes that mapping,
    ''' and ERROR_UNKNOWN is the fallback for any other reply.
    ''' </summary>
    Public Enum FW_LOAD_ERRORS As Integer
        ERROR_NO_MAIN
        ERROR_CHECKSUM
        ERROR_READING
        ERROR_SYNC_MISSING
        ERROR_INCOMPLETE
        ERROR_OK
        ERROR_UNKNOWN
        ERROR_TIMEOUT
    End Enum

    ''' <summary>
    ''' SetModelNumber sends the value as one byte and ReadModelNumber reads one byte back. A byte
    ''' outside 0 to 4 still casts to MODELS without error, so callers may get an unnamed value.
    ''' </summary>
    Public Enum MODELS As Integer
        F4500 = 0
        F4501 = 1
        F4502 = 2
        F4503 = 3
        F4504 = 4
    End Enum

    ''' <summary>
    ''' Each member is a single-bit mask within the low nine bits. SetSolenoids sends the mask as a
    ''' high byte and then a low byte, so SOL_1_OFF (&amp;H100) goes out as 01 00 and SOL_3_ON
    ''' (&amp;H40) as 00 40.
    ''' </summary>
    Public Enum SOLENOIDS As Integer
        SOL_1_ON = &H1
        SOL_1_OFF = &H100
        SOL_2_ON = &H200
        SOL_2_OFF = &H80
        SOL_3_ON = &H40
        SOL_3_OFF = &H20
        SOL_4_ON = &H10
        SOL_4_OFF = &H8
        SOL_5_ON = &H4
        SOL_5_OFF = &H2
    End Enum

    ''' <summary>
    ''' The one USB serial handle this instance uses. The constructor creates it, Open opens and
    ''' configures it, Close closes it, and every exchange in the class goes through it.
    ''' </summary>
    Private m_ftdiD2XX As Seldevio.FTDI232.FTDI232Driver
    ''' <summary>
    ''' Cached by ReadFWVersion as major * 100 + minor. It is 0 if the last read failed.
    ''' </summary>
    Private m_SwVersion As Integer
    ''' <summary>
    ''' Holds major * 100 + minor, set by ReadHWVersion or by a successful SetHWVer, so both paths
    ''' store the same encoding.
    ''' </summary>
    Private m_HwVersion As Integer
    ''' <summary>
    ''' Updated by ReadModelNumber, including to 0 on a failed read, and by a successful
    ''' SetModelNumber.
    ''' </summary>
    Private m_ModelNum As MODELS
    ''' <summary>
    ''' EnterFWUpgradeMode sets this to 1 once the unit's ready sequence arrives, and ProgramBytes
    ''' refuses to write unless it is 1. No shown code sets it back to another value.
    ''' </summary>
    Private m_FwUpgradeStage As Integer
    ''' <summary>
    ''' Serial numbers of matching devices that no instance has claimed. The devNum given to Open is
    ''' an index into this list, which every read of NumDevices clears and rebuilds.
    ''' </summary>
    Private FTDevNames As New ArrayList(1)
    ''' <summary>
    ''' Serial number of the device this instance opened. Close uses the empty value to know that
    ''' nothing is open and that the shared list holds no entry for this instance.
    ''' </summary>
    Private mUsbSerialNumber As String = ""


    ''' <summary>
    ''' Creates the wrapper without opening any device. Open must be called before any command
    ''' method can write.
    ''' </summary>
    Public Sub New()
        m_ftdiD2XX = New Seldevio.FTDI232.FTDI232Driver()
    End Sub

    ''' <summary>
    ''' Calls Close so that an instance which is never closed still removes its serial number from
    ''' the shared list and closes its handle when collected.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Me.Close()
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    ''' <summary>
    ''' devNum indexes the list from the latest NumDevices read. An index past its end reaches
    ''' RaiseException, which throws, so the Return False after it is not reached. The serial number
    ''' is recorded in the shared list before the open is tried, so it stays claimed until Close
    ''' even if opening fails.
    ''' </summary>
    Public Function Open(ByVal devNum As UInteger, ByVal baud As BAUD_RATE) As Boolean
        Dim retval As Boolean

        If ((devNum >= FTDevNames.Count)) Then
            RaiseException()
            Return False
        End If

        mUsbSerialNumber = CStr(FTDevNames.Item(devNum))

        'the FTDI object logs the number of open devices
        FTDevNumbers.Add(mUsbSerialNumber)

        ' Opens by serial number rather than by enumeration index, so the right unit is found even
        ' if devices are re-enumerated in a different order.
        retval = m_ftdiD2XX.Open(mUsbSerialNumber, FTDI232Driver.DEVICE_INFO.SERIAL_NUMBER)

        ' The non-short-circuit And evaluates every setup call even after an earlier one fails,
        ' and the result is True only if all of them returned True.
        retval = retval And m_ftdiD2XX.SetBaudRate(baud)
        retval = retval And m_ftdiD2XX.SetDataCharacteristics(FTDI232Driver.WORD_LENGTH.BITS_8, FTDI232Driver.STOP_BITS.STOP_BITS_1, FTDI232Driver.PARITY.NONE)
        ' RTS/CTS hardware flow control. WriteAndRead, EnterFWUpgradeMode and ProgramBytes also
        ' poll GetCTS themselves before writing.
        retval = retval And m_ftdiD2XX.SetFlowControl(FTDI232Driver.FLOWCONTROL.CTS_RTS, ChrW(0), ChrW(0))
        ' Sets 64-byte USB transfer sizes in each direction.
        retval = retval And m_ftdiD2XX.SetUSBParameters(64, 64)
        ' Sets 3000 ms read and write timeouts on the handle. These bound each single wrapper
        ' call, separately from the per-command deadlines the methods below keep.
        retval = retval And m_ftdiD2XX.SetTimeouts(3000, 3000)

        ' The final check that the handle reports itself open.
        retval = retval And FTDIOpened()

        Open = retval
    End Function

    ''' <summary>
    ''' Does nothing when no device is recorded, so an explicit Close followed by the one in
    ''' Finalize is harmless. Removing the serial number lets a later NumDevices read list the
    ''' device again for any instance.
    ''' </summary>
    Public Sub Close()
        If (mUsbSerialNumber <> "") Then
            If (m_ftdiD2XX.IsOpen = True) Then
                m_ftdiD2XX.Close()
            End If

            'the FTDI object logs the number of open devices
            FTDevNumbers.Remove(mUsbSerialNumber)

            ' Clearing the serial number marks the instance as closed for later Close calls and
            ' for UsbSerialNumber.
            mUsbSerialNumber = ""
        End If
    End Sub

    'from definition F4500_driver\Doc\F4500_Firmware_Upgrade_Serial_Protocol_Rev_D.doc

    'it is important first to query the target firmware version before trying
    'to enter the upgrade mode

    Public Function EnterFWUpgradeMode(ByVal fileSize As Long, ByVal timeoutMS As Integer) As Boolean
        ' A single deadline covers every phase: waiting for the unit's ready sequence, waiting for
        ' CTS and waiting for the '=' reply. The method returns True only when the size message
        ' has been written and the reply, with filler removed, ends in ACK, 0, ACK, '='. The
        ' header comment above asks that the firmware version be read first.
        Dim expiryTime As DateTime = DateTime.Now().AddMilliseconds(timeoutMS)
        Dim withinLimits As Boolean
        Dim aBuffIN(499) As Byte, numBytesRead As UInteger
        Dim i As Integer
        Dim data As String
        ' This eight-character sequence is built from the ESC, ACK and NAK constants and the value
        ' 1. It is searched for as a substring of everything received, so it may arrive split over
        ' several reads or after other bytes.
        Dim SWDownMess As New String(New Char() {ChrW(ESC), ChrW(ESC), _
                                     ChrW(ACK), ChrW(1), _
                                     ChrW(ESC), ChrW(NAK), _
                                     ChrW(ESC), ChrW(ESC)})
        ' A 15-byte size message made of ':' (&H3A), ACK, ACK, ESC, ACK, ESC, then eight uppercase
        ' hex digits of fileSize (most significant first), then a line feed (&HA). For fileSize
        ' 4660 (&H1234) the digits are "00001234". Only the low 32 bits of fileSize are encoded.
        Dim aBuffOut(14) As Byte

        aBuffOut(0) = &H3A
        aBuffOut(1) = ACK
        aBuffOut(2) = ACK
        aBuffOut(3) = ESC
        aBuffOut(4) = ACK
        aBuffOut(5) = ESC
        ' Index 13 takes nibble 0 and index 6 takes nibble 7. Each shift of 4 * k moves nibble k
        ' into the low four bits, where MakeHexChar masks it.
        aBuffOut(13) = MakeHexChar((fileSize >> (4 * 0)) And &HF)
        aBuffOut(12) = MakeHexChar((fileSize >> (4 * 1)) And &HF)
        aBuffOut(11) = MakeHexChar((fileSize >> (4 * 2)) And &HF)
        aBuffOut(10) = MakeHexChar((fileSize >> (4 * 3)) And &HF)
        aBuffOut(9) = MakeHexChar((fileSize >> (4 * 4)) And &HF)
        aBuffOut(8) = MakeHexChar((fileSize >> (4 * 5)) And &HF)
        aBuffOut(7) = MakeHexChar((fileSize >> (4 * 6)) And &HF)
        aBuffOut(6) = MakeHexChar((fileSize >> (4 * 7)) And &HF)
        aBuffOut(14) = &HA


        withinLimits = False

        ' Clears pending output before listening for the ready sequence.
        m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.PURGE_TX)
        data = ""
        ' Polls every 10 ms and keeps appending to data, which is never cleared, so the substring
        ' test sees all input received since the call began.
        While ((withinLimits = False) And (DateTime.Now() < expiryTime))
            Thread.Sleep(10)
            numBytesRead = m_ftdiD2XX.ReadBytes(aBuffIN)
            For i = 0 To numBytesRead - 1
                data = (data & ChrW(aBuffIN(i)))
            Next
            If (data.Contains(SWDownMess)) Then
                m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.PURGE_TX)

                Dim gotResponse As Boolean = False
                Dim str As String = ""

                ' This is set as soon as the ready sequence is seen, before the size message is
                ' acknowledged. ProgramBytes is therefore enabled even when the rest of this
                ' method returns False.
                m_FwUpgradeStage = 1

                ' Waits in 10 ms steps for the unit to raise CTS, within the same overall
                ' deadline.
                While Not m_ftdiD2XX.GetCTS() AndAlso DateTime.Now() < expiryTime
                    Thread.Sleep(10)
                End While

                If m_ftdiD2XX.GetCTS() Then

                    'need to clear the buffer of all the incoming data from the serial port
                    m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.RX)

                    ' If this write fails, data still holds the ready sequence, so the next pass
                    ' of the outer loop tries the CTS wait and the write again until the deadline.
                    withinLimits = m_ftdiD2XX.WriteBytes(aBuffOut, 15)


                    If withinLimits Then
                        gotResponse = False
                        str = ""
                        ' This loop does not sleep between reads. It stops at the first '='
                        ' (&H3D), and any bytes after it in the same read are dropped.
                        While (Not gotResponse AndAlso DateTime.Now() < expiryTime)
                            numBytesRead = m_ftdiD2XX.ReadBytes(aBuffIN)
                            If numBytesRead > 0 Then
                                For l_idx As Integer = 0 To numBytesRead - 1
                                    str = str & ChrW(aBuffIN(l_idx))
                                    If aBuffIN(l_idx) = &H3D Then
                                        gotResponse = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End While

                        ' No '=' before the deadline leaves the size message unanswered.
                        withinLimits = gotResponse
                        If gotResponse Then
                            ' '+' and '_' are removed before the tail is tested, so they cannot
                            ' sit between the four expected characters.
                            str = str.Replace("+", "")
                            str = str.Replace("_", "")

                            Dim l_Length As Integer = str.Length
                            ' Only the last four characters are tested, so any text received
                            ' earlier in the reply has no effect on the result.
                            Dim l_chars() As Char = str.ToCharArray(l_Length - 4, 4)

                            If AscW(l_chars(0)) = ACK AndAlso AscW(l_chars(1)) = &H0 AndAlso AscW(l_chars(2)) = ACK AndAlso AscW(l_chars(3)) = &H3D Then
                                withinLimits = True
                            Else
                                withinLimits = False
                            End If
                            ' Leaves the outer loop whether or not the tail matched, so a wrong
                            ' reply returns False at once instead of waiting for the deadline.
                            Exit While
                        End If
                    End If
                End If
            End If
        End While

        EnterFWUpgradeMode = withinLimits
    End Function

    ''' <summary>
    ''' Converts the low four bits of i to an uppercase ASCII hex digit. For example, 9 gives
    ''' Asc("0") + 9 = 57 ('9'), and 11 gives 11 - 10 + Asc("A") = 66 ('B').
    ''' </summary>
    Private Function MakeHexChar(ByVal i As Long) As Byte
        Dim d As Byte

        ' The mask means callers may pass a value with higher bits set and only nibble 0 is used.
        d = i And &HF
        If (d > 9) Then
            d = d - 10
            d = d + Asc("A")
        Else
            d = d + Asc("0")
        End If

        MakeHexChar = d
    End Function

    ''' <summary>
    ''' Reads until a '-' (&amp;H2D), removes '+' and '_', and tests the last six characters. ESC
    ''' ESC ACK ACK ESC '-' gives ERROR_OK. ESC ESC NAK d ESC '-' maps the digit d to a member by
    ''' ordinal. Anything else, or no '-' before the deadline, gives ERROR_UNKNOWN.
    ''' </summary>
    Public Function CheckFWUpgradeResult(ByVal timeoutMS As Integer) As FW_LOAD_ERRORS
        Dim expiryTime As DateTime
        Dim withinLimits As Boolean
        Dim aBuffIN(999) As Byte, numBytesRead As UInteger
        Dim i As Integer
        Dim iError As Integer
        Dim retVal As FW_LOAD_ERRORS = FW_LOAD_ERRORS.ERROR_UNKNOWN
        Dim chars() As Char
        Dim data As String

        expiryTime = DateTime.Now().AddMilliseconds(timeoutMS)
        withinLimits = False


        data = ""
        ' This read loop does not sleep, so it polls the port continuously until a '-' arrives or
        ' the deadline passes.
        While ((withinLimits = False) And (DateTime.Now() < expiryTime))
            numBytesRead = m_ftdiD2XX.ReadBytes(aBuffIN)
            If (numBytesRead > 0) Then
                For i = 0 To numBytesRead - 1
                    data = data & ChrW(aBuffIN(i))
                    If aBuffIN(i) = &H2D Then
                        withinLimits = True
                        ' Exit While leaves the outer read loop straight from inside the For, so
                        ' any bytes after the '-' in the same read are ignored.
                        Exit While
                    End If
                Next
            End If
        End While

        If withinLimits = True Then
            data = data.Replace("+", "")
            data = data.Replace("_", "")
            i = data.Length
            chars = data.ToCharArray(i - 6, 6)
            If (AscW(chars(0)) = ESC AndAlso AscW(chars(1)) = ESC AndAlso AscW(chars(2)) = ACK AndAlso AscW(chars(3)) = ACK AndAlso AscW(chars(4)) = ESC AndAlso chars(5) = "-"c) Then
                retVal = FW_LOAD_ERRORS.ERROR_OK
            ElseIf AscW(chars(0)) = ESC AndAlso AscW(chars(1)) = ESC AndAlso AscW(chars(2)) = NAK AndAlso AscW(chars(4)) = ESC AndAlso chars(5) = "-"c Then
                ' The status character is an ASCII digit, and subtracting &H30 gives its ordinal.
                ' For example, '1' (&H31) gives 1, which is ERROR_CHECKSUM.
                iError = AscW(chars(3)) - &H30
                ' Only ordinals 0 to 5 (ERROR_NO_MAIN through ERROR_OK) are accepted. Any other
                ' character leaves retVal at ERROR_UNKNOWN.
                If ((iError >= FW_LOAD_ERRORS.ERROR_NO_MAIN) AndAlso (iError <= FW_LOAD_ERRORS.ERROR_OK)) Then
                    retVal = CType(iError, FW_LOAD_ERRORS)
                End If
            End If
            Return retVal
        End If

        Return FW_LOAD_ERRORS.ERROR_UNKNOWN
    End Function

    ''' <summary>
    ''' Writes one block unchanged and waits for the unit to echo a line ending in a line feed. It
    ''' returns True only when the echo, with '+' and '_' removed, equals the block text. If
    ''' EnterFWUpgradeMode has not set the stage to 1 it returns False without writing, and it also
    ''' returns False when the port is closed or bytes is Nothing.
    ''' </summary>
    Public Function ProgramBytes(ByRef bytes As Byte(), ByVal numBytes As Integer, ByVal timeoutMS As Integer) As Boolean
        'returns true if no errors
        Dim withinLimits As Boolean
        Dim aBuffIN(499) As Byte, numBytesRead As UInteger
        Dim expiryTime As DateTime = DateTime.Now.AddMilliseconds(timeoutMS)
        Dim lineReceived As Boolean
        Dim i As Integer
        ' The unit's echo is compared against the text of the block.
        Dim blockText As String = System.Text.Encoding.UTF8.GetString(bytes, 0, numBytes)
        Dim data As String


        ' Trailing NUL characters are cut, so zero padding after the text in a fixed-size buffer
        ' plays no part in the comparison.
        blockText = blockText.TrimEnd(New Char() {CType(vbNullChar, Char)})

        withinLimits = False
        If ((m_ftdiD2XX.IsOpen()) AndAlso Not (bytes Is Nothing)) Then
            'this is executed only if we are in the bootloader and certain parameters were passed
            If m_FwUpgradeStage = 1 Then
                'need to clear the buffer of all the incoming data from the serial port
                m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.RX)
                ' lineReceived and data are reset again just before the echo is read, so these
                ' first assignments are not what the comparison uses.
                lineReceived = False
                data = ""

                ' Waits for CTS without sleeping, bounded only by the deadline.
                While Not m_ftdiD2XX.GetCTS() AndAlso DateTime.Now() < expiryTime
                End While

                If m_ftdiD2XX.GetCTS() = True Then
                    ' After CTS rises, the code pauses 10 ms and then purges input a second time,
                    ' so bytes that arrived while waiting are not taken as part of the echo.
                    Thread.Sleep(10)

                    'need to clear the buffer of all the incoming data from the serial port
                    m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.RX)

                    ' Exactly numBytes bytes are sent, even if the array is longer, and a failed
                    ' write skips the echo check and returns False.
                    withinLimits = m_ftdiD2XX.WriteBytes(bytes, numBytes)


                    If withinLimits = True Then
                        lineReceived = False
                        data = ""
                        ' Polls NumInBytes, sleeps 10 ms while nothing is waiting, and stops at
                        ' the first line feed (&HA). That line feed is appended before the test,
                        ' so it stays in data, and the block text must also end in a line feed to
                        ' match.
                        While Not lineReceived AndAlso DateTime.Now() < expiryTime
                            If m_ftdiD2XX.NumInBytes() > 0 Then
                                numBytesRead = m_ftdiD2XX.ReadBytes(aBuffIN)
                                If numBytesRead > 0 Then
                                    For i = 0 To numBytesRead - 1
                                        data = data & ChrW(aBuffIN(i))
                                        If aBuffIN(i) = &HA Then
                                            lineReceived = True
                                            Exit While
                                        End If
                                    Next
                                End If
                            Else
                                Thread.Sleep(10)
                            End If
                        End While
                        ' Filler is removed only from a complete line. Without a line feed before
                        ' the deadline, the raw partial data is compared and does not match a
                        ' block ending in a line feed.
                        If lineReceived Then
                            data = data.Replace("+", "")
                            data = data.Replace("_", "")
                        End If

                        ' The comparison is exact and case-sensitive over the whole string, so any
                        ' extra, missing or changed character fails the block.
                        If Not data = blockText Then
                            withinLimits = False
                        End If
                    End If
                End If
            Else
                Return False
            End If
        End If

        ProgramBytes = withinLimits
    End Function

    ''' <summary>
    ''' The common pattern for short commands: no payload, a 2-byte reply that must begin with ACK,
    ''' a 1000 ms deadline and a retry count of 3. In WriteAndRead that allows up to four sends. The
    ''' frame sent is 1B 06 21, where &amp;H21 is ESC (27) plus code 6.
    ''' </summary>
    Public Function SetPCControl() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_PC_CONTROL, bufRx, Nothing, 1000, 3)) Then
            bRet = True
        End If

        SetPCControl = bRet
    End Function

    ''' <summary>
    ''' Same exchange as SetPCControl with a different command code, and no data is sent.
    ''' </summary>
    Public Function SetPCScreen() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_PC_SCREEN, bufRx, Nothing, 1000, 3)) Then
            bRet = True
        End If

        SetPCScreen = bRet
    End Function

    ''' <summary>
    ''' Builds a 47-byte payload: font, the low byte of code, x and y as big-endian 16-bit values,
    ''' then up to 40 text characters, one byte each, zero-padded. For example, x = 300 gives 01 2C.
    ''' </summary>
    Public Function SetPCText(ByVal font As Integer, ByVal code As Char, ByVal x As Integer, ByVal y As Integer, ByVal text As String) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim buf(46) As Byte

        bRet = False
        For i As Integer = 0 To 46
            buf(i) = 0
        Next

        buf(0) = CType(font, Byte)
        buf(1) = CType(AscW(code), Byte)
        buf(2) = CType((x >> 8) And &HFF, Byte)
        buf(3) = CType(x And &HFF, Byte)
        buf(4) = CType((y >> 8) And &HFF, Byte)
        buf(5) = CType(y And &HFF, Byte)

        ' Cutting the text to 40 characters keeps it within indexes 6 to 45, so the last byte
        ' (index 46) is always 0.
        If (text.Length() > 40) Then
            text = text.Substring(0, 40)
        End If
        For i As Integer = 0 To text.Length - 1
            buf(i + 6) = CType(AscW(text.Chars(i)), Byte)
        Next

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_PC_TEXT, bufRx, buf, 1000, 3)) Then
            bRet = True
        End If

        SetPCText = bRet
    End Function

    ''' <summary>
    ''' Sends code as a single byte. CType to Byte accepts only 0 to 255.
    ''' </summary>
    Public Function SendMacro(ByVal code As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim buf(0) As Byte

        bRet = False
        buf(0) = CType(code, Byte)

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_PC_MACRO, bufRx, buf, 1000, 3)) Then
            bRet = True
        End If

        SendMacro = bRet
    End Function

    ''' <summary>
    ''' Sends 1 to switch the sensors on and 0 to switch them off, and returns True when an ACK-led
    ''' reply comes back in time.
    ''' </summary>
    Public Function SetSensorsPower(ByVal [on] As Boolean) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim buf(0) As Byte

        bRet = False
        If ([on]) Then
            buf(0) = 1
        Else
            buf(0) = 0

        End If
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_SENSOR_POWER, bufRx, buf, 1000, 3)) Then
            bRet = True
        End If

        SetSensorsPower = bRet
    End Function

    ''' <summary>
    ''' Reads a 21-byte reply. Byte 2 equal to 77 sets OnBattery False, and any other value sets it
    ''' True. Bytes 3 to 6 are whole-number values. Then come big-endian pairs: oxygen in tenths
    ''' (7-8), pressure in hundredths (9-10), flow (11-12), manifold (13-14), a sign byte (15)
    ''' before dewpoint in hundredths (16-17), and a sign byte (18) before raw dewpoint in tenths
    ''' (19-20). The return value is the last signed integer decoded, or 0.
    ''' </summary>
    Public Function ReadSensorValues(ByRef OnBattery As Boolean, ByRef Battery1Percent As Integer, ByRef Battery2Percent As Integer, ByRef AirTemp As Integer, ByRef AmbTemp As Integer, ByRef Oxygen As Single, ByRef Pressure As Single, ByRef Flow As Integer, ByRef Manifold As Integer, ByRef Dewpoint As Single, ByRef RawDewpoint As Single) As Integer
        Dim buf(29) As Byte
        Dim iVal As Integer
        Dim numIn As Integer = 21
        Dim idx As Integer

        iVal = 0
        If (WriteAndRead(numIn, numIn, F4500_DRIVER_COMMANDS.CMD_GET_SENSOR_READINGS, buf, Nothing, 500, 3)) Then
            If buf(2) = 77 Then
                OnBattery = False
            Else
                OnBattery = True
            End If
            Battery1Percent = buf(3)
            Battery2Percent = buf(4)
            AirTemp = buf(5)
            AmbTemp = buf(6)

            ' Each pair is high byte * 256 + low byte. Oxygen bytes 00 D2 give 210, which becomes
            ' 21.0.
            iVal = (buf(7) * 256) + buf(8)
            Oxygen = iVal
            Oxygen = Oxygen / 10.0F
            iVal = (buf(9) * 256) + buf(10)
            Pressure = iVal
            Pressure = Pressure / 100.0F
            iVal = (buf(11) * 256) + buf(12)
            Flow = iVal
            iVal = (buf(13) * 256) + buf(14)
            Manifold = iVal
            ' A '-' (&H2D) in byte 15 negates the value. Bytes 15 to 17 of 2D 01 2C give -300,
            ' which becomes a Dewpoint of -3.00.
            iVal = (buf(16) * 256) + buf(17)
            If buf(15) = &H2D Then iVal = -iVal
            Dewpoint = iVal
            Dewpoint = Dewpoint / 100.0F
            ' Raw dewpoint uses the same sign-then-magnitude layout from offset 18, but is divided
            ' by 10 instead of 100.
            idx = 18
            iVal = (buf(idx + 1) * 256) + buf(idx + 2)
            If buf(idx) = &H2D Then iVal = -iVal
            RawDewpoint = iVal
            RawDewpoint = RawDewpoint / 10.0F
            idx = idx + 3
        Else
            ' On failure every numeric output is zeroed, but OnBattery keeps whatever value the
            ' caller passed in.
            Battery1Percent = 0
            Battery2Percent = 0
            AirTemp = 0
            AmbTemp = 0
            Oxygen = 0.0F
            Pressure = 0.0F
            Flow = 0
            Manifold = 0
            Dewpoint = 0.0F
            RawDewpoint = 0.0F
        End If


        ' Returns the signed raw dewpoint times ten on success, for example -123 for -12.3, and 0
        ' on failure.
        ReadSensorValues = iVal
    End Function

    ''' <summary>
    ''' Reads a 5-byte reply: a sign byte at index 2 and an unscaled big-endian magnitude at 3-4.
    ''' </summary>
    Public Function ReadDewpointAverage() As Integer
        Dim bufRx(4) As Byte
        Dim iVal As Integer
        If (WriteAndRead(5, 5, F4500_DRIVER_COMMANDS.CMD_GET_DEWPOINT_AVERAGE, bufRx, Nothing, 500, 3)) Then
            iVal = (bufRx(3) * 256) + bufRx(4)
        Else
            iVal = 0
        End If

        ' This sign test also runs after a failed read. WriteAndRead leaves bufRx untouched on
        ' failure, so the byte is still 0 and the result stays 0.
        If bufRx(2) = &H2D Then iVal = -iVal

        ReadDewpointAverage = iVal
    End Function

    ''' <summary>
    ''' Sends slope and offset as 4-byte big-endian values. A negative number goes out in two's
    ''' complement, so slope = -1 is sent as FF FF FF FF.
    ''' </summary>
    Public Function SetDewpointCalibration(ByVal slope As Integer, ByVal offset As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(7) As Byte

        bRet = False

        bufTx(0) = CType((slope >> 24) And &HFF, Byte)
        bufTx(1) = CType((slope >> 16) And &HFF, Byte)
        bufTx(2) = CType((slope >> 8) And &HFF, Byte)
        bufTx(3) = CType(slope And &HFF, Byte)
        bufTx(4) = CType((offset >> 24) And &HFF, Byte)
        bufTx(5) = CType((offset >> 16) And &HFF, Byte)
        bufTx(6) = CType((offset >> 8) And &HFF, Byte)
        bufTx(7) = CType(offset And &HFF, Byte)
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_DEWPOINT_CAL, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetDewpointCalibration = bRet
    End Function

    ''' <summary>
    ''' Reads an unsigned 16-bit value from reply bytes 2-3, giving 0 to 65535. It returns 0 on
    ''' failure, which looks the same as a reading of 0.
    ''' </summary>
    Public Function ReadFlowPressureAverage() As Integer
        Dim bufRx(3) As Byte
        Dim iVal As Integer
        If (WriteAndRead(4, 4, F4500_DRIVER_COMMANDS.CMD_GET_FLOW_AVERAGE, bufRx, Nothing, 500, 3)) Then
            iVal = (bufRx(2) * 256) + bufRx(3)
        Else
            iVal = 0
        End If

        ReadFlowPressureAverage = iVal
    End Function

    ''' <summary>
    ''' The slope takes four bytes but only the low 16 bits of offset are sent. The deadline is 3000
    ''' ms, longer than for the other short commands.
    ''' </summary>
    Public Function SetFlowCalibration(ByVal slope As Integer, ByVal offset As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(1) As Byte
        Dim bufTx(5) As Byte

        bRet = False

        bufTx(0) = CType((slope >> 24) And &HFF, Byte)
        bufTx(1) = CType((slope >> 16) And &HFF, Byte)
        bufTx(2) = CType((slope >> 8) And &HFF, Byte)
        bufTx(3) = CType(slope And &HFF, Byte)
        bufTx(4) = CType((offset >> 8) And &HFF, Byte)
        bufTx(5) = CType(offset And &HFF, Byte)
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_FLOW_CAL, bufRx, bufTx, 3000, 3)) Then
            bRet = True
        End If

        SetFlowCalibration = bRet
    End Function

    ''' <summary>
    ''' All outputs are zeroed first, so a failed read returns False with zeros. The 42-byte reply
    ''' holds, from index 2: flow slope (4 bytes), flow offset (2), manifold slope (4), manifold
    ''' offset (2), five port rates (4 each) and dewpoint slope and offset (4 each).
    ''' </summary>
    Public Function ReadCalibrationInfo( _
    <Out()> ByRef flowSlope As Integer, _
    <Out()> ByRef flowOffset As Integer, _
    <Out()> ByRef manifoldSlope As Integer, _
    <Out()> ByRef manifoldOffset As Integer, _
    <Out()> ByRef port1FlowRate As Integer, _
    <Out()> ByRef port2FlowRate As Integer, _
    <Out()> ByRef port3FlowRate As Integer, _
    <Out()> ByRef port4FlowRate As Integer, _
    <Out()> ByRef port5FlowRate As Integer, _
    <Out()> ByRef dewpointSlope As Integer, _
    <Out()> ByRef dewpointOffset As Integer _
    ) As Boolean
        Dim bufRx(41) As Byte
        Dim bRet As Boolean

        bRet = False

        flowSlope = 0
        flowOffset = 0
        manifoldSlope = 0
        manifoldOffset = 0
        port1FlowRate = 0
        port2FlowRate = 0
        port3FlowRate = 0
        port4FlowRate = 0
        port5FlowRate = 0
        dewpointSlope = 0
        dewpointOffset = 0
        If (WriteAndRead(42, 42, F4500_DRIVER_COMMANDS.CMD_GET_CALIBRATION_PARAMETERS, bufRx, Nothing, 1000, 3)) Then
            ' Four-byte fields are put back together by shifting, and a top byte of &H80 or above
            ' gives a negative Integer. This means negative values written by the setters read
            ' back unchanged.
            flowSlope = (CInt(bufRx(2)) << 24) + (CInt(bufRx(3)) << 16) + (CInt(bufRx(4)) << 8) + bufRx(5)
            ' Two-byte offsets are read as unsigned. An offset of -1 sent by SetFlowCalibration as
            ' FF FF therefore reads back as 65535.
            flowOffset = (CInt(bufRx(6)) << 8) + bufRx(7)
            manifoldSlope = (CInt(bufRx(8)) << 24) + (CInt(bufRx(9)) << 16) + (CInt(bufRx(10)) << 8) + bufRx(11)
            manifoldOffset = (CInt(bufRx(12)) << 8) + bufRx(13)
            port1FlowRate = (CInt(bufRx(14)) << 24) + (CInt(bufRx(15)) << 16) + (CInt(bufRx(16)) << 8) + bufRx(17)
            port2FlowRate = (CInt(bufRx(18)) << 24) + (CInt(bufRx(19)) << 16) + (CInt(bufRx(20)) << 8) + bufRx(21)
            port3FlowRate = (CInt(bufRx(22)) << 24) + (CInt(bufRx(23)) << 16) + (CInt(bufRx(24)) << 8) + bufRx(25)
            port4FlowRate = (CInt(bufRx(26)) << 24) + (CInt(bufRx(27)) << 16) + (CInt(bufRx(28)) << 8) + bufRx(29)
            port5FlowRate = (CInt(bufRx(30)) << 24) + (CInt(bufRx(31)) << 16) + (CInt(bufRx(32)) << 8) + bufRx(33)
            dewpointSlope = (CInt(bufRx(34)) << 24) + (CInt(bufRx(35)) << 16) + (CInt(bufRx(36)) << 8) + bufRx(37)
            dewpointOffset = (CInt(bufRx(38)) << 24) + (CInt(bufRx(39)) << 16) + (CInt(bufRx(40)) << 8) + bufRx(41)
            bRet = True
        End If

        ReadCalibrationInfo = bRet
    End Function

    ''' <summary>
    ''' Sends the command with no payload, so which defaults are applied is decided by the unit.
    ''' </summary>
    Public Function SetCalDefaults() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_CAL_DEFAULTS, bufRx, Nothing, 1000, 3)) Then
            bRet = True
        End If

        SetCalDefaults = bRet
    End Function

    ''' <summary>
    ''' Sends five 4-byte big-endian values, 20 bytes in all, in the same order ReadCalibrationInfo
    ''' returns the port rates.
    ''' </summary>
    Public Function SetPortCalibration(ByVal port1 As Integer, ByVal port2 As Integer, ByVal port3 As Integer, ByVal port4 As Integer, ByVal port5 As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(19) As Byte

        bRet = False

        bufTx(0) = CType((port1 >> 24) And &HFF, Byte)
        bufTx(1) = CType((port1 >> 16) And &HFF, Byte)
        bufTx(2) = CType((port1 >> 8) And &HFF, Byte)
        bufTx(3) = CType(port1 And &HFF, Byte)
        bufTx(4) = CType((port2 >> 24) And &HFF, Byte)
        bufTx(5) = CType((port2 >> 16) And &HFF, Byte)
        bufTx(6) = CType((port2 >> 8) And &HFF, Byte)
        bufTx(7) = CType(port2 And &HFF, Byte)
        bufTx(8) = CType((port3 >> 24) And &HFF, Byte)
        bufTx(9) = CType((port3 >> 16) And &HFF, Byte)
        bufTx(10) = CType((port3 >> 8) And &HFF, Byte)
        bufTx(11) = CType(port3 And &HFF, Byte)
        bufTx(12) = CType((port4 >> 24) And &HFF, Byte)
        bufTx(13) = CType((port4 >> 16) And &HFF, Byte)
        bufTx(14) = CType((port4 >> 8) And &HFF, Byte)
        bufTx(15) = CType(port4 And &HFF, Byte)
        bufTx(16) = CType((port5 >> 24) And &HFF, Byte)
        bufTx(17) = CType((port5 >> 16) And &HFF, Byte)
        bufTx(18) = CType((port5 >> 8) And &HFF, Byte)
        bufTx(19) = CType(port5 And &HFF, Byte)
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_PORT_CAL, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetPortCalibration = bRet
    End Function

    ''' <summary>
    ''' The 150 ms deadline is shorter than most, so fewer of the four allowed sends may fit before
    ''' it passes.
    ''' </summary>
    Public Function SetFan(ByVal [on] As Boolean) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim buf(0) As Byte

        bRet = False
        If ([on]) Then
            buf(0) = 1
        Else
            buf(0) = 0
        End If

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_FAN, bufRx, buf, 150, 3)) Then
            bRet = True
        End If

        SetFan = bRet
    End Function

    ''' <summary>
    ''' Sends the high byte of the mask, then the low byte, then 1 for on or 0 for off. SOL_2_ON
    ''' (&amp;H200) with on = True goes out as 02 00 01.
    ''' </summary>
    Public Function SetSolenoids(ByVal solCode As SOLENOIDS, ByVal [on] As Boolean) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(2) As Byte
        Dim l_iVal As Integer

        bRet = False
        l_iVal = CInt(solCode)
        bufTx(0) = CType(l_iVal >> 8, Byte)
        bufTx(1) = CType(l_iVal And &HFF, Byte)
        If ([on]) Then
            bufTx(2) = 1
        Else
            bufTx(2) = 0
        End If

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_SOLENOIDS, bufRx, bufTx, 150, 3)) Then
            bRet = True
        End If

        SetSolenoids = bRet
    End Function

    ''' <summary>
    ''' Sends a 16-bit mask high byte first. ReadAllowedStandards reads it back in the same order,
    ''' and bits above 15 are dropped.
    ''' </summary>
    Public Function SetStandards(ByVal standards As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(1) As Byte

        bRet = False
        bufTx(0) = CType((standards >> 8) And &HFF, Byte)
        bufTx(1) = CType(standards And &HFF, Byte)

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_ALLOWED_STANDARDS, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetStandards = bRet
    End Function

    ''' <summary>
    ''' Sends the reset command with a 150 ms deadline and no payload.
    ''' </summary>
    Public Function ResetF4500() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_RESET, bufRx, Nothing, 150, 3)) Then
            bRet = True
        End If

        ResetF4500 = bRet
    End Function

    ''' <summary>
    ''' Sends the local clock as six one-byte fields: day, month, year minus 2000, hour, minute and
    ''' second. Only years 2000 to 2255 fit in the year byte.
    ''' </summary>
    Public Function SetDateTime() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(5) As Byte

        Dim day As Integer
        Dim month As Integer
        Dim year As Integer
        Dim hour As Integer
        Dim minute As Integer
        Dim second As Integer
        Dim l_dttmDateTime As DateTime = System.DateTime.Now

        bRet = False
        day = l_dttmDateTime.Day
        month = l_dttmDateTime.Month
        year = l_dttmDateTime.Year - 2000
        hour = l_dttmDateTime.Hour
        minute = l_dttmDateTime.Minute
        second = l_dttmDateTime.Second

        bufTx(0) = CType(day, Byte)
        bufTx(1) = CType(month, Byte)
        bufTx(2) = CType(year, Byte)
        bufTx(3) = CType(hour, Byte)
        bufTx(4) = CType(minute, Byte)
        bufTx(5) = CType(second, Byte)

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_DATETIME, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetDateTime = bRet
    End Function

    ''' <summary>
    ''' Same layout as the overload above, but uses the caller's value. DateTime.Kind is ignored, so
    ''' the fields are sent exactly as the value holds them.
    ''' </summary>
    Public Function SetDateTime(ByVal datetime As DateTime) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(5) As Byte

        Dim day As Integer
        Dim month As Integer
        Dim year As Integer
        Dim hour As Integer
        Dim minute As Integer
        Dim second As Integer

        bRet = False
        day = datetime.Day
        month = datetime.Month
        year = datetime.Year - 2000
        hour = datetime.Hour
        minute = datetime.Minute
        second = datetime.Second

        bufTx(0) = CType(day, Byte)
        bufTx(1) = CType(month, Byte)
        bufTx(2) = CType(year, Byte)
        bufTx(3) = CType(hour, Byte)
        bufTx(4) = CType(minute, Byte)
        bufTx(5) = CType(second, Byte)

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_DATETIME, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetDateTime = bRet
    End Function

    ''' <summary>
    ''' No date is sent, so the date recorded is whatever the unit uses itself. GetCalDate reads it
    ''' back.
    ''' </summary>
    Public Function SetCalDate() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_CALDATE, bufRx, Nothing, 1000, 3)) Then
            bRet = True
        End If

        SetCalDate = bRet
    End Function

    ''' <summary>
    ''' Sends major and minor as one byte each. On success it caches major * 100 + minor, so 2 and 5
    ''' give 205, the same encoding ReadHWVersion uses.
    ''' </summary>
    Public Function SetHWVer(ByVal Maj As Integer, ByVal Min As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(1) As Byte

        bRet = False
        bufTx(0) = CType(Maj, Byte)
        bufTx(1) = CType(Min, Byte)
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_HW_VERSION, bufRx, bufTx, 1000, 3)) Then
            m_HwVersion = (Maj * 100) + Min
            bRet = True
        End If

        SetHWVer = bRet
    End Function

    ''' <summary>
    ''' The cached model number changes only after the unit acknowledges, so a failed send leaves
    ''' m_ModelNum as it was.
    ''' </summary>
    Public Function SetModelNumber(ByVal modelNum As MODELS) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(0) As Byte

        bRet = False
        bufTx(0) = CType(modelNum, Byte)
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_CAL_SET_MODEL_NUM, bufRx, bufTx, 1000, 3)) Then
            m_ModelNum = modelNum
            bRet = True
        End If

        SetModelNumber = bRet
    End Function

    ''' <summary>
    ''' Only the low 16 bits are sent, so serial 70000 (&amp;H11170) goes out as 11 70 and reads
    ''' back as 4464.
    ''' </summary>
    Public Function SetSerial(ByVal serial As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(1) As Byte

        bRet = False
        bufTx(0) = CType((serial >> 8) And &HFF, Byte)
        bufTx(1) = CType(serial And &HFF, Byte)
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_SERIAL, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetSerial = bRet
    End Function

    ''' <summary>
    ''' Returns the unsigned 16-bit serial, or 0 on failure, which cannot be told apart from a
    ''' stored serial of 0.
    ''' </summary>
    Public Function GetSerial() As Integer
        Dim bufRx(3) As Byte
        Dim iVal As Integer = 0
        If (WriteAndRead(4, 4, F4500_DRIVER_COMMANDS.CMD_GET_SERIAL, bufRx, Nothing, 150, 3)) Then
            iVal = (bufRx(2) * 256) + bufRx(3)
        End If

        GetSerial = iVal
    End Function

    ''' <summary>
    ''' Sends the code as a single byte, which GetH2OCode reads back.
    ''' </summary>
    Public Function SetH2OCode(ByVal code As Byte) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(0) As Byte

        bRet = False
        bufTx(0) = code
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_DEWPOINT_CODE, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetH2OCode = bRet
    End Function

    ''' <summary>
    ''' Returns the single byte at reply index 2, or 0 if the read fails.
    ''' </summary>
    Public Function GetH2OCode() As Byte
        Dim bufRx(2) As Byte
        Dim code As Byte = 0
        If (WriteAndRead(3, 3, F4500_DRIVER_COMMANDS.CMD_GET_DEWPOINT_CODE, bufRx, Nothing, 150, 3)) Then
            code = bufRx(2)
        End If

        GetH2OCode = code
    End Function

    ''' <summary>
    ''' Sends 1 for True and 0 for False.
    ''' </summary>
    Public Function SetDewpointIsAtPressure(ByVal at_pressure As Boolean) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(0) As Byte

        bRet = False
        If (at_pressure) Then
            bufTx(0) = 1
        Else
            bufTx(0) = 0
        End If
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_SET_DEWPOINT_IS_AT_PRESSURE, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        SetDewpointIsAtPressure = bRet
    End Function

    ''' <summary>
    ''' Only a reply byte of exactly 1 gives True. Any other value, or a failed read, gives False.
    ''' </summary>
    Public Function GetDewpointIsAtPressure() As Boolean
        Dim bufRx(2) As Byte
        Dim at_pressure As Boolean = False
        If (WriteAndRead(3, 3, F4500_DRIVER_COMMANDS.CMD_GET_DEWPOINT_IS_AT_PRESSURE, bufRx, Nothing, 150, 3)) Then
            If (bufRx(2) = 1) Then
                at_pressure = True
            End If
        End If

        GetDewpointIsAtPressure = at_pressure
    End Function

    ''' <summary>
    ''' Returns an unsigned 16-bit count from bytes 2-3, or 0 on failure.
    ''' </summary>
    Public Function GetTotalNumTests() As Integer
        Dim bufRx(3) As Byte
        Dim iVal As Integer = 0
        If (WriteAndRead(4, 4, F4500_DRIVER_COMMANDS.CMD_GET_TOTAL_TESTS, bufRx, Nothing, 150, 3)) Then
            iVal = (bufRx(2) * 256) + bufRx(3)
        End If

        GetTotalNumTests = iVal
    End Function

    ''' <summary>
    ''' The count is a single byte, so 0 to 255, and a failed read also returns 0.
    ''' </summary>
    Public Function GetNumTestsStored() As Integer
        Dim bufRx(2) As Byte
        Dim iVal As Integer = 0

        If (WriteAndRead(3, 3, F4500_DRIVER_COMMANDS.CMD_GET_NUM_TESTS_STORED, bufRx, Nothing, NUM_TESTS_TIMEOUT_MS, 3)) Then
            iVal = bufRx(2)
        End If

        GetNumTestsStored = iVal
    End Function

    ''' <summary>
    ''' Sends testNumber as one byte and reads four big-endian bytes, which are returned as
    ''' uppercase hex without leading zeros. Bytes 00 01 E2 40 give 123456, which becomes "1E240". A
    ''' failed read gives "0".
    ''' </summary>
    Public Function GetTestDateTimeCodedString(ByVal testNumber As Integer) As String
        Dim bufRx(5) As Byte
        Dim iVal As Integer = 0

        Dim aBuffOut(0) As Byte
        aBuffOut(0) = CType(testNumber, Byte)

        If (WriteAndRead(6, 6, F4500_DRIVER_COMMANDS.CMD_GET_TEST_DATE_TIME, bufRx, aBuffOut, 500, 3)) Then
            iVal = (CInt(bufRx(2)) << 24) + (CInt(bufRx(3)) << 16) + (CInt(bufRx(4)) << 8) + bufRx(5)
        End If

        Dim str As String = iVal.ToString("X")

        GetTestDateTimeCodedString = str
    End Function

    ''' <summary>
    ''' Day, month and year minus 2000 come from bytes 2 to 4, and the time is midnight. A failed
    ''' read returns DateTime.MinValue. Bytes that do not form a valid date make the DateTime
    ''' constructor throw instead.
    ''' </summary>
    Public Function GetCalDate() As DateTime
        Dim bufRx(4) As Byte
        Dim dttmDateTime As DateTime = DateTime.MinValue
        Dim day As Integer
        Dim month As Integer
        Dim year As Integer

        If (WriteAndRead(5, 5, F4500_DRIVER_COMMANDS.CMD_GET_CALDATE, bufRx, Nothing, 500, 3)) Then
            day = bufRx(2)
            month = bufRx(3)
            year = bufRx(4)
            year = year + 2000
            dttmDateTime = New DateTime(year, month, day, 0, 0, 0)
        End If

        GetCalDate = dttmDateTime
    End Function

    ''' <summary>
    ''' Reads a 61-byte record for one stored test. The layout from index 2: date (3 bytes), two
    ''' whole temperatures, sign plus dewpoint in tenths, oxygen in tenths, pressure and system
    ''' pressure in hundredths, a flag, flow, oil time, a flag, oil result, six 16-bit gas results,
    ''' the poly byte, air source, pass byte, standard, then a length-prefixed location. On failure
    ''' every output is zeroed and Location is set to FW_ERROR_STRING.
    ''' </summary>
    Public Function GetTestValues(ByVal testNumber As Integer, _
    ByRef TestDate As DateTime, _
    ByRef AirTemp As Single, _
    ByRef AmbTemp As Single, _
    ByRef Dewpoint As Single, _
    ByRef Oxygen As Single, _
    ByRef Pressure As Single, _
    ByRef SystemPressure As Single, _
    ByRef UseSystemPressure As Boolean, _
    ByRef Flow As Single, _
    ByRef OilTime As UInt16, _
    ByRef UseOilImpactor As Boolean, _
    ByRef OilResult As Byte, _
    ByRef WaterResult As UInt16, _
    ByRef CO2Result As UInt16, _
    ByRef COResult As Single, _
    ByRef NOXResult As UInt16, _
    ByRef SO2Result As UInt16, _
    ByRef H2SResult As UInt16, _
    ByRef PolyResult As Boolean, _
    ByRef AirSource As Byte, _
    ByRef PassFail As Boolean, _
    ByRef Standard As Integer, _
    ByRef Location As String) As Boolean

        ' 65 elements, which is enough for the 61-byte reply.
        Dim bufRx(64) As Byte
        Dim iVal As Integer = 0


        Dim dttmDateTime As DateTime
        Dim day As Integer
        Dim month As Integer
        Dim year As Integer
        Dim numOut As Integer = 61
        Dim pos As Integer
        Dim bRet As Boolean = False

        Dim aBuffOut(0) As Byte
        aBuffOut(0) = CType(testNumber, Byte)

        ' testNumber is sent as one byte, so only 0 to 255 can be addressed, and the 500 ms
        ' deadline is for a single record.
        If (WriteAndRead(numOut, numOut, F4500_DRIVER_COMMANDS.CMD_GET_TEST_DETAILS, bufRx, aBuffOut, 500, 3)) Then
            day = bufRx(2)
            month = bufRx(3)
            year = bufRx(4)
            year = year + 2000
            ' As in GetCalDate, a record whose date bytes are not a valid date makes this
            ' constructor throw rather than return False.
            dttmDateTime = New DateTime(year, month, day, 0, 0, 0)
            TestDate = dttmDateTime

            AirTemp = bufRx(5)
            AmbTemp = bufRx(6)

            iVal = (bufRx(8) * 256) + bufRx(9)
            ' The dewpoint here is scaled by tenths, while ReadSensorValues scales the live
            ' reading by hundredths.
            If bufRx(7) = &H2D Then iVal = -iVal
            Dewpoint = iVal
            Dewpoint = Dewpoint / 10.0F

            iVal = (bufRx(10) * 256) + bufRx(11)
            Oxygen = iVal
            Oxygen = Oxygen / 10.0F

            iVal = (bufRx(12) * 256) + bufRx(13)
            Pressure = iVal
            Pressure = Pressure / 100.0F

            iVal = (bufRx(14) * 256) + bufRx(15)
            SystemPressure = iVal
            SystemPressure = SystemPressure / 100.0F

            If bufRx(16) = 0 Then
                UseSystemPressure = False
            Else
                UseSystemPressure = True
            End If

            iVal = (bufRx(17) * 256) + bufRx(18)
            Flow = iVal

            iVal = (bufRx(19) * 256) + bufRx(20)
            OilTime = CType(iVal, UInt16)

            If bufRx(21) = 0 Then
                UseOilImpactor = False
            Else
                UseOilImpactor = True
            End If

            OilResult = bufRx(22)

            iVal = (bufRx(23) * 256) + bufRx(24)
            WaterResult = CType(iVal, UInt16)

            iVal = (bufRx(25) * 256) + bufRx(26)
            CO2Result = CType(iVal, UInt16)

            iVal = (bufRx(27) * 256) + bufRx(28)
            ' CO is stored unscaled, so a value of 57 gives 57.0.
            COResult = iVal

            iVal = (bufRx(29) * 256) + bufRx(30)
            NOXResult = CType(iVal, UInt16)

            iVal = (bufRx(31) * 256) + bufRx(32)
            SO2Result = CType(iVal, UInt16)

            iVal = (bufRx(33) * 256) + bufRx(34)
            H2SResult = CType(iVal, UInt16)

            ' This flag is the reverse of the others: 0 means True.
            If bufRx(35) = 0 Then
                PolyResult = True
            Else
                PolyResult = False
            End If

            AirSource = bufRx(36)

            ' Any non-zero byte counts as a pass.
            If bufRx(37) = 0 Then
                PassFail = False
            Else
                PassFail = True
            End If

            Standard = bufRx(38)

            'get location description
            pos = 39
            Location = ""
            ' The length byte is capped at 21, so the characters come from indexes 40 to 60 and
            ' never go past the end of the 61-byte reply.
            Dim l_NumChars As Integer = bufRx(pos)
            pos = pos + 1
            l_NumChars = Math.Min(l_NumChars, 21)
            For i As Integer = 0 To l_NumChars - 1
                ' Each byte becomes the character with the same code (0 to 255). No text encoding
                ' is applied.
                Location = Location & ChrW(bufRx(pos + i))
            Next

            bRet = True
        Else
            TestDate = DateTime.MinValue
            AirTemp = 0
            AmbTemp = 0
            Dewpoint = 0
            Oxygen = 0
            Pressure = 0
            SystemPressure = 0
            UseSystemPressure = False
            Flow = 0
            OilTime = 0
            UseOilImpactor = False
            OilResult = 0
            WaterResult = 0
            CO2Result = 0
            COResult = 0
            NOXResult = 0
            SO2Result = 0
            H2SResult = 0
            PolyResult = False
            AirSource = 0
            PassFail = False
            Standard = 0
            ' A text marker rather than an empty string, so callers that only show Location can
            ' still see that the read failed.
            Location = FW_ERROR_STRING
            bRet = False
        End If

        GetTestValues = bRet
    End Function

    ''' <summary>
    ''' The 1354-byte reply holds two leading bytes and then 1352 logo bytes. These are copied into
    ''' a fresh array wrapped in a MemoryStream positioned at 0, and Nothing is returned on failure,
    ''' so callers must check for it.
    ''' </summary>
    Public Function GetCertificateLogoAsStream() As System.IO.Stream
        Dim bufRx(1353) As Byte
        Dim logoBuf(1351) As Byte
        Dim stream As System.IO.Stream = Nothing

        If (WriteAndRead(1354, 1354, F4500_DRIVER_COMMANDS.CMD_GET_TEST_LOGO, bufRx, Nothing, 1000, 3)) Then
            For i As Integer = 0 To 1351
                logoBuf(i) = bufRx(i + 2)
            Next
            stream = New System.IO.MemoryStream(logoBuf)
        End If

        GetCertificateLogoAsStream = stream
    End Function

    ''' <summary>
    ''' Sends the command with a 150 ms deadline and no payload.
    ''' </summary>
    Public Function ResetTotalNumTests() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_RESET_TOTAL_TESTS, bufRx, Nothing, 150, 3)) Then
            bRet = True
        End If

        ResetTotalNumTests = bRet
    End Function

    ''' <summary>
    ''' Sends the start command with no data. LogoDoProgram carries the bytes themselves.
    ''' </summary>
    Public Function LogoStartProgram() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_LOGO_START_WRITE, bufRx, Nothing, 1000, 3)) Then
            bRet = True
        End If

        LogoStartProgram = bRet
    End Function

    ''' <summary>
    ''' Sends a fixed 101-byte payload: a count byte, then numBytes data bytes, then zero padding.
    ''' numBytes must be 0 to 100 and no more than bytes.Length. The command code check after the
    ''' reply is described below.
    ''' </summary>
    Public Function LogoDoProgram(ByVal bytes As Byte(), ByVal numBytes As Integer) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(100) As Byte

        bRet = False
        For i As Integer = 0 To 100
            bufTx(i) = 0
        Next

        bufTx(0) = CType(numBytes And &HFF, Byte)
        For i As Integer = 0 To numBytes - 1
            bufTx(i + 1) = bytes(i)
        Next

        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_LOGO_CONTINUE_WRITE, bufRx, bufTx, 1000, 3)) Then
            ' WriteAndRead checks only the ACK on a short reply, so this also requires the
            ' second byte to be this command's own code.
            If (bufRx(0) = ACK AndAlso bufRx(1) = F4500_DRIVER_COMMANDS.CMD_LOGO_CONTINUE_WRITE) Then
                ' True only when both the ACK and the echoed command code are present, not merely
                ' when WriteAndRead succeeded.
                bRet = True
            End If
        End If

        LogoDoProgram = bRet
    End Function

    ''' <summary>
    ''' The host switches to 230400 baud after the command whether or not it was acknowledged,
    ''' because And evaluates both sides. It then waits one second, and the display packets from
    ''' LCDDoProgram go at that rate.
    ''' </summary>
    Public Function LCDStartProgram() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_LCD_START_PROG, bufRx, Nothing, 1000, 3)) Then
            bRet = True
        End If

        ' The result also becomes False if changing the baud rate fails.
        bRet = bRet And m_ftdiD2XX.SetBaudRate(FTDI232Driver.BAUD_RATE.BAUD_230400)
        System.Threading.Thread.Sleep(1000)

        LCDStartProgram = bRet
    End Function

    ''' <summary>
    ''' Waits 100 ms and drops the host to 115200 baud, not the rate given to Open. It then sends
    ''' 1005 ESC bytes and, if nothing has come back after 500 ms, 55 more. It returns True only if
    ''' the waiting input begins ACK, ESC, ACK, and then writes "ok" to the console.
    ''' </summary>
    Public Function LCDEndProgram() As Boolean
        Dim bRet As Boolean = False
        Dim bufTx(1004) As Byte
        Dim bufIn() As Byte
        Dim numInInt As Integer

        System.Threading.Thread.Sleep(100)

        m_ftdiD2XX.SetBaudRate(FTDI232Driver.BAUD_RATE.BAUD_115200)

        'send error correctable garbage to get the PIC to return a shut it down cleanly
        For index As Integer = 0 To 1004
            bufTx(index) = ESC
        Next
        ' The last display packet's ACK is still unread, so incoming data is cleared first.
        m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.RX)
        ' The return value of this write is not checked. Success is judged only from the input
        ' read afterwards.
        m_ftdiD2XX.WriteBytes(bufTx, 1005)
        System.Threading.Thread.Sleep(500)
        If (m_ftdiD2XX.NumInBytes() = 0) Then
            'second error attempt
            m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.PURGE_TX)
            m_ftdiD2XX.WriteBytes(bufTx, 55)
            System.Threading.Thread.Sleep(500)
        End If

        If (m_ftdiD2XX.NumInBytes() >= 1) Then
            ' The buffer is sized to exactly the number of bytes waiting, so one ReadBytes call
            ' takes them all.
            ReDim bufIn(m_ftdiD2XX.NumInBytes() - 1)
            numInInt = CType(m_ftdiD2XX.ReadBytes(bufIn), Integer)
            If (numInInt >= 3) Then
                If (bufIn(0) = ACK AndAlso bufIn(1) = ESC AndAlso bufIn(2) = ACK) Then
                    Console.Write("ok" & vbCrLf)
                    bRet = True
                End If
            End If
        End If

        LCDEndProgram = bRet
    End Function

    ''' <summary>
    ''' Splits the first numBytes bytes into packets of at most 255 data bytes. Each packet is
    ''' &amp;H11, the length, the data and a checksum byte that adds up &amp;H11, the length and the
    ''' data. For 01 02 03 the packet is 11 03 01 02 03 1A (17 + 3 + 6 = 26). totalBytes is not
    ''' read.
    ''' </summary>
    Public Function LCDDoProgram(ByVal bytes As Byte(), ByVal numBytes As Integer, ByVal totalBytes As Integer) As Boolean
        Dim bufTx(257) As Byte

        Dim i As Integer
        Dim index As Integer
        Dim valOut As Integer

        Dim bufIn(499) As Byte
        Dim success As Boolean = False
        Dim checkSum As Byte
        Dim byteVal As Byte

        index = 0
        success = True
        bufTx(0) = &H11
        While index < numBytes AndAlso success <> False
            ' A 600-byte image goes out as packets of 255, 255 and 90 data bytes.
            If (index + 255 <= numBytes) Then
                valOut = 255
            Else
                valOut = numBytes - index
            End If
            checkSum = &H11
            bufTx(1) = CType(valOut, Byte)
            checkSum = CType(checkSum + CType(valOut, Byte), Byte)
            i = 0
            While i < valOut
                byteVal = bytes(index + i)
                bufTx(i + 2) = byteVal
                checkSum = checkSum + byteVal
                i = i + 1
            End While
            bufTx(i + 2) = checkSum
            index = index + valOut

            ' Pending input, such as the reply to the previous packet, is drained before each
            ' write so the wait below sees only new bytes.
            m_ftdiD2XX.ReadBytes(bufIn)
            m_ftdiD2XX.WriteBytes(bufTx, valOut + 3)

            ' Busy-waits up to two seconds for at least one reply byte. The byte's value is not
            ' inspected, and a timeout stops the loop and returns False.
            Dim timeout As DateTime = DateTime.Now()
            timeout = timeout.AddSeconds(2)
            While (m_ftdiD2XX.NumInBytes() < 1)
                If (DateTime.Now() > timeout) Then
                    success = False
                    Exit While
                End If
            End While
        End While

        Return success
    End Function

    ''' <summary>
    ''' Major and minor are combined as major * 100 + minor, so 3 and 12 give 312. The cache is
    ''' updated even when the read fails, and is then 0.
    ''' </summary>
    Public Function ReadFWVersion() As Integer
        Dim bufRx(3) As Byte
        Dim iVal As Integer = 0
        If (WriteAndRead(4, 4, F4500_DRIVER_COMMANDS.CMD_GET_SW_VER, bufRx, Nothing, 150, 3)) Then
            iVal = (bufRx(2) * 100) + bufRx(3)
        End If
        m_SwVersion = iVal

        ReadFWVersion = iVal
    End Function

    ''' <summary>
    ''' Uses the same encoding as ReadFWVersion and overwrites m_HwVersion, with 0 on failure.
    ''' </summary>
    Public Function ReadHWVersion() As Integer
        Dim bufRx(3) As Byte
        Dim iVal As Integer = 0
        If (WriteAndRead(4, 4, F4500_DRIVER_COMMANDS.CMD_GET_HW_VER, bufRx, Nothing, 150, 3)) Then
            iVal = (bufRx(2) * 100) + bufRx(3)
        End If
        m_HwVersion = iVal

        ReadHWVersion = iVal
    End Function

    ''' <summary>
    ''' A failed read stores and returns 0, which is the same value as MODELS.F4500.
    ''' </summary>
    Public Function ReadModelNumber() As MODELS
        Dim bufRx(2) As Byte
        Dim iVal As Integer = 0
        If (WriteAndRead(3, 3, F4500_DRIVER_COMMANDS.CMD_CAL_GET_MODEL_NUM, bufRx, Nothing, 150, 3)) Then
            iVal = bufRx(2)
        End If
        m_ModelNum = CType(iVal, MODELS)

        ReadModelNumber = m_ModelNum
    End Function

    ''' <summary>
    ''' Bit 0 of the reply byte maps to switch5 and bits 1 to 4 map to switch1 to switch4. For
    ''' example, &amp;H03 sets switch5 and switch1. All outputs are False on failure.
    ''' </summary>
    Public Function ReadSwitchesCode(<Out()> ByRef switch1 As Boolean, <Out()> ByRef switch2 As Boolean, <Out()> ByRef switch3 As Boolean, <Out()> ByRef switch4 As Boolean, <Out()> ByRef switch5 As Boolean) As Boolean
        Dim bufRx(2) As Byte
        Dim iVal As Integer = 0
        Dim bRet As Boolean = False

        switch1 = False
        switch2 = False
        switch3 = False
        switch4 = False
        switch5 = False
        If (WriteAndRead(3, 3, F4500_DRIVER_COMMANDS.CMD_GET_SWITCHES_CODE, bufRx, Nothing, 150, 3)) Then
            iVal = bufRx(2)
            bRet = True
            switch5 = (iVal And &H1) > 0
            switch1 = (iVal And &H2) > 0
            switch2 = (iVal And &H4) > 0
            switch3 = (iVal And &H8) > 0
            switch4 = (iVal And &H10) > 0
        End If

        ReadSwitchesCode = bRet
    End Function

    ''' <summary>
    ''' Reads the 16-bit mask that SetStandards writes, high byte first, and returns 0 on failure.
    ''' </summary>
    Public Function ReadAllowedStandards() As Integer
        Dim bufRx(3) As Byte
        Dim iVal As Integer = 0
        If (WriteAndRead(4, 4, F4500_DRIVER_COMMANDS.CMD_GET_ALLOWED_STANDARDS, bufRx, Nothing, 150, 3)) Then
            iVal = (bufRx(2) * 256) + bufRx(3)
        End If

        ReadAllowedStandards = iVal
    End Function

    ''' <summary>
    ''' Sends the command with no payload and a 150 ms deadline.
    ''' </summary>
    Public Function RTCCCalOn() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_RTCC_CAL_ON, bufRx, Nothing, 150, 3)) Then
            bRet = True
        End If

        RTCCCalOn = bRet
    End Function

    ''' <summary>
    ''' Same exchange as RTCCCalOn with its own command code.
    ''' </summary>
    Public Function RTCCCalOff() As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte

        bRet = False
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_RTCC_CAL_OFF, bufRx, Nothing, 150, 3)) Then
            bRet = True
        End If

        RTCCCalOff = bRet
    End Function

    ''' <summary>
    ''' Sends the value as one byte with a 1000 ms deadline.
    ''' </summary>
    Public Function RTCCCalSet(ByVal cal As Byte) As Boolean
        Dim bRet As Boolean
        Dim bufRx(3) As Byte
        Dim bufTx(0) As Byte

        bRet = False
        bufTx(0) = cal
        If (WriteAndRead(2, 2, F4500_DRIVER_COMMANDS.CMD_RTCC_CAL_SET, bufRx, bufTx, 1000, 3)) Then
            bRet = True
        End If

        RTCCCalSet = bRet
    End Function

    ''' <summary>
    ''' Checks the index the same way Open does and throws through RaiseException when it is out of
    ''' range.
    ''' </summary>
    Private Function ReturnFTDIDeviceSerial(ByVal devNum As UInteger) As String
        If (devNum >= FTDevNames.Count()) Then
            RaiseException()
        End If

        ReturnFTDIDeviceSerial = CType(FTDevNames.Item(devNum), String)
    End Function

    ''' <summary>
    ''' Builds the frame as ESC, the command ordinal, the payload and a checksum byte that adds up
    ''' every byte before it. With no payload it is three bytes, for example 1B 01 1C for
    ''' CMD_GET_SW_VER. Returns False without writing when the port is closed.
    ''' </summary>
    Private Function WriteCommand(ByVal commandID As F4500_DRIVER_COMMANDS, ByRef buf As Byte()) As Boolean
        Dim bRet As Boolean
        Dim buffer As Byte()
        Dim num As Integer
        Dim cs As Byte

        bRet = False
        num = 0
        cs = 0
        If (m_ftdiD2XX.IsOpen()) Then
            If Not buf Is Nothing Then
                ' ReDim's upper bound makes buf.Length + 3 elements: two header bytes, the payload
                ' and the checksum.
                ReDim buffer(buf.Length + 2)
                buffer(0) = ESC
                buffer(1) = CType(commandID, Byte)
                cs = buffer(0)
                cs = cs + buffer(1)
                While (num < buf.Length)
                    buffer(num + 2) = buf(num)
                    cs = cs + buf(num)
                    num = num + 1
                End While
                buffer(num + 2) = cs
            Else
                ReDim buffer(2)
                buffer(0) = ESC
                buffer(1) = CType(commandID, Byte)
                cs = buffer(0)
                cs = cs + buffer(1)
                buffer(2) = cs
            End If
            bRet = m_ftdiD2XX.WriteBytes(buffer, buffer.Length)
        End If

        WriteCommand = bRet
    End Function

    Private Function FTDIOpened() As Boolean
        Dim retval As Boolean
        retval = False
        If (m_ftdiD2XX.IsOpen() = True) Then
            retval = True
        End If

        FTDIOpened = retval
    End Function

    ''' <summary>
    ''' Throws a plain Exception rather than returning a value. Open relies on this to stop when the
    ''' index is bad.
    ''' </summary>
    Private Sub RaiseException()
        Throw New Exception("Invalid device number")
    End Sub

    ''' <summary>
    ''' Queries the device count, then for each index reads the description. It keeps the serial
    ''' number only if the description matches exactly and the serial is not already in the shared
    ''' FTDevNumbers list, which also covers a device this same instance has open. It adds to
    ''' FTDevNames without clearing it, and returns True whether or not any device was found.
    ''' </summary>
    Private Function BuildDeviceNames() As Boolean
        Dim rc As FTDI232Driver.FT_STATUS
        Dim i As UInteger
        Dim devname As String

        rc = FTDI232Driver.NumberOfDevices(i)
        If ((rc = FTDI232Driver.FT_STATUS.FT_OK) AndAlso (i > 0)) Then
            Dim idx As Short = 0
            While (idx < i)

                rc = FTDI232Driver.DeviceInfo(CUInt(idx), devname, FTDI232Driver.DEVICE_INFO.DESCRIPTION)
                If ((rc = FTDI232Driver.FT_STATUS.FT_OK) AndAlso (devname = FTDESCRIPTION_STRING)) Then
                    rc = FTDI232Driver.DeviceInfo(CUInt(idx), devname, FTDI232Driver.DEVICE_INFO.SERIAL_NUMBER)
                    If (rc = FTDI232Driver.FT_STATUS.FT_OK AndAlso FTDevNumbers.Contains(devname) = False) Then
                        FTDevNames.Add(devname)
                    End If
                End If

                idx = idx + 1
            End While

        End If

        BuildDeviceNames = True
    End Function

    ''' <summary>
    ''' numOut is the number of bytes to wait for and numIn is the longest reply accepted as-is. The
    ''' CTS wait and all sends and reads share one deadline of timeoutMS. On success numOut bytes
    ''' from the matched offset are copied into bufRx. On failure adviseDriverError is raised and
    ''' bufRx is left untouched, so callers keep their zeroed buffers.
    ''' </summary>
    Private Function WriteAndRead(ByVal numOut As Integer, ByVal numIn As Integer, ByVal rqst As F4500_DRIVER_COMMANDS, ByRef bufRx() As Byte, ByVal bufTx() As Byte, ByVal timeoutMS As Integer, ByVal retries As Integer) As Boolean
        Dim expiryTime As DateTime
        Dim withinLimits As Boolean
        Dim retriesRemaining As Integer

        ' The receive buffer has at least 55 elements, or numIn + 2 if that is larger, so a reply
        ' longer than expected can still be read and scanned.
        Dim aBuffIN(Math.Max(54, numIn + 1)) As Byte
        Dim numBytesRead As UInteger

        Dim ii As Integer
        Dim l_idx As Integer = 0

        expiryTime = DateTime.Now().AddMilliseconds(timeoutMS)
        withinLimits = False
        retriesRemaining = retries

        ' Waits for CTS in 10 ms steps. Time spent here comes out of the same deadline as the
        ' exchange itself.
        While Not m_ftdiD2XX.GetCTS()
            Thread.Sleep(10)
            If (DateTime.Now() > expiryTime) Then Exit While
        End While

        Do While ((withinLimits = False) AndAlso (DateTime.Now() < expiryTime))
            ' Starts each pass as True. Every path that finds a bad or missing reply sets it back
            ' to False, which keeps the loop going.
            withinLimits = True
            ' A retries value of 3 allows four sends (3, 2, 1 and 0 remaining). Later passes only
            ' wait for more input without sending again.
            If (retriesRemaining >= 0) Then
                retriesRemaining = retriesRemaining - 1
                m_ftdiD2XX.PurgeIO(FTDI232Driver.PURGE.PURGE_TX)
                WriteCommand(rqst, bufTx)
            End If

            'now read the output from the ftdi when available within the expiry time

            While ((m_ftdiD2XX.NumInBytes() < numOut) AndAlso (DateTime.Now() < expiryTime))
                ' Sleeps 10 ms between checks until numOut bytes are waiting or the deadline
                ' passes.
                Thread.Sleep(10)
            End While

            If m_ftdiD2XX.NumInBytes() >= numOut Then

                ' Reads everything waiting, up to the buffer length, so extra or stale bytes come
                ' in together with the reply.
                numBytesRead = m_ftdiD2XX.ReadBytes(aBuffIN)

                ' A reply of at most numIn bytes is judged only by its first byte being ACK, and
                ' the command code is not checked here.
                If numBytesRead <= numIn Then
                    l_idx = 0
                    withinLimits = (aBuffIN(0) = ACK)
                Else
                    'reply may be too long. See if we receive the right data in a shorter reply
                    withinLimits = False
                    l_idx = 0
                    ' Looks for the first offset where the next byte equals the command code and
                    ' numOut bytes still fit. With code 1, numOut 4 and input 06 02 06 01 03 0C,
                    ' offset 2 matches (byte 3 is 01, and 2 + 4 <= 6), so bytes 2 to 5 are used.
                    While ((l_idx + numOut) <= numBytesRead)
                        If (aBuffIN(l_idx + 1) <> rqst) Then
                            l_idx = l_idx + 1
                        Else
                            withinLimits = True
                            Exit While
                        End If
                    End While

                    ' -1 marks that no offset matched. It is reset to 0 if a later pass gets a
                    ' short reply.
                    If (Not withinLimits) Then l_idx = -1
                End If
            Else
                withinLimits = False
            End If
        Loop

        'withinLimits false indicates there is a problem
        'withinLimits true indicates possible success (or the rare possibility there is an unreported logical error e.g. a checksum error)

        If (withinLimits = False OrElse l_idx = -1) Then

            ' l_idx = -1 means the last long reply had no matching command code. Otherwise the
            ' reply was missing, too short or did not start with ACK.
            If l_idx = -1 Then
                RaiseEvent adviseDriverError(Me, "Wrong Command Received")
            Else
                RaiseEvent adviseDriverError(Me, "USB comms error - invalid after repeated attempts")
            End If

            'Return the default data in the rx buffer
        Else
            ' Every call in this class passes equal numOut and numIn, so this branch does the
            ' copy.
            If numOut = numIn Then
                For ii = 0 To numOut - 1
                    bufRx(ii) = aBuffIN(ii + l_idx)
                Next
            Else
                'potentially buffer overload if numin>bufrx
                For ii = 0 To numBytesRead - 1
                    bufRx(ii) = aBuffIN(ii + l_idx)
                Next

            End If

        End If

        WriteAndRead = withinLimits
    End Function

    ''' <summary>
    ''' Each read clears and rebuilds the device list, so the indexes passed to Open refer to the
    ''' most recent read. Any exception during enumeration gives a count of 0.
    ''' </summary>
    Public ReadOnly Property NumDevices() As UInteger
        Get
            Dim numDev As UInteger

            Try
                FTDevNames.Clear()
                BuildDeviceNames()
                numDev = CType(FTDevNames.Count, UInteger)
            Catch
                numDev = 0
            End Try

            NumDevices = numDev
        End Get
    End Property

    ''' <summary>
    ''' Empty while no device is open on this instance.
    ''' </summary>
    Public ReadOnly Property UsbSerialNumber As String
        Get
            Return mUsbSerialNumber
        End Get
    End Property

    ''' <summary>
    ''' Shared by every Driver instance in the process. Open adds to it and Close removes from it,
    ''' and BuildDeviceNames leaves out any serial number found in it. The synchronized wrapper
    ''' serializes each single Add, Remove or Contains call.
    ''' </summary>
    Private Shared FTDevNumbers As ArrayList = ArrayList.Synchronized(New ArrayList(1))

    ''' <summary>
    ''' ESC starts every command frame and makes up the byte sequences of the upgrade and display
    ''' exchanges. ACK must be the first byte of an accepted reply in WriteAndRead.
    ''' </summary>
    Const ESC As Integer = &H1B
    Const NAK As Integer = &H15
    Const ACK As Integer = &H6

End Class
