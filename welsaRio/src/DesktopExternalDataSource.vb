Imports System.IO

Public Class DesktopExternalDataSource

    ' Drops a command for the desktop program into its queue folder, asking it to load the JFL as
    ' the named data source.
    Public Sub LoadExternalDBFromJFL(ByVal sName As String, ByVal sJFL As String)
        Dim sCOM As String = "{""Command"":""LoadExternalDBFromJFL"",""Parameters"":[{""Name"":""<NAME>"",""JFL"":""<JFL>""}]}"
        sCOM = sCOM.Replace("<NAME>", sName)
        sCOM = sCOM.Replace("<JFL>", sJFL.Replace("\", "\\"))

        Dim sQueue As String = pelritoUtils.GetMyDaldarixDesktopDataFolder() & "\queue"
        Directory.CreateDirectory(sQueue)
        Dim sCommandFile As String = pelritoUtils.mkUnique(sQueue & "\LoadExternalDBFromJFL-" & Now.Ticks.ToString & ".djc")
        pelritoUtils.WriteCompleteFile(sCommandFile, sCOM)
    End Sub

End Class
