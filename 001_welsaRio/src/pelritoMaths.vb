Namespace Global.pelritoMaths

    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double
    End Class

    Public Class dPT
        Public X As Double
        Public Y As Double
    End Class

    Public Module pelritoMaths
    End Module

End Namespace
