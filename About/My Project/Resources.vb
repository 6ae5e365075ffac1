Namespace My.Resources

    ''' <summary>
    ''' The About part's own resources: the logo is a blank placeholder image embedded in the
    ''' assembly.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property flin4cell() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("About.Logo.png"))
            End Get
        End Property

    End Module

End Namespace
