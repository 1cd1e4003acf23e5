Namespace Global.pelritoDesktopCoordSys

    Public Class DesktopCoordSysConverter
        Inherits pelrito.UKCoordSys
    End Class

    Public Module modCoordSys
    End Module

    Public Module MapFile
    End Module

End Namespace
