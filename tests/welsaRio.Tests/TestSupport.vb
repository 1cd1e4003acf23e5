' Every test shares the one data folder (<test bin>\data) and its Settings.txt, so they run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport

    ' A new empty folder for one test's own input and output files.
    Friend Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "welsaRioTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ' Writes a file of the given lines into the folder and returns its path.
    Friend Function WriteInput(ByVal sFolder As String, ByVal sName As String, ByVal ParamArray lines As String()) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, lines)
        Return sFile
    End Function

    ' The test bin's Redirect.txt, which names the data folder.
    Friend ReadOnly RedirectFile As String = pelritoUtils.getAppPath() & "\Redirect.txt"

    ' What Redirect.txt holds, Nothing when it is absent, for RestoreRedirect to put back.
    Friend Function SaveRedirect() As String
        Return If(File.Exists(RedirectFile), File.ReadAllText(RedirectFile), Nothing)
    End Function

    Friend Sub RestoreRedirect(ByVal sSaved As String)
        If sSaved Is Nothing Then File.Delete(RedirectFile) Else File.WriteAllText(RedirectFile, sSaved)
    End Sub

End Module
