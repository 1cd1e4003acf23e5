Namespace My.Resources

    ' The project's own resources. The two pictures of the monitoring switch are blank
    ' placeholder images (Off.png and On.png, embedded in the program).
    Friend Module Resources

        Private Function LoadImage(ByVal sName As String) As System.Drawing.Bitmap
            Return New System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("dalteTia." & sName & ".png"))
        End Function

        Friend ReadOnly Property Off() As System.Drawing.Bitmap
            Get
                Return LoadImage("Off")
            End Get
        End Property

        Friend ReadOnly Property _On() As System.Drawing.Bitmap
            Get
                Return LoadImage("On")
            End Get
        End Property

    End Module

End Namespace
