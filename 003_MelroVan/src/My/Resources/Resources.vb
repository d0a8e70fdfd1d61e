Namespace My.Resources
    ''' <summary>
    ''' The bitmaps that MyMsgBox shows, embedded from My/Resources (blank placeholder images).
    ''' </summary>
    <HideModuleName>
    Friend Module Resources
        ''' <summary>
        ''' Each property read loads the resource and builds a new Bitmap, so two reads give two
        ''' separate objects.
        ''' </summary>
        Friend ReadOnly Property question As System.Drawing.Bitmap
            Get
                Return LoadBitmap("question")
            End Get
        End Property

        Friend ReadOnly Property info_sign As System.Drawing.Bitmap
            Get
                Return LoadBitmap("info_sign")
            End Get
        End Property

        Friend ReadOnly Property warning As System.Drawing.Bitmap
            Get
                Return LoadBitmap("warning")
            End Get
        End Property

        ''' <summary>
        ''' The name becomes an embedded resource name such as "MelroVan.warning.png"; if no
        ''' resource has that name, GetManifestResourceStream returns Nothing and the Bitmap
        ''' constructor throws.
        ''' </summary>
        Private Function LoadBitmap(name As String) As System.Drawing.Bitmap
            Return New System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("MelroVan." & name & ".png"))
        End Function
    End Module
End Namespace
