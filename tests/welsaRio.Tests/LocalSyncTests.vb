Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms

' LocalSync (dalteTia.frmLocalSyncAlpha) through its own Load, click and timer handlers, under Xvfb.
Public Class LocalSyncTests

    ' Runs the form part on an STA thread (the clipboard wants one) and hands back its failure.
    Private Shared Sub RunSTA(ByVal work As Action)
        Dim oError As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As Exception
                                    oError = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' Join allows the form work 60 seconds. On timeout the assert fails, and the worker's
        ' failure is never read.
        Assert.True(t.Join(60000), "the form thread did not finish")
        ' ToString carries the form thread's stack into the message of the exception thrown here.
        If oError IsNot Nothing Then Throw New Exception("form thread: " & oError.ToString)
    End Sub

    Private Shared Sub CallHandler(ByVal oForm As Form, ByVal sName As String)
        ' The private handler is called by name with the form as sender and EventArgs.Empty, as if
        ' its event had fired. A name that does not match leaves GetMethod returning Nothing, and
        ' the call then throws.
        GetType(dalteTia.frmLocalSyncAlpha).GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oForm, {oForm, EventArgs.Empty})
    End Sub

    Private Shared Function TimerOn(ByVal oForm As Form) As Boolean
        ' Timer1 is read through reflection as a non-public instance property; only its Enabled
        ' flag is returned.
        Return CType(GetType(dalteTia.frmLocalSyncAlpha).GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm), System.Windows.Forms.Timer).Enabled
    End Function

    <Fact>
    Public Sub MonitoringCommitsACopiedServerRecordToTheInboxOfAFreshDataFolder()
        Dim sSaved As String = SaveRedirect()
        Dim sData As String = NewFolder()
        ' The redirect now names a fresh data folder, so the inbox and queue the form writes are
        ' created beneath it and can be listed alone.
        File.WriteAllText(RedirectFile, sData)
        ' This is a server record with two east/north points, the form LsHydrant, and a data map.
        Dim sRecord As String = "[{""point"":[{""eastNorth"":{""x"":700100.5,""y"":730200.25}},{""eastNorth"":{""x"":700110.5,""y"":730210.25}}]," &
            """form"":""LsHydrant"",""data"":{""AssetName"":""H1"",""Test_Date"":""01/02/2020"",""OR_ref"":""X9"",""CP_DP_JP"":""CP"",""AssetType"":""Pillar"",""Core_Drill"":""No""}}]"
        Try
            RunSTA(Sub()
                       Using oForm As New dalteTia.frmLocalSyncAlpha
                           oForm.Show()
                           Assert.False(TimerOn(oForm))
                           Assert.True(oForm.Controls("PictureBox2").Visible)
                           ' The PictureBox2 click turns monitoring on: the timer starts and the
                           ' picture is hidden.
                           CallHandler(oForm, "PictureBox2_Click")
                           Assert.True(TimerOn(oForm))
                           Assert.False(oForm.Controls("PictureBox2").Visible)

                           Clipboard.SetText(sRecord)
                           CallHandler(oForm, "Timer1_Tick")
                           ' One tick takes the record off the clipboard and shows "Processing "
                           ' with its first 16 characters and "...".
                           Assert.Equal("Processing [{""point"":[{""eas...", oForm.Controls("lblStatus").Text)
                           Assert.Equal("", Clipboard.GetText())

                           ' Other text stays on the clipboard and only shows the time.
                           Clipboard.SetText("not a server record")
                           CallHandler(oForm, "Timer1_Tick")
                           ' Text that is not a server record leaves the clipboard as it was, and
                           ' the status shows only the time, as HH:mm:ss.
                           Assert.Matches("^\d\d:\d\d:\d\d$", oForm.Controls("lblStatus").Text)
                           Assert.Equal("not a server record", Clipboard.GetText())

                           ' The PictureBox1 click stops the timer again.
                           CallHandler(oForm, "PictureBox1_Click")
                           Assert.False(TimerOn(oForm))
                       End Using
                   End Sub)

            ' Single fails unless the one record produced exactly one file in Desktop\inbox.
            Dim sJFL As String = Directory.GetFiles(Path.Combine(sData, "Desktop", "inbox")).Single
            Assert.Matches("^LocalSyncCommit\d+\.JFL$", Path.GetFileName(sJFL))
            Dim lines As String() = File.ReadAllLines(sJFL)
            Assert.Equal(2, lines.Length)
            ' The header names the job after the class, followed by two digits and three word
            ' characters, with fixed JobDesc and User values and the creation date and time.
            Assert.Matches("^\{Name:""LsHydrant-\d\d\w{3}"",JobDesc:""FenmeNex Job"",User:""LocalSyncApp"",DateCreated:""\d\d/\d\d/\d{4}"",TimeCreated:""\d\d:\d\d:\d\d""\},$", lines(0))
            ' The two points become one LINESTRING. The data keys come out renamed: AssetName to
            ' Name, Test_Date to "Test Date", OR_ref to "OR ref", CP_DP_JP to CP/DP/JP, AssetType
            ' to Type and Core_Drill to "Core Drill".
            Assert.Matches("^\{_FOID:""LsHydrant-\d+"",_CLASS:""LsHydrant"",_GEOM:""LINESTRING\(700100\.5 730200\.25,700110\.5 730210\.25\)""," &
                           Regex.Escape("Name:""H1"",Test Date:""01/02/2020"",OR ref:""X9"",CP/DP/JP:""CP"",Type:""Pillar"",Core Drill:""No""") & "\},$", lines(1))

            ' The message for the desktop names the class's data source and the commit JFL.
            Dim sSentJFL As String = sData & "\Desktop\inbox\" & Path.GetFileName(sJFL)
            ' The path's backslashes appear doubled, as JSON escapes them. The name is "All " plus
            ' the class.
            Assert.Equal("{""Command"":""LoadExternalDBFromJFL"",""Parameters"":[{""Name"":""All LsHydrant"",""JFL"":""" & sSentJFL.Replace("\", "\\") & """}]}",
                         File.ReadAllText(Directory.GetFiles(Path.Combine(sData, "Desktop", "queue")).Single))
        Finally
            RestoreRedirect(sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub TheFirstStartWritesADefaultRedirectAndALaterOneKeepsIt()
        Dim sSaved As String = SaveRedirect()
        Dim sOther As String = NewFolder()
        Try
            ' Removing the redirect makes the next start behave as the first.
            File.Delete(RedirectFile)
            RunSTA(Sub()
                       Using oForm As New dalteTia.frmLocalSyncAlpha
                           oForm.Show()
                       End Using
                       ' The first start writes the application folder plus "\data" as the
                       ' redirect.
                       Assert.Equal(pelritoUtils.getAppPath() & "\data", File.ReadAllText(RedirectFile))
                       File.WriteAllText(RedirectFile, sOther)
                       Using oForm As New dalteTia.frmLocalSyncAlpha
                           oForm.Show()
                       End Using
                       ' A start that finds a redirect leaves its folder unchanged.
                       Assert.Equal(sOther, File.ReadAllText(RedirectFile))
                   End Sub)
        Finally
            RestoreRedirect(sSaved)
        End Try
    End Sub

End Class
