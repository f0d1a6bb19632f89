Namespace Properties

    ''' <summary>
    ''' The program's own resources of Properties/Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private ReadOnly mResourceManager As New System.Resources.ResourceManager("Calbevio.Properties.Resources", GetType(Resources).Assembly)

        ''' <summary>
        ''' The certificate logo bitmap that TestData copies a unit's logo into: 240 x 45, one bit a
        ''' pixel, a 62-byte header. This one is a blank placeholder.
        ''' </summary>
        Friend ReadOnly Property logo() As System.Drawing.Bitmap
            Get
                Return CType(mResourceManager.GetObject("logo"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
