' Points the stand-in units of stubs/FTDI232 at a test's own units file and reads back what the
' units received.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module StandIn

    ' {0} becomes a serial of the test's own, so a unit a failed test left open stays out of the way.
    Public Const F4500Unit As String = "unit FT45T{0} F45xx Safe Air Tester"
    Public Const F6000Unit As String = "unit FT60T{0} F6000 Safe Air Tester"

    Private mFiles As Integer

    Public ReadOnly Property Folder() As String
        Get
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "calbevio-tests-" & Process.GetCurrentProcess().Id)
            Directory.CreateDirectory(path)
            Return path
        End Get
    End Property

    ''' <summary>
    ''' Writes a units file of these lines and points the stand-in, and a fresh log, at it.
    ''' </summary>
    Public Sub Units(ByVal ParamArray lines() As String)
        mFiles += 1
        Dim fileName As String = Path.Combine(Folder, "units" & mFiles & ".txt")
        File.WriteAllLines(fileName, lines.Select(Function(line) String.Format(line, mFiles)))
        Environment.SetEnvironmentVariable("FTDI232_UNITS", fileName)
        Environment.SetEnvironmentVariable("FTDI232_LOG", fileName & ".log")
    End Sub

    ''' <summary>
    ''' The messages the units received, in hex, without the unit's serial.
    ''' </summary>
    Public Function Sent() As String()
        Dim log As String = Environment.GetEnvironmentVariable("FTDI232_LOG")
        If Not File.Exists(log) Then Return New String() {}
        Return File.ReadAllLines(log).Select(Function(line) line.Substring(line.IndexOf(" "c) + 1)).ToArray()
    End Function

    ''' <summary>
    ''' A command frame as the drivers send it: ESC, code, payload, checksum.
    ''' </summary>
    Public Function Frame(ByVal code As Integer, ByVal ParamArray payload() As Byte) As String
        Dim bytes As New List(Of Byte) From {&H1B, CByte(code)}
        bytes.AddRange(payload)
        bytes.Add(CByte(bytes.Sum(Function(b) CInt(b)) And &HFF))
        Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
    End Function

    Public Function OpenF4500(ByVal ParamArray replies() As String) As Seldevio.Calbevio.F4500.Driver
        Units(New String() {F4500Unit}.Concat(replies).ToArray())
        Dim driver As New Seldevio.Calbevio.F4500.Driver()
        Assert.Equal(1UI, driver.NumDevices)
        Assert.True(driver.Open(0, Seldevio.Calbevio.F4500.Driver.BAUD_RATE.FT_BAUD_115200))
        Return driver
    End Function

    Public Function OpenF6000(ByVal ParamArray replies() As String) As Seldevio.Calbevio.F5E.Driver
        Units(New String() {F6000Unit}.Concat(replies).ToArray())
        Dim driver As New Seldevio.Calbevio.F5E.Driver()
        Assert.Equal(1UI, driver.NumDevices)
        Assert.True(driver.Open(0, Seldevio.Calbevio.F5E.Driver.BAUD_RATE.FT_BAUD_115200))
        Return driver
    End Function

End Module
