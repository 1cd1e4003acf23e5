' Watches the clipboard on a timer and turns matching text into a desktop import. When monitoring
' is on, each tick checks for text starting with [{"point and simplifies it. The "form" field
' becomes the class, the x and y of every "eastNorth" object become WKT geometry, and the "data"
' object's fields are flattened into one JSON line. That line is written after a header into a
' .JFL file in the desktop inbox, then loaded into a DesktopExternalDataSource. Two picture boxes
' form one toggle button that switches the timer on and off.
Imports pelritoMaths
Imports System.IO

Public Class frmLocalSyncAlpha

#Region "Initialise app"
    Private Sub TurnMonitoring(ByVal bOn As Boolean)
        If bOn Then
            Me.PictureBox1.Visible = True
            Me.PictureBox2.Visible = False
        Else
            Me.PictureBox2.Visible = True
            Me.PictureBox1.Visible = False
            ' When monitoring is off, PictureBox2 is moved onto PictureBox1's position, so the two
            ' images look like a single toggle in one place.
            Me.PictureBox2.Location = Me.PictureBox1.Location
        End If
        Me.Timer1.Enabled = bOn
    End Sub
#End Region

#Region "Work out how to send to desktop"
    Private Function ExtractGEOMFromServerJson(ByVal sServerJSON As String) As String
        Dim sWKT As String = ""
        Dim iStartIndex As Integer = 0
        Dim listPts As New List(Of dPT3d)
        Do
            Dim iNextEastNorth As Integer = sServerJSON.IndexOf("eastNorth", iStartIndex)
            If (iNextEastNorth < 0) Then Exit Do
            ' Adding 11 skips the 9 letters of eastNorth plus the closing quote and colon, so the
            ' substring starts at the object's opening brace.
            iNextEastNorth += 11
            Dim iEndGeom As Integer = sServerJSON.IndexOf("}", iNextEastNorth)
            If (iEndGeom < 0) Then Exit Do
            iEndGeom += 1
            Dim sGeomJSON As String = sServerJSON.Substring(iNextEastNorth, iEndGeom - iNextEastNorth)
            'now X and Y
            sGeomJSON = sGeomJSON.Replace(":", ":""")
            sGeomJSON = sGeomJSON.Replace(",", """,")
            sGeomJSON = sGeomJSON.Replace("}", """}")
            Dim sX As String = pelritoUtils.ExtractJSONfield("""x""", sGeomJSON)
            Dim sY As String = pelritoUtils.ExtractJSONfield("""y""", sGeomJSON)
            Dim dPT = New dPT3d(pelritoUtils.ToDouble(sX), pelritoUtils.ToDouble(sY), 0)
            listPts.Add(dPT)
            ' Moves the search past the current match so the same eastNorth is not found again.
            iStartIndex = iNextEastNorth + 9
        Loop
        ' With no points the result is empty, which SimplifyJSON treats as failure. One point
        ' gives point WKT, and two or more give a polyline.
        If (listPts.Count = 0) Then Return ""
        If (listPts.Count = 1) Then
            sWKT = listPts.First.asWKT
        Else : sWKT = pelritoMaths.PolyLinetoWKT(listPts, False)
        End If
        Return sWKT
    End Function

    Private Function SimplifyJSON(ByVal sServerJSON As String) As String
        Dim sSimpleJSON As String = ""
        'get the type
        Dim sType As String = pelritoUtils.ExtractJSONfield("""form""", sServerJSON)
        If (sType = "") Then Return ""
        'get the GEOMETRY from the entire server output
        Dim sGeomWKT As String = ExtractGEOMFromServerJson(sServerJSON)
        If (sGeomWKT = "") Then Return ""
        'chop out just data struct
        Dim iStart As Integer = sServerJSON.IndexOf("""data"":")
        If (iStart < 0) Then Return ""
        ' Adding 8 skips the 7 characters of "data": and one more, which is the data object's
        ' opening brace when no space follows the colon.
        iStart += 8
        ' Drops the last three characters. For input ending in }}] this removes the closing braces
        ' of the data object and of the record, plus the array bracket.
        Dim iEnd As Integer = sServerJSON.Length - 3
        ' The feature ID joins the class with the current tick count, so repeated pastes of the
        ' same asset get different IDs.
        Dim sFOID As String = sType & "-" & DateTime.Now.Ticks
        Dim sDataJSON As String = sServerJSON.Substring(iStart, iEnd - iStart)
        Dim listFieldNames As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sDataJSON)
        sSimpleJSON = "{"
        sSimpleJSON &= pelritoUtils.mkJSONpair("_FOID", sFOID) & ","
        sSimpleJSON &= pelritoUtils.mkJSONpair("_CLASS", sType) & ","
        sSimpleJSON &= pelritoUtils.mkJSONpair("_GEOM", sGeomWKT) & ","
        For Each sName As String In listFieldNames
            Dim sVal As String = pelritoUtils.ExtractJSONfield(sName, sDataJSON)
            sSimpleJSON &= pelritoUtils.mkJSONpair(sName.Replace("""", ""), sVal) & ","
        Next
        'remove last comma and close the record as a JFL line
        sSimpleJSON = sSimpleJSON.Trim(","c, "}"c) & "},"

        Return sSimpleJSON
    End Function
#End Region

#Region "Create a JFL to add the desktop"
    Private Function CreateCommitJFL(ByVal sJSON As String) As String
        ' The placeholders are filled below with the job name, which is the class plus the day and
        ' month, and with the current date and time.
        Dim Header As String = "{Name:""<NAME>"",JobDesc:""FenmeNex Job"",User:""LocalSyncApp"",DateCreated:""<DATE>"",TimeCreated:""<TIME>""},"
        Dim sAssetType As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSON)
        If (sAssetType = "") Then Return ""
        Dim sJobName As String = sAssetType & "-" & DateTime.Now.ToString("ddMMM")
        Header = Header.Replace("<NAME>", sJobName)
        Header = Header.Replace("<DATE>", DateTime.Now.ToString("dd/MM/yyyy"))
        Header = Header.Replace("<TIME>", DateTime.Now.ToString("HH:mm:ss"))

        ' The tick count keeps each commit file name distinct within the inbox folder.
        Dim sJFLname As String = pelritoUtils.GetMyDaldarixDesktopDataFolder() & "\inbox\LocalSyncCommit" & DateTime.Now.Ticks & ".JFL"
        Dim oSR As New StreamWriter(sJFLname)
        oSR.WriteLine(Header)
        'Also, replacements for NOT FO_ID fields to spaces that perhaps are not allowed in a JSON textline...
        sJSON = sJSON.Replace("AssetType", "Type")
        sJSON = sJSON.Replace("AssetName", "Name")
        sJSON = sJSON.Replace("Core_Drill", "Core Drill")
        sJSON = sJSON.Replace("OR_ref", "OR ref")
        sJSON = sJSON.Replace("Test_Date", "Test Date")
        sJSON = sJSON.Replace("OR_ref", "OR ref")
        sJSON = sJSON.Replace("CP_DP_JP", "CP/DP/JP")
        'And now write out cooked JSON = one line  of text, preceded by Commit Header
        oSR.WriteLine(sJSON)
        oSR.Close()
        Return sJFLname
    End Function
#End Region

#Region "ProcessClipboard"
    Private Sub ProcessClipboardEntry(ByVal sServerJSON As String)
        'So, we want to preserve only the _GEOM  and the _DATA. This will be whatever we read off the pasteboard which has the keynames............Plus a "new" relationship key
        Dim sJSON As String = SimplifyJSON(sServerJSON)
        If (sJSON = "") Then Return
        Dim sJFL As String = CreateCommitJFL(sJSON) 'returns fullpath of JFL created
        If (sJFL = "") Then Return
        ' The class is read back from the simplified line and used to name the desktop data source
        ' "All <class>".
        Dim sAssetType As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSON)
        'Write a Message To Desktop
        Dim oDesktopSource As New welsaRio.DesktopExternalDataSource
        oDesktopSource.LoadExternalDBFromJFL("All " & sAssetType, sJFL)

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'Read the clipboard. If tis a SINGLE entry and if it starts with "[{"point"...." then process it
        Dim s As String = System.Windows.Forms.Clipboard.GetText()
        ' Only text beginning with [{"point is treated as a server entry. Anything else is ignored
        ' and the clock is shown instead.
        If (s.StartsWith("[{""point")) Then
            Me.lblStatus.Text = "Processing " & s.Substring(0, 16) & "..."
            ProcessClipboardEntry(s)
            ' The clipboard is cleared after processing so the next tick does not import the same
            ' entry again.
            System.Windows.Forms.Clipboard.Clear()
        Else
            Me.lblStatus.Text = DateTime.Now.ToString("HH:mm:ss")
        End If
    End Sub
#End Region

#Region "Form Events"
    ''' <summary>
    ''' PictureBox1 is visible only while monitoring, so clicking it stops the timer.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        TurnMonitoring(False)
    End Sub

    Private Sub frmLocalSyncAlpha_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TurnMonitoring(False)
        'Write a default Redirect.txt file to the application directory if required
        Dim sRedirect As String = pelritoUtils.getAppPath() & "\Redirect.txt"
        If (File.Exists(sRedirect) = False) Then
            Dim sDefault As String = pelritoUtils.getAppPath() & "\data"
            pelritoUtils.WriteCompleteFile(sRedirect, sDefault)
        End If
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        TurnMonitoring(True)
    End Sub
#End Region

End Class
