Namespace Global.pelritoUtils

    Public Module pelritoUtils
    End Module

End Namespace
