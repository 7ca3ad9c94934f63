Namespace My.Resources

    ''' <summary>
    ''' The part's images. The logos the reports embed are not among the files, so each is a blank
    ''' (transparent) placeholder image of the logo's width.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property HH_Timing_113px() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(113, 40)
            End Get
        End Property

        Friend ReadOnly Property HH_Timing_250px() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(250, 88)
            End Get
        End Property

    End Module

End Namespace
