''' <summary>
''' Values the driver hands back when the unit gives none.
''' </summary>
Friend Module DriverDefaults

    ''' <summary>
    ''' The Location that GetTestValues leaves when the stored test cannot be read.
    ''' </summary>
    Public Const NoLocation As String = "Firmware error"

End Module
