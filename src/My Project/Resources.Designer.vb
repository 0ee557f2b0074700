' The art that the designer files name is not part of this library: blank placeholders stand in.
Namespace My.Resources

    Friend Module Resources

        Friend ReadOnly Property edit_24_hot() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(24, 24)
            End Get
        End Property

    End Module

End Namespace
