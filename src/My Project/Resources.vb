Namespace My.Resources

    ''' <summary>
    ''' The project's resources.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' The client picture shown when a client has none: a blank placeholder.
        ''' </summary>
        Friend ReadOnly Property anonymous() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("anonymous.png"))
            End Get
        End Property

    End Module

End Namespace
