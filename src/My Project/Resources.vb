Namespace My.Resources
    ''' <summary>The program's resources, embedded from the Resources folder.</summary>
    Friend Module Resources
        ''' <summary>The small play symbol shown on a position marker.</summary>
        Friend ReadOnly Property PlayHS() As Bitmap
            Get
                Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("PlayHS.png"))
            End Get
        End Property
    End Module
End Namespace
