Namespace My.Resources
    ' Immagini del progetto, lette dalle icone incorporate nell'assembly.
    Friend Module Resources
        Friend ReadOnly Property OK As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("mirafen.OK.ico")).ToBitmap()
            End Get
        End Property
    End Module
End Namespace
