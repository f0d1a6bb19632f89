' Stand-in for the tester units themselves, devices that can't be had here. The units file named
' by the setting FTDI232_UNITS (default: units.txt beside this library) lists them:
'   unit SERIAL DESCRIPTION       starts a unit
'   CODE [PAYLOAD] = DATA         what the unit replies to a command, all bytes in hex
'   lcd CODE                      its display-program start command
'   loader PROMPT                 it sits in its firmware boot loader and repeats PROMPT there
' When the setting FTDI232_LOG names a file, each message a unit receives is appended to it as
' one line: the unit's serial, then the bytes in hex.
Imports System.IO

Friend Class StandInUnit

    Private Const ESC As Byte = &H1B
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15

    Private Shared ReadOnly mFiles As New Dictionary(Of String, List(Of StandInUnit))

    Public Serial As String
    Public Description As String
    Private ReadOnly mReplies As New Dictionary(Of String, Byte())
    Private ReadOnly mQueue As New List(Of Byte)
    Private mLcdCode As Integer = -1
    Private mLcdUpload As Boolean
    ' Boot loader: its prompt, then 1 waiting for START, 2 taking blocks, 3 reporting, 0 done.
    Private mPrompt As Byte()
    Private mLoaderStage As Integer
    Private mBytesLeft As Long
    Private mChecksumError As Boolean

    ''' <summary>
    ''' The units of the current units file, read once per file.
    ''' </summary>
    Public Shared Function Units() As List(Of StandInUnit)
        Dim fileName As String = Environment.GetEnvironmentVariable("FTDI232_UNITS")
        If String.IsNullOrEmpty(fileName) Then
            fileName = Path.Combine(Path.GetDirectoryName(GetType(StandInUnit).Assembly.Location), "units.txt")
        End If
        fileName = Path.GetFullPath(fileName)
        SyncLock mFiles
            If Not mFiles.ContainsKey(fileName) Then mFiles(fileName) = Load(fileName)
            Return mFiles(fileName)
        End SyncLock
    End Function

    Private Shared Function Load(ByVal fileName As String) As List(Of StandInUnit)
        Dim list As New List(Of StandInUnit)
        Dim unit As StandInUnit = Nothing
        For Each rawLine As String In File.ReadAllLines(fileName)
            Dim line As String = rawLine.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            Dim words() As String = line.Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
            If words(0) = "unit" Then
                unit = New StandInUnit With {.Serial = words(1), .Description = words(2)}
                list.Add(unit)
            ElseIf words(0) = "lcd" Then
                unit.mLcdCode = Convert.ToInt32(words(1), 16)
            ElseIf words(0) = "loader" Then
                unit.mPrompt = ParseHex(line.Substring(6))
                unit.mLoaderStage = 1
            Else
                Dim parts() As String = line.Split("="c)
                unit.mReplies(ToHex(ParseHex(parts(0)))) = ParseHex(parts(1))
            End If
        Next
        Return list
    End Function

    Private Shared Function ParseHex(ByVal text As String) As Byte()
        text = String.Concat(text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
        Dim bytes(text.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(text.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

    Private Shared Function ToHex(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
    End Function

    Public ReadOnly Property Queued() As UInteger
        Get
            SyncLock mQueue
                Return CUInt(mQueue.Count)
            End SyncLock
        End Get
    End Property

    Public Sub Purge()
        SyncLock mQueue
            mQueue.Clear()
        End SyncLock
    End Sub

    Private Sub Send(ByVal ParamArray bytes() As Byte)
        SyncLock mQueue
            mQueue.AddRange(bytes)
        End SyncLock
    End Sub

    Public Function Read(ByVal buffer() As Byte) As UInteger
        SyncLock mQueue
            ' A unit in its boot loader speaks up whenever the host reads and nothing is queued.
            If mQueue.Count = 0 Then
                If mLoaderStage = 1 Then
                    mQueue.AddRange(mPrompt)
                ElseIf mLoaderStage = 2 AndAlso mPrompt(mPrompt.Length - 1) = AscW("+"c) Then
                    mQueue.Add(CByte(AscW("+"c)))
                ElseIf mLoaderStage = 3 Then
                    If mChecksumError Then
                        mQueue.AddRange(New Byte() {ESC, ESC, NAK, CByte(AscW("1"c)), ESC, CByte(AscW("-"c))})
                    Else
                        mQueue.AddRange(New Byte() {ESC, ESC, ACK, ACK, ESC, CByte(AscW("-"c))})
                    End If
                    mLoaderStage = 0
                End If
            End If
            Dim count As Integer = Math.Min(buffer.Length, mQueue.Count)
            mQueue.CopyTo(0, buffer, 0, count)
            mQueue.RemoveRange(0, count)
            Return CUInt(count)
        End SyncLock
    End Function

    Public Sub Receive(ByVal message() As Byte)
        Dim logFile As String = Environment.GetEnvironmentVariable("FTDI232_LOG")
        If Not String.IsNullOrEmpty(logFile) Then File.AppendAllText(logFile, Serial & " " & ToHex(message) & vbLf)

        If mLoaderStage = 1 OrElse mLoaderStage = 2 Then
            LoaderReceive(message)
        ElseIf mLcdUpload AndAlso message(0) = &H11 Then
            ' A display-program packet: 0x11, length, data, then a checksum of all before it.
            Dim sum As Integer = 0
            For i As Integer = 0 To message.Length - 2
                sum += message(i)
            Next
            Send(If((sum And &HFF) = message(message.Length - 1), ACK, NAK))
        ElseIf mLcdUpload AndAlso message.All(Function(b) b = ESC) Then
            mLcdUpload = False
            Send(ACK, ESC, ACK)
        ElseIf message.Length >= 3 AndAlso message(0) = ESC Then
            Dim sum As Integer = 0
            For i As Integer = 0 To message.Length - 2
                sum += message(i)
            Next
            If (sum And &HFF) <> message(message.Length - 1) Then Return
            Dim code As Byte = message(1)
            Dim key As String = ToHex(message.Take(message.Length - 1).Skip(1))
            Dim data As Byte() = New Byte() {}
            If mReplies.ContainsKey(key) Then
                data = mReplies(key)
            ElseIf mReplies.ContainsKey(code.ToString("X2")) Then
                data = mReplies(code.ToString("X2"))
            End If
            Send(ACK, code)
            Send(data)
            If code = mLcdCode Then mLcdUpload = True
        End If
    End Sub

    Private Sub LoaderReceive(ByVal message() As Byte)
        Dim text As String = System.Text.Encoding.ASCII.GetString(message).TrimEnd(ControlChars.NullChar)
        If mLoaderStage = 1 Then
            ' START: 3A 06 06 1B 06 1B, the size in eight hex digits, 0A.
            If message.Length = 15 AndAlso message(0) = &H3A AndAlso message(14) = &HA Then
                mBytesLeft = Convert.ToInt64(text.Substring(6, 8), 16)
                mChecksumError = False
                mLoaderStage = 2
                Send(ACK, 0, ACK, CByte(AscW("="c)))
            End If
            Return
        End If
        For Each record As String In text.Split(ControlChars.Lf)
            record = record.TrimEnd(ControlChars.Cr)
            If record <> "" AndAlso Not IsHexRecord(record) Then mChecksumError = True
        Next
        Send(System.Text.Encoding.ASCII.GetBytes(text))
        mBytesLeft -= message.Length
        If mBytesLeft <= 0 Then mLoaderStage = 3
    End Sub

    ' An Intel HEX record: ':' then hex byte pairs whose sum is 0 modulo 256.
    Private Shared Function IsHexRecord(ByVal record As String) As Boolean
        If Not record.StartsWith(":") OrElse record.Length Mod 2 = 0 Then Return False
        Dim sum As Integer = 0
        Try
            For Each b As Byte In ParseHex(record.Substring(1))
                sum += b
            Next
        Catch ex As FormatException
            Return False
        End Try
        Return (sum And &HFF) = 0
    End Function

End Class
