' Stand-in for the maker's FTDI USB library, which this repository lacks: the members the two
' drivers call, and no others. Instead of USB it talks to the stand-in tester units of
' StandInUnit.vb, read from the units file named by the setting FTDI232_UNITS.
Public Class FTDI232Driver

    Public Enum FT_STATUS
        FT_OK = 0
        FT_OTHER_ERROR = 1
        FT_NOT_SUPPORTED = 2
    End Enum

    Public Enum DEVICE_INFO
        SERIAL_NUMBER = 1
        DESCRIPTION = 2
    End Enum

    ' Each value is the rate in bits per second, as in the drivers' own BAUD_RATE enums.
    Public Enum BAUD_RATE
        BAUD_115200 = 115200
        BAUD_230400 = 230400
        FT_BAUD_115200 = 115200
        FT_BAUD_230400 = 230400
    End Enum

    Public Enum WORD_LENGTH
        BITS_8 = 8
    End Enum

    Public Enum STOP_BITS
        STOP_BITS_1 = 0
    End Enum

    Public Enum PARITY
        NONE = 0
    End Enum

    Public Enum FLOWCONTROL
        CTS_RTS = &H100
    End Enum

    ' RX empties what the unit has queued for the host. A stand-in unit takes each write at once,
    ' so PURGE_TX finds nothing waiting to go out.
    Public Enum PURGE
        RX = 1
        PURGE_TX = 2
    End Enum

    Private mUnit As StandInUnit

    Public Shared Function NumberOfDevices(ByRef count As UInteger) As FT_STATUS
        count = CUInt(StandInUnit.Units().Count)
        Return FT_STATUS.FT_OK
    End Function

    Public Shared Function DeviceInfo(ByVal index As UInteger, ByRef info As String, ByVal what As DEVICE_INFO) As FT_STATUS
        Dim units As List(Of StandInUnit) = StandInUnit.Units()
        If index >= units.Count Then Return FT_STATUS.FT_OTHER_ERROR
        info = If(what = DEVICE_INFO.DESCRIPTION, units(CInt(index)).Description, units(CInt(index)).Serial)
        Return FT_STATUS.FT_OK
    End Function

    Public Function Open(ByVal name As String, ByVal what As DEVICE_INFO) As Boolean
        mUnit = StandInUnit.Units().Find(Function(u) If(what = DEVICE_INFO.DESCRIPTION, u.Description, u.Serial) = name)
        Return IsOpen
    End Function

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return mUnit IsNot Nothing
        End Get
    End Property

    Public Sub Close()
        mUnit = Nothing
    End Sub

    Public Function SetBaudRate(ByVal baud As BAUD_RATE) As Boolean
        Return IsOpen
    End Function

    Public Function SetDataCharacteristics(ByVal bits As WORD_LENGTH, ByVal stopBits As STOP_BITS, ByVal parity As PARITY) As Boolean
        Return IsOpen
    End Function

    Public Function SetFlowControl(ByVal control As FLOWCONTROL, ByVal xon As Char, ByVal xoff As Char) As Boolean
        Return IsOpen
    End Function

    Public Function SetUSBParameters(ByVal inSize As UInteger, ByVal outSize As UInteger) As Boolean
        Return IsOpen
    End Function

    Public Function SetTimeouts(ByVal readMS As UInteger, ByVal writeMS As UInteger) As Boolean
        Return IsOpen
    End Function

    Public Function PurgeIO(ByVal what As PURGE) As Boolean
        If IsOpen AndAlso what = PURGE.RX Then mUnit.Purge()
        Return IsOpen
    End Function

    ' The stand-in units are always ready to receive.
    Public Function GetCTS() As Boolean
        Return IsOpen
    End Function

    Public Function NumInBytes() As UInteger
        Return If(IsOpen, mUnit.Queued, 0UI)
    End Function

    ' Takes what is queued for the host, up to the buffer's length, and never waits.
    Public Function ReadBytes(ByVal buffer() As Byte) As UInteger
        Return If(IsOpen, mUnit.Read(buffer), 0UI)
    End Function

    ' Each call reaches the unit as one message.
    Public Function WriteBytes(ByVal buffer() As Byte, ByVal count As Integer) As Boolean
        If Not IsOpen Then Return False
        Dim message(count - 1) As Byte
        Array.Copy(buffer, message, count)
        mUnit.Receive(message)
        Return True
    End Function

End Class
