Namespace My.Resources

    ''' <summary>
    ''' The project's resources, embedded in NetDialer.dll.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' The 16x16 image on every dial button.
        ''' </summary>
        Friend ReadOnly Property Makecall16() As Bitmap
            Get
                Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("Makecall16.png"))
            End Get
        End Property
    End Module
End Namespace
