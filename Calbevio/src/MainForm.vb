''' <summary>
''' The main window. It holds one driver for the F6000 and one for the F4500, downloads the tests
''' they store, opens, shows and saves test files and opens the CO2 calibration dialog.
''' </summary>
Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The program's text, English in Strings.resx.
    ''' </summary>
    Public Shared resourceMgr As New System.Resources.ResourceManager("Calbevio.Strings", GetType(MainForm).Assembly)

    Public ReadOnly F6000Driver As New Seldevio.Calbevio.F5E.Driver()
    Public ReadOnly F4500Driver As New Seldevio.Calbevio.F4500.Driver()

    ''' <summary>
    ''' The test on show and the file it came from. It is boxed so that the grid's edits reach it,
    ''' and held as a ValueType, not an Object, so that Visual Basic hands on the box, not a copy.
    ''' </summary>
    Public Test As ValueType
    Private mTestFile As String

    Public ReadOnly Diagnostics As New ToolStripMenuItem("Diagnostics") With {.CheckOnClick = True}
    Public ReadOnly Status As New Label With {.Dock = DockStyle.Bottom}
    Private ReadOnly mGrid As New PropertyGrid With {.Dock = DockStyle.Fill}
    Private mTemperatureInCelsius As Boolean = True
    Private mPressureInBar As Boolean = True

    <STAThread()>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm())
    End Sub

    Public Sub New()
        Text = "Calbevio"
        Size = New Size(640, 600)
        Dim fileMenu As New ToolStripMenuItem("File")
        fileMenu.DropDownItems.Add("Open test file...", Nothing, Sub() ChooseFile(False))
        fileMenu.DropDownItems.Add("Import raw F4000 file...", Nothing, Sub() ChooseFile(True))
        fileMenu.DropDownItems.Add("Save test file...", Nothing, AddressOf SaveClick)
        fileMenu.DropDownItems.Add(Diagnostics)
        Dim testerMenu As New ToolStripMenuItem("Tester")
        testerMenu.DropDownItems.Add("Download F6000 tests...", Nothing, Sub() DownloadClick(True))
        testerMenu.DropDownItems.Add("Download F4500 tests...", Nothing, Sub() DownloadClick(False))
        testerMenu.DropDownItems.Add("CO2 calibration...", Nothing, Sub() Call New CO2CalForm(Me, F6000Driver).ShowDialog(Me))
        Dim celsius As New ToolStripMenuItem("Degrees C") With {.CheckOnClick = True, .Checked = True}
        AddHandler celsius.CheckedChanged, Sub() TemperatureInCelsius = celsius.Checked
        Dim bar As New ToolStripMenuItem("Pressure in bar") With {.CheckOnClick = True, .Checked = True}
        AddHandler bar.CheckedChanged, Sub() PressureInBar = bar.Checked
        Dim viewMenu As New ToolStripMenuItem("View", Nothing, celsius, bar)
        Dim menu As New MenuStrip()
        menu.Items.AddRange(New ToolStripItem() {fileMenu, testerMenu, viewMenu})
        Controls.Add(mGrid)
        Controls.Add(Status)
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    Public Property TemperatureInCelsius() As Boolean
        Get
            Return mTemperatureInCelsius
        End Get
        Set(ByVal value As Boolean)
            mTemperatureInCelsius = value
            mGrid.Refresh()
        End Set
    End Property

    Public Property PressureInBar() As Boolean
        Get
            Return mPressureInBar
        End Get
        Set(ByVal value As Boolean)
            mPressureInBar = value
            mGrid.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Opens the first unit the chosen driver lists, at 115200 baud.
    ''' </summary>
    Public Function OpenDevice(ByVal f6000 As Boolean, ByVal f4500 As Boolean) As Boolean
        If f6000 Then
            Return F6000Driver.NumDevices > 0 AndAlso F6000Driver.Open(0, Seldevio.Calbevio.F5E.Driver.BAUD_RATE.FT_BAUD_115200)
        End If
        Return f4500 AndAlso F4500Driver.NumDevices > 0 AndAlso F4500Driver.Open(0, Seldevio.Calbevio.F4500.Driver.BAUD_RATE.FT_BAUD_115200)
    End Function

    Public Sub CloseDevice(ByVal f6000 As Boolean, ByVal f4500 As Boolean)
        If f6000 Then F6000Driver.Close()
        If f4500 Then F4500Driver.Close()
    End Sub

    ''' <summary>
    ''' Saves each test the unit stores into folder, named by its date-time code, and returns how
    ''' many were saved.
    ''' </summary>
    Public Function DownloadTests(ByVal f6000 As Boolean, ByVal folder As String) As Integer
        Dim saved As Integer = 0
        Dim stored As Integer = 0
        Dim reason As String = "No tester found"
        If OpenDevice(f6000, Not f6000) Then
            If f6000 Then
                F6000Driver.ReadFWVersion()
                F6000Driver.ReadHWVersion()
                stored = F6000Driver.GetNumTestsStored()
            Else
                stored = F4500Driver.GetNumTestsStored()
            End If
            reason = "The tester holds no tests"
            For testNumber As Integer = 1 To stored
                Dim download As New TestData(Me, F6000Driver, F4500Driver)
                download.Create(Not f6000)
                download.Load("", True, False, f6000, Not f6000, testNumber)
                Dim name As String = If(f6000, F6000Driver.GetTestDateTimeCodedString(testNumber), F4500Driver.GetTestDateTimeCodedString(testNumber))
                If download.Save(folder, name, f6000, Not f6000) Then saved += 1 Else reason = download.ReasonFileImported
            Next
        End If
        CloseDevice(f6000, Not f6000)
        Status.Text = If(saved > 0, saved & " of " & stored & " tests saved in " & folder, reason)
        Return saved
    End Function

    ''' <summary>
    ''' Loads a processed test file (.f4c, .f5c, .f6c), or a raw F4000 one, and shows its values.
    ''' </summary>
    Public Function OpenTestFile(ByVal fileName As String, ByVal rawFile As Boolean) As Boolean
        Dim kind As String = IO.Path.GetExtension(fileName).ToLowerInvariant()
        Dim loaded As New TestData(Me, F6000Driver, F4500Driver)
        If Not loaded.Load(fileName, rawFile, Diagnostics.Checked, Not rawFile AndAlso kind = ".f6c", Not rawFile AndAlso kind = ".f5c", 0) Then
            Status.Text = loaded.ReasonFileImported
            Return False
        End If
        Test = loaded
        mTestFile = fileName
        mGrid.SelectedObject = Test
        Status.Text = fileName
        Return True
    End Function

    ''' <summary>
    ''' Saves the test on show, with the certificate details entered in the grid, into folder.
    ''' </summary>
    Public Function SaveTest(ByVal folder As String) As Boolean
        Dim shown As TestData = DirectCast(Test, TestData)
        Dim saved As Boolean = shown.Save(folder, IO.Path.GetFileName(mTestFile), shown.DeviceIsF6000, shown.DeviceIsF4500)
        Status.Text = If(saved, "Saved in " & folder, shown.ReasonFileImported)
        Return saved
    End Function

    Private Sub ChooseFile(ByVal rawFile As Boolean)
        Using dialog As New OpenFileDialog()
            dialog.Filter = If(rawFile, "F4000 test files|*.*", "Test files|*.f4c;*.f5c;*.f6c")
            If dialog.ShowDialog(Me) = DialogResult.OK Then OpenTestFile(dialog.FileName, rawFile)
        End Using
    End Sub

    Private Function ChooseFolder() As String
        Using dialog As New FolderBrowserDialog()
            If dialog.ShowDialog(Me) = DialogResult.OK Then Return dialog.SelectedPath
        End Using
        Return Nothing
    End Function

    Private Sub SaveClick(ByVal sender As Object, ByVal e As EventArgs)
        If Test Is Nothing Then Return
        Dim folder As String = ChooseFolder()
        If folder IsNot Nothing Then SaveTest(folder)
    End Sub

    Private Sub DownloadClick(ByVal f6000 As Boolean)
        Dim folder As String = ChooseFolder()
        If folder IsNot Nothing Then DownloadTests(f6000, folder)
    End Sub

End Class
