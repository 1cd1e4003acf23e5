' Converts between line-per-feature JSON files, where each line carries _CLASS, _FOID, _GEOM and
' data pairs, and KML/KMZ, a survey certificate CSV and DXF text. ConvertJFLtoKML rescans the
' input once per class and fills placeholders in a KML template. ConvertKMLtoJFL streams the KML
' with XmlTextReader, gathers name, coordinates, style and CDATA per Placemark, and writes one
' JSON line when each Placemark closes. Both directions, and ConvertJFLtoSurveyCert, project
' between lat/long and ENZ through a DesktopCoordSysConverter whose .DAT file is named by the
' GPSCOORDSYS setting. The DXF helpers share class state: _iDXFLayeringMode and _dDXFRotation.
Imports System.IO
Imports Ionic.Zip
Imports System.Xml
Imports System.Data.SQLite
Imports System.Math
Imports pelritoLib

Imports pelrito.MXD
Imports pelrito.pelritoPostGIS


Imports pelritoDesktopCoordSys
Imports pelritoMaths

Partial Public Class JFLtoASCII

#Region "JFL to KML"
    ''' <summary>
    ''' Returns False with sErrorMsg set when the GPSCOORDSYS setting or the KMLdefinition.KML
    ''' template is missing. Otherwise it builds the whole KML text in memory before writing the
    ''' output file.
    ''' </summary>
    Public Function ConvertJFLtoKML(ByVal sJFL As String, ByVal sKML As String, ByRef sErrorMsg As String) As Boolean
        Dim iErrorLocation As Integer = 0
        Dim inOBJ As StreamReader = Nothing
        Dim outOBJ As StreamWriter = Nothing
        Dim bFirstFOID As Boolean = False
        Dim sOutputFolder As String = System.IO.Path.GetDirectoryName(sKML)
        Dim sCoordSysPath As String = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
        If sCoordSysPath = "" Then
            sErrorMsg = "No CoordSys Defined"
            Return False
        End If
        sCoordSysPath = pelritoUtils.GetMyDaldarixFolder & "\Resources\" & sCoordSysPath & ".DAT"
        Dim sKMLDefinitionPath As String = pelritoUtils.GetMyDaldarixFolder & "\Resources\KMLdefinition.KML"
        If Not System.IO.File.Exists(sKMLDefinitionPath) Then
            sErrorMsg = "KML definition Not Found:" & sKML
            Return False
        End If
        Dim sKMLDefinition As String = ReadCompleteFile(sKMLDefinitionPath)
        Dim myCoordSys As New DesktopCoordSysConverter(sCoordSysPath)
        If myCoordSys Is Nothing Then
            ShowError("Coord Sys Failed")
            Return False
        End If
        ' The output folder is handed to the export helper before any placemark is built, so
        ' placemark building can use these KML/JPG options.
        _myExportHelper.SetKMLJPGOptions(sOutputFolder)
        Dim sDataLayers As String = ""
        Dim sReflectivityLayer As String
        Dim sGPSTrack As String

        Try
            ' One summary per class. The loop below makes one full pass over the file for each
            ' class, so the work grows as classes times lines.
            Dim ClassList As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)
            inOBJ = New StreamReader(sJFL)
            iErrorLocation = 3
            For Each ClassSummary As ExportHelper.ClassSummaryType In ClassList
                Dim sLine As String
                Dim bClassFound As Boolean = False
                ' Rewinds so that each class pass reads from the first line again.
                inOBJ.BaseStream.Seek(0, SeekOrigin.Begin)
                ' Each class becomes one KML Folder, closed after the pass. Only lines whose
                ' _CLASS equals this class add placemarks to it.
                sDataLayers = sDataLayers & "<Folder>" & Environment.NewLine & "  <name>" & ClassSummary.sClass & "</name>" & Environment.NewLine & "<open>0</open>" & Environment.NewLine & "  <visibility>1</visibility>" & Environment.NewLine
                Do
                    sLine = inOBJ.ReadLine
                    If sLine Is Nothing Then Exit Do
                    Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                    If sClass = ClassSummary.sClass Then
                        Dim sPlacemark As String = ConvertSingleLineJSONtoKMLplacemark(myCoordSys, sLine)
                        sDataLayers &= sPlacemark
                    End If
                Loop
                sDataLayers = sDataLayers & "</Folder>" & Environment.NewLine
            Next
            inOBJ.Close()
        Catch
            If Not inOBJ Is Nothing Then inOBJ.Close()
            If iErrorLocation = 1 Then
                sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            End If
            If iErrorLocation = 2 Then
                sErrorMsg = "Output " & sKML & " is Locked, unable to convert at this time"
            End If
            Return False
        End Try
        ' The reflectivity section and GPS track come from the same JFL and are built only after
        ' the data layers succeed.
        sReflectivityLayer = GetReflectivitySurveySection(sJFL)
        sGPSTrack = GetGPSVideoTrack(sJFL, myCoordSys)
        outOBJ = New StreamWriter(sKML)
        ' The job name is the output file name without its extension, so C:\Jobs\A12.kmz gives
        ' A12.
        sKMLDefinition = sKMLDefinition.Replace("{JOBNAME}", System.IO.Path.GetFileNameWithoutExtension(sKML))
        sKMLDefinition = sKMLDefinition.Replace("{REFLECTIVITYLAYER}", sReflectivityLayer)
        sKMLDefinition = sKMLDefinition.Replace("{GPSTRACK}", sGPSTrack)
        sKMLDefinition = sKMLDefinition.Replace("{JOBDATALAYERS}", sDataLayers)
        outOBJ.Write(sKMLDefinition)
        outOBJ.Close()
        ' The extension check ignores case. The KML text is first written to the .kmz path itself
        ' and then handed to mkKMZ.
        If System.IO.Path.GetExtension(sKML).ToUpper = ".KMZ" Then mkKMZ(sKML)
        Return True
    End Function

    ''' <summary>
    ''' Turns the text of a KML coordinates element into projected WKT. Each tuple is lon,lat[,alt].
    ''' Field 1 is read as latitude and field 0 as longitude, and any KML altitude is replaced by a
    ''' fixed 100 before projection.
    ''' </summary>
    Private Function KMLGeomtoWKT(ByRef myCoordSys As DesktopCoordSysConverter, ByVal sCoords As String) As String
        KMLGeomtoWKT = ""
        sCoords = sCoords.Trim(vbTab).Trim
        ' After this step, tuples separated by spaces and by line breaks both end up split on the
        ' same "|" character.
        sCoords = sCoords.Replace(" ", "|") 'Coordinates may also be separated by spaces, as we have offset  '1214 037780 033610 130492 0000000000000000'20080215'074'00000
        ' A single tuple has no separator left and takes the point branch. For example
        ' "-1.5,53.2,0 -1.6,53.3,0" gives a two-point polyline.
        If sCoords.Contains(Chr(13)) Or sCoords.Contains("|") Then
            Dim loops As Boolean = False
            sCoords = sCoords.Replace(Chr(13) & Chr(10), "|")
            Dim aCoordList() As String = sCoords.Split("|")
            Dim UTMList As New List(Of dPT3d)
            For Each sCoord As String In aCoordList
                If sCoord.Trim = "" Then Continue For
                Dim dLat As Double = 0.0
                Dim dLon As Double = 0.0
                Dim dAlt As Double = 100.0
                Dim UTM As New dPT3d(0.0, 0.0, 0.0)
                dLat = getCSVFieldN(1, sCoord, ",")      'Note Lat and Lon are swapped in PelritoData for some reason
                dLon = getCSVFieldN(0, sCoord, ",")
                ' Tuples whose latitude reads as 0 are dropped from the line instead of being
                ' projected.
                If dLat = 0 Then Continue For
                myCoordSys.LatLngAlttoENZ(dLat, dLon, dAlt, UTM.X, UTM.Y, UTM.Z)
                UTMList.Add(UTM)
            Next
            ' loops is never set, so closed rings are also written as open polylines.
            KMLGeomtoWKT = PolyLinetoWKT(UTMList, loops)
        Else
            'We have a point here
            Dim dLat As Double = 0.0
            Dim dLon As Double = 0.0
            Dim dAlt As Double = 100.0
            Dim UTM As New dPT3d(0.0, 0.0, 0.0)
            dLat = getCSVFieldN(1, sCoords, ",")      'Note Lat and Lon are swapped in PelritoData for some reason
            dLon = getCSVFieldN(0, sCoords, ",")
            myCoordSys.LatLngAlttoENZ(dLat, dLon, dAlt, UTM.X, UTM.Y, UTM.Z)
            KMLGeomtoWKT = PTtoWKT(UTM)
        End If

        'Line,Area,Point
    End Function

    ''' <summary>
    ''' Turns an HTML description into comma-separated key:"value" text. For example A:
    ''' &lt;b&gt;1&lt;/b&gt;&lt;br/&gt;B: &lt;b&gt;2&lt;/b&gt; becomes A:"1",B:"2". Values only get
    ''' quotes if they were in bold.
    ''' </summary>
    Private Function KMLCDatatoJSN(ByVal sDATA As String) As String
        'Remove Header
        If sDATA.StartsWith("<h") Then
            ' Drops everything up to the first <br/>. If none follows, IndexOf gives -1 and only
            ' the first four characters are removed.
            Dim iPos As Integer = sDATA.IndexOf("<br/>")
            sDATA = sDATA.Substring(iPos + 5).Trim
        End If
        sDATA = sDATA.Replace("<br/>", ",")
        sDATA = sDATA.Replace(", ", ",")
        sDATA = sDATA.Replace("<b>", Chr(34))
        sDATA = sDATA.Replace("</b>", Chr(34))
        sDATA = sDATA.Replace(": " & Chr(34), ":" & Chr(34))


        'Output from Telberio is
        '<![CDATA[
        'Driven (m): 125</b><br/>
        'Satellite Fix: Yes<br/>
        'No. Satellites: 6<br/>
        ']]>
        Return sDATA
    End Function

    ''' <summary>
    ''' The checks are case-sensitive substring tests in this order, so a style holding both "red"
    ''' and "green" rates Fail. Styles with none of the colours rate NA.
    ''' </summary>
    Private Function TelberioRating(ByVal sKMLStyle As String) As String
        'kml Definition has the following colours of interest, red, orange, yellow, green, white.
        If sKMLStyle.Contains("red") Then Return "Fail"
        If sKMLStyle.Contains("orange") Then Return "Fail"
        If sKMLStyle.Contains("yellow") Then Return "Pass"
        If sKMLStyle.Contains("green") Then Return "Pass"
        If sKMLStyle.Contains("white") Then Return "NA"
        Return "NA"
    End Function

    ''' <summary>
    ''' The Static sLastGeom lives for the object, not for one call. The first call only records its
    ''' geometry and returns "". Each later call returns a two-point line from the previous geometry
    ''' to this one.
    ''' </summary>
    Private Function ConvertToPointShortKellysLine(ByVal sGEOM As String) As String
        ConvertToPointShortKellysLine = ""
        'We have a polyline geom, need to return a line geom converting from last point to sGEOM
        'Because each geom hase a line string
        Static sLastGeom As String = ""
        If sLastGeom <> "" Then
            Dim currPT As New dPT3d(sLastGeom)
            Dim nextPT As New dPT3d(sGEOM)
            Dim PTList As New List(Of dPT3d)
            PTList.Add(currPT)
            PTList.Add(nextPT)
            ConvertToPointShortKellysLine = PolyLinetoWKT(PTList, False)
        End If
        sLastGeom = sGEOM
    End Function

    ''' <summary>
    ''' Extracts the first entry whose name contains .KML, in any case, into the KMZ's folder. It
    ''' copies it to the KMZ path with a .KML extension and returns that path. It returns "" when
    ''' there is no such entry or when any step throws.
    ''' </summary>
    Private Function ExtractKMLFromKMZ(ByVal sKMZ As String) As String
        Dim sKML As String = System.IO.Path.ChangeExtension(sKMZ, ".KML")
        Try
            Using KMZ As ZipFile = New ZipFile(sKMZ)
                For Each E As ZipEntry In KMZ.Entries
                    If E.FileName.ToUpper.Contains(".KML") Then
                        Dim KMZbasePath As String = IO.Path.GetDirectoryName(sKML)
                        ' Entries that would resolve outside the KMZ's folder are skipped, and the
                        ' search moves on to the next entry.
                        If Not IsPathInsideFolder(KMZbasePath, E.FileName) Then Continue For
                        E.Extract(KMZbasePath, ExtractExistingFileAction.OverwriteSilently)
                        Dim sExtractedKml As String = KMZbasePath & "\" & E.FileName.Replace("/", "\")
                        CopyFile(sExtractedKml, sKML)
                        Return sKML
                    End If
                Next
            End Using
        Catch
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Both paths are made absolute before comparing. For example, entry ../x.kml under C:\Data
    ''' resolves to C:\x.kml, which does not start with C:\Data\, so it returns False. An empty
    ''' folder means the current directory.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal sFolder As String, ByVal sEntryName As String) As Boolean
        Dim sBaseFolder As String = If(String.IsNullOrEmpty(sFolder), ".", sFolder)
        Dim sBase As String = IO.Path.GetFullPath(sBaseFolder)
        ' The trailing separator stops a sibling such as C:\Data2 from passing as inside C:\Data.
        If Not sBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then sBase &= IO.Path.DirectorySeparatorChar
        Dim sFull As String = IO.Path.GetFullPath(IO.Path.Combine(sBaseFolder, sEntryName.Replace("/", "\")))
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes Pseduo&lt;name&gt;.LOG next to the JFL. Each line has a GPGGA-style prefix taken from
    ''' the literal text, with only the time taken from the data, and the projected XYZ appended
    ''' after it. Lines lacking _GEOM or Date are skipped.
    ''' </summary>
    Private Sub ConvertJFLtoPseudoLOG(ByVal sJFL As String)
        'To help Telberio analyse the data we will create a psedo LOG file.
        'GPGGA,130559.00,5353.599112,N,00136.617243,W,1,05,1.36,130.9,M,,,,*4D
        Dim sLOG As String = System.IO.Path.GetDirectoryName(sJFL) & "\Pseduo" & System.IO.Path.GetFileNameWithoutExtension(sJFL) & ".LOG"
        Dim aJFL() As String = System.IO.File.ReadAllLines(sJFL)
        Dim out As New StreamWriter(sLOG)
        'Processing data into objects.

        For Each sLine As String In aJFL
            Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
            Dim sDATE As String = ExtractJSONfield("Date", sLine)
            If sGEOM <> "" And sDATE <> "" Then
                ' Everything from character 11 of Date on, with colons removed, becomes the time.
                ' So "15/02/2021 13:05:59" gives 130559. A Date shorter than 11 characters makes
                ' Substring throw.
                Dim sTime As String = sDATE.Substring(11).Replace(":", "")
                Dim XYZ As New dPT3d(sGEOM)
                Dim sOutputLine As String = ""
                sOutputLine = "$GPGGA," & sTime & ",5300.000000,N,00230.000000,W,1,15,0.6,50.38,M,10.00,M,,*4A," & XYZ.asXYZ
                out.WriteLine(sOutputLine)
            End If
        Next
        out.Close()
    End Sub

    ''' <summary>
    ''' The loop runs iLevel+1 times, so level 0 is the file's own folder. For
    ''' C:\Proj\A1\Survey\Lines\EB Edge\f.kml, level 0 is "EB Edge", 1 is "Lines", 3 is "A1" and 4
    ''' is "Proj".
    ''' </summary>
    Private Function GetFolderLevel(ByVal iLevel As Integer, ByVal sKML As String) As String
        Dim sPath As String = sKML
        For i As Integer = 0 To iLevel
            sPath = IO.Path.GetDirectoryName(sPath)
        Next
        Return IO.Path.GetFileName(sPath)
    End Function

    ''' <summary>
    ''' Pads the leading run of digits to at least two digits and keeps the rest unchanged. So "7a"
    ''' gives "07a", "12 Drive" stays "12 Drive", and an all-digit "5" gives "05" because the loop
    ''' never exits early.
    ''' </summary>
    Private Function FixDigits(ByVal sVal As String) As String
        Dim sDigits As String = sVal
        Dim sText As String = ""
        For i = 0 To sVal.Length - 1
            If Not Char.IsDigit(sVal.Substring(i, 1)) Then
                sDigits = sVal.Substring(0, i)
                sText = sVal.Substring(i)
                Exit For
            End If
        Next
        FixDigits = ToInt(sDigits).ToString("00") & sText
    End Function

    ''' <summary>
    ''' sErrorMsg is also an input: its DEFAULTCLASS and COMPANY JSON fields are read first, and
    ''' then it is cleared for use as the error output. KMLDecodeReport.TXT in the output folder
    ''' receives a trace of every element, attribute, text and CDATA node read.
    ''' </summary>
    Public Function ConvertKMLtoJFL(ByVal sKML As String, ByVal sJFL As String, ByRef sErrorMsg As String) As Boolean
        Dim iErrorLocation As Integer = 0
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sJFL))
        Dim outOBJ As New StreamWriter(sJFL)
        Dim reportOBJ As New StreamWriter(System.IO.Path.GetDirectoryName(sJFL) & "\KMLDecodeReport.TXT")
        Dim bTelberioMode As Boolean = False
        Dim bPrirotecMode As Boolean = False
        Dim bFromKMZ As Boolean = False
        Dim bReflectivity As Boolean = False
        If ExtractJSONfield("DEFAULTCLASS", sErrorMsg) = "Reflectivity" Then bReflectivity = True
        ' With a COMPANY given, a job header line of type ReflectVehichle~<company> becomes the
        ' first line of the JFL.
        If ExtractJSONfield("COMPANY", sErrorMsg) <> "" Then
            Dim sJobType As String = "ReflectVehichle~" & ExtractJSONfield("COMPANY", sErrorMsg)
            outOBJ.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), sJobType, ""))
        End If
        sErrorMsg = ""
        ' The modes come from the prefix of the COMPANY setting, ignoring case, and are checked
        ' independently of each other.
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("TELBERIO") Then bTelberioMode = True
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("PRIROTEC") Then bPrirotecMode = True
        ' Any path containing .KMZ is unzipped first. The extracted KML is deleted once conversion
        ' ends.
        If sKML.ToUpper.Contains(".KMZ") Then
            sKML = ExtractKMLFromKMZ(sKML)
            If sKML = "" Then
                sErrorMsg = "Unable to Unzip"
                outOBJ.Close()
                reportOBJ.Close()
                Return False
            End If
            bFromKMZ = True
        End If
        Dim sCoordSysPath As String = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
        If sCoordSysPath = "" Then
            sErrorMsg = "No CoordSys Defined"
            outOBJ.Close()
            reportOBJ.Close()
            Return False
        End If
        sCoordSysPath = pelritoUtils.GetMyDaldarixFolder & "\Resources\" & sCoordSysPath & ".DAT"
        Dim myCoordSys As New DesktopCoordSysConverter(sCoordSysPath)
        If myCoordSys Is Nothing Then
            ShowError("Coord Sys Failed")
            Return False
        End If

        ' Setting XmlResolver to Nothing stops the reader from fetching external resources such as
        ' DTDs.
        Dim reader As New XmlTextReader(sKML)
        reader.XmlResolver = Nothing
        Dim sElement As String = ""
        Dim sFOID As String = ""
        Dim sGEOM As String = ""
        Dim sDATA As String = ""
        Dim sCLASS As String = "UNK"
        Dim sKMLStyle As String = ""
        ' Numbers are handed out on every Placemark start, so placemarks later skipped for lacking
        ' geometry still use up a number.
        Dim lFOID As Long = GenerateStartingFOID()
        Dim bFirstFOID As Boolean = False
        Dim sFolder As String = ""
        Dim sLineTypeFolder As String = ""
        Dim sRoad As String = ""
        Dim sProject As String = ""
        Dim sDirection As String = ""
        Dim sLinePos As String = "Centre"
        ' In bTelberioMode, road, project and line type come from ancestor folder names (see
        ' GetFolderLevel) and reflectivity is forced on. Otherwise only the file name is scanned
        ' for keywords.
        If bTelberioMode Then
            sFolder = GetFolderLevel(0, sKML).ToUpper
            sLineTypeFolder = GetFolderLevel(1, sKML)
            sRoad = GetFolderLevel(3, sKML)
            sProject = GetFolderLevel(4, sKML)
            bReflectivity = True
        Else
            sFolder = System.IO.Path.GetFileNameWithoutExtension(sKML).ToUpper
        End If
        ' Later tests override earlier ones. For example, a folder "NB EDGE OFF W" gives direction
        ' NB and LinePos "Off W". With no keyword, LinePos stays "Centre" and direction stays "".
        If sFolder.Contains("EB") Then sDirection = "EB"
        If sFolder.Contains("WB") Then sDirection = "WB"
        If sFolder.Contains("SB") Then sDirection = "SB"
        If sFolder.Contains("NB") Then sDirection = "NB"
        If sFolder.Contains("CENTRE") Then sLinePos = "Centre"
        If sFolder.Contains("CENTER") Then sLinePos = "Centre"
        If sFolder.Contains("EDGE") Then sLinePos = "Edge"
        If sFolder.Contains("MEDIAN") Then sLinePos = "Median"
        If sFolder.Contains("OFF W") Then sLinePos = "Off W"
        If sFolder.Contains("ON W") Then sLinePos = "On W"
        If sFolder.Contains("OFF Y") Then sLinePos = "Off Y"
        If sFolder.Contains("ON Y") Then sLinePos = "On Y"
        Dim sLineType As String = sLineTypeFolder
        Dim sKMLFolder As String = System.IO.Path.GetDirectoryName(sKML)
        Dim sName As String = ""
        Dim bInPlacemark As Boolean = False
        Dim sStyle As String = ""

        ' sElement holds the name of the last opened element, and each Text node is credited to
        ' it. Per-placemark values build up until the matching Placemark end tag.
        Do While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    sElement = reader.Name
                    If sElement = "Folder" Then
                        ' Clearing sCLASS makes the next name text become the class. It starts as
                        ' "UNK", so a document name before any Folder never sets it.
                        sCLASS = ""
                        sName = ""
                    End If
                    If sElement = "Placemark" Then
                        sFOID = lFOID.ToString
                        lFOID += 1
                        bInPlacemark = True
                        sName = ""
                    End If
                    reportOBJ.Write("START<" & reader.Name)
                    If reader.HasAttributes Then
                        While reader.MoveToNextAttribute()
                            If reader.Name = "name" Then sName = reader.Value
                            reportOBJ.Write("ATTRIBUTE {0}='{1}'", reader.Name, reader.Value)
                        End While
                    End If
                    reportOBJ.WriteLine(">")
                Case XmlNodeType.Text
                    reportOBJ.WriteLine("TEXT " & reader.Value)
                    If sElement = "name" Then
                        ' Inside a placemark, the name is also taken as the class if the folder
                        ' had no name of its own.
                        If sCLASS = "" Then sCLASS = reader.Value
                        If bInPlacemark Then sName = reader.Value
                    ElseIf sElement = "coordinates" Then
                        sGEOM = KMLGeomtoWKT(myCoordSys, reader.Value)
                    ElseIf sElement = "styleUrl" Then
                        ' sKMLStyle is not reset per placemark, so a placemark without a styleUrl
                        ' keeps the previous one's style and rating.
                        sKMLStyle = reader.Value
                    End If
                Case XmlNodeType.CDATA
                    reportOBJ.WriteLine("CDATA " & reader.Value)
                    ' CDATA replaces the data wholesale. The Prirotec branch below also discards
                    ' it.
                    sDATA = KMLCDatatoJSN(reader.Value)
                Case XmlNodeType.EndElement
                    reportOBJ.Write("END </" & reader.Name)
                    reportOBJ.WriteLine(">")
                    ' The _CLASS written comes from this copy, ReflectReading in reflectivity mode,
                    ' or DriveLine in Prirotec mode.
                    Dim sOutputClass As String = sCLASS
                    If reader.Name = "Placemark" Then
                        bInPlacemark = False
                        ' Only placemarks that have both a FOID and a geometry are written.
                        If sFOID <> "" And sGEOM <> "" Then
                            If bReflectivity Then
                                sOutputClass = "ReflectReading"
                                ' In reflectivity mode, readings whose description lacks
                                ' "Satellites" lose their geometry and so are not written.
                                ' RatingBand and Rating both hold the same TelberioRating value,
                                ' and the Replace calls shorten the description keys, for example
                                ' "No. Satellites:" becomes "Sats:".
                                If Not sDATA.Contains("Satellites") Then sGEOM = ""
                                sDATA = sDATA & ",Project:""" & sProject & """"
                                sDATA = sDATA & ",Road:""" & sRoad & """"
                                sDATA = sDATA & ",Direction:""" & sDirection & """"
                                sDATA = sDATA & ",LinePos:""" & sLinePos & """"
                                sDATA = sDATA & ",LineType:""" & sLineType & """"
                                sDATA = sDATA & ",RatingBand:""" & TelberioRating(sKMLStyle) & """"
                                sDATA = sDATA & ",Rating:""" & TelberioRating(sKMLStyle) & """"
                                sDATA = sDATA & ",FileName:""" & System.IO.Path.GetFileNameWithoutExtension(sKML) & """"
                                sDATA = sDATA.Replace("Driven (km):", "Driven:")
                                sDATA = sDATA.Replace("RLCenter Left:", "RLCenterL:")
                                sDATA = sDATA.Replace("RL Left:", "RLCenterL:")
                                sDATA = sDATA.Replace("Width Left (cm):", "WidthLeft:")
                                sDATA = sDATA.Replace("Daylight Contrast Left:", "Contrast:")
                                sDATA = sDATA.Replace("No. Road Studs (RRPM):", "RoadStuds:")
                                sDATA = sDATA.Replace("Satellite Fix:", "Fix:")
                                sDATA = sDATA.Replace("No. Satellites:", "Sats:")
                            End If
                            ' Every placemark gets style Purple,3. Names containing Capture or
                            ' Drive become DriveLine rows: the first comma field goes through
                            ' FixDigits, so "3a" gives "03a". Capture and Drive also set their own
                            ' colours.
                            If bPrirotecMode Then
                                sStyle = "Purple,3"
                                If sName.Contains("Capture") Or sName.Contains("Drive") Then
                                    Dim sArea As String = sCLASS
                                    sOutputClass = "DriveLine"
                                    Dim sInstruction As String = FixDigits(getCSVField(0, sName, ","))
                                    Dim sCapMode As String = getCSVField(0, getCSVField(1, sName, ",").Trim, " ")
                                    sDATA = mkJSONpair("Instruction", sInstruction)
                                    sDATA = sDATA & "," & mkJSONpair("CapMode", sCapMode)
                                    sDATA = sDATA & "," & mkJSONpair("Area", sArea)
                                    If sCapMode = "Capture" Then sStyle = "Blue,7"
                                    If sCapMode = "Drive" Then sStyle = "Yellow,7"
                                End If
                            End If
                            If sGEOM <> "" Then
                                ' Written as _CLASS, _FOID and _GEOM pairs, then an optional
                                ' _STYLE and KMLStyle, then the data text. Each line ends with
                                ' "},".
                                Dim sOutputLine As String = "{" & ExportHelper.mkJSONpair("_CLASS", sOutputClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGEOM)
                                If sStyle <> "" Then sOutputLine = sOutputLine & "," & ExportHelper.mkJSONpair("_STYLE", sStyle)
                                If sKMLStyle <> "" Then sOutputLine = sOutputLine & "," & ExportHelper.mkJSONpair("KMLStyle", sKMLStyle)
                                sOutputLine = sOutputLine & "," & sDATA & "},"
                                outOBJ.WriteLine(sOutputLine)
                            End If
                        End If
                        ' Per-placemark values are cleared here, but sCLASS and sKMLStyle carry
                        ' over to the next placemark.
                        sFOID = ""
                        sDATA = ""
                        sGEOM = ""
                        sElement = ""
                        sName = ""
                        sStyle = ""
                    End If
                Case XmlNodeType.Attribute
            End Select
        Loop
        outOBJ.Close()
        reportOBJ.Close()
        reader.Close()
        ' The pseudo LOG is built from the JFL that was just closed, so it only covers rows that
        ' were actually written.
        If bTelberioMode Then ConvertJFLtoPseudoLOG(sJFL)
        If bFromKMZ Then DeleteFile(sKML)
        Return True
    End Function
#End Region

#Region "JFL To DXF"
    ''' <summary>
    ''' Read by mkLayerName: 1 uses the text type only, 2 uses the feature code only, and any other
    ''' value combines both.
    ''' </summary>
    Private _iDXFLayeringMode As Integer
    ''' <summary>
    ''' Fills one DXF text template and advances the shared entity counter by reference, so
    ''' successive calls get consecutive handles. The {DB} handle is written in hex, so 255 becomes
    ''' FF. Rotation is written as the negative of _dDXFRotation.
    ''' </summary>
    Private Function WriteDXFText(ByRef sDXFTextDef As String, ByRef iDBEntityNumber As Integer, ByVal X As Double, ByVal y As Double, ByVal dHgt As Double, ByVal sTxt As String, ByVal sLayer As String, ByVal iEntityColor As Integer) As String
        WriteDXFText = sDXFTextDef
        WriteDXFText = WriteDXFText.Replace("{X}", X.ToString("0.000"))
        WriteDXFText = WriteDXFText.Replace("{Y}", y.ToString("0.000"))
        WriteDXFText = WriteDXFText.Replace("{HGT}", dHgt.ToString("0.000"))
        WriteDXFText = WriteDXFText.Replace("{TEXT}", sTxt)
        WriteDXFText = WriteDXFText.Replace("{LAYER}", sLayer)
        WriteDXFText = WriteDXFText.Replace("{DB}", iDBEntityNumber.ToString("X")) 'Convert to hex, remember we have int value
        WriteDXFText = WriteDXFText.Replace("{COLOR}", iEntityColor)
        WriteDXFText = WriteDXFText.Replace("{ROT}", -1 * _dDXFRotation)
        iDBEntityNumber += 1
    End Function

    ''' <summary>
    ''' Builds one CSV row in the column order of the header in ConvertJFLtoSurveyCert. The _GEOM
    ''' point is projected back to latitude, longitude and altitude, and every value is followed by
    ''' a comma.
    ''' </summary>
    Private Function ConvertSingleLineSurveyCert(ByRef myCoordSys As DesktopCoordSysConverter, ByVal sJSON As String) As String
        Dim sResult As String = ""
        Dim sFOID As String = ExtractJSONfield("_FOID", sJSON)
        Dim sGEOM As String = ExtractJSONfield("_GEOM", sJSON)
        Dim PT As dPT3d = WKTtoPT(sGEOM)
        Dim dLat As Double = 0.0
        Dim dLon As Double = 0.0
        Dim dAlt As Double
        myCoordSys.ENZtoLatLngAlt(PT.X, PT.Y, PT.Z, dLat, dLon, dAlt)
        Dim sLonLat As String = dLon.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0"
        Dim sCapturedDate As String = ExtractJSONfield("CapturedDate", sJSON)
        sResult = sResult & ExtractJSONfield("Mode", sJSON) & ","
        ' File Index is field 1 when _FOID is split on "-".
        sResult = sResult & getCSVField(1, sFOID, "-") & ","
        sResult = sResult & ExtractJSONfield("Depth", sJSON) & ","
        sResult = sResult & ExtractJSONfield("Current", sJSON) & ","
        sResult = sResult & ExtractJSONfield("Phase", sJSON) & ","
        sResult = sResult & ExtractJSONfield("FaultFindSignal", sJSON) & ","
        sResult = sResult & ExtractJSONfield("SignalStrength", sJSON) & ","
        sResult = sResult & ExtractJSONfield("Gain", sJSON) & ","
        sResult = sResult & sCapturedDate & ","
        ' The signs are written as separate codes. For example, latitude 53.5 and longitude -1.6
        ' give 53.500000,1,1.600000,3. A value of exactly 0 counts as not positive.
        sResult = sResult & Abs(dLat).ToString("0.000000") & ","
        sResult += IIf(dLat > 0, "1", "2") & ","
        sResult = sResult & Abs(dLon).ToString("0.000000") & ","
        sResult += IIf(dLon > 0, "4", "3") & ","
        sResult &= "2,"
        sResult &= "9,"
        sResult = sResult & ExtractJSONfield("QA", sJSON) & ","
        ' The altitude column holds the back-converted value, while the later height column holds
        ' the projected Z of the stored point.
        sResult = sResult & dAlt.ToString("0.000") & ","
        sResult &= "1,"
        sResult = sResult & PT.Z.ToString("0.000") & ","
        sResult &= "1,"
        sResult &= "0,"
        sResult &= "1024,"
        sResult &= "1,"
        ' Day, month and year are cut from fixed positions, so "15/02/2021 13:05" gives
        ' 15,02,2021. Dates of 10 characters or fewer leave these three columns out, making the
        ' row shorter than the header.
        If sCapturedDate.Length > 10 Then
            sResult = sResult & sCapturedDate.Substring(0, 2) & ","
            sResult = sResult & sCapturedDate.Substring(3, 2) & ","
            sResult = sResult & sCapturedDate.Substring(6, 4) & ","
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Writes the header, then one row for each line that has a _CLASS. Lines without one, such as
    ''' job headers, are skipped. iErrorLocation tells a failure opening the input (1) apart from
    ''' one opening the output (2). Later failures return False without a message.
    ''' </summary>
    Public Function ConvertJFLtoSurveyCert(ByVal sJFL As String, ByVal sCSV As String, ByRef sErrorMsg As String) As Boolean
        Dim iErrorLocation As Integer = 0
        Dim inOBJ As StreamReader = Nothing
        Dim outOBJ As StreamWriter = Nothing
        Dim bFirstFOID As Boolean = False
        Dim sCoordSysPath As String = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
        If sCoordSysPath = "" Then
            sErrorMsg = "No CoordSys Defined"
            Return False
        End If
        sCoordSysPath = pelritoUtils.GetMyDaldarixFolder & "\Resources\" & sCoordSysPath & ".DAT"
        'Locator mode,File Index,Locate Depth,Locate Current,Phase,Signal,Signal strength,Gain,GPS UTC,GPS Latitude,GPS Latitude Direction,GPS Longitude,GPS Longitude Direction,GPS Fix Quality,Number of Satellites,Horizontal Dilution,GPS Altitude,GPS Altitude Units,GEO ID Height,GEO ID Units,DGPS Time since Update,DGPS Station ID,Date or time?,Day,Month,Year

        Dim sCSHeader As String = "Locator mode,File Index,Locate Depth,Locate Current,Phase,Signal,Signal strength,Gain,GPS UTC,GPS Latitude,GPS Latitude Direction,GPS Longitude,GPS Longitude Direction,GPS Fix Quality,Number of Satellites,Horizontal Dilution,GPS Altitude,GPS Altitude Units,GEO ID Height,GEO ID Units,DGPS Time since Update,DGPS Station ID,Time,Day,Month,Year"
        Dim myCoordSys As New DesktopCoordSysConverter(sCoordSysPath)
        If myCoordSys Is Nothing Then
            ShowError("Coord Sys Failed")
            Return False
        End If


        Try
            iErrorLocation = 1
            inOBJ = New StreamReader(sJFL)
            iErrorLocation = 2
            outOBJ = New StreamWriter(sCSV)
            iErrorLocation = 3
            outOBJ.WriteLine(sCSHeader)
            Do
                Dim sLine As String = inOBJ.ReadLine
                If sLine Is Nothing Then Exit Do
                    Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                    If sClass <> "" Then
                        ' Each classed line is read as a single point, however its geometry is
                        ' shaped.
                        Dim sResult As String = ConvertSingleLineSurveyCert(myCoordSys, sLine)
                        outOBJ.WriteLine(sResult)
                    End If
                    Dim x As Boolean = True
            Loop
            inOBJ.Close()
            outOBJ.Close()
        Catch
            If Not inOBJ Is Nothing Then inOBJ.Close()
            If Not outOBJ Is Nothing Then outOBJ.Close()
            If iErrorLocation = 1 Then
                sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            End If
            If iErrorLocation = 2 Then
                sErrorMsg = "Output " & sCSV & " is Locked, unable to convert at this time"
            End If
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fields whose names start with an underscore are never shown. The disabled list is matched as
    ''' ",name,", so it must start and end with commas: ",Depth,Gain," hides Gain but not Gain2.
    ''' </summary>
    Private Function isFieldRequiredinDXF(ByVal sField As String, ByVal sDisabledFields As String) As Boolean
        If sField.StartsWith("_") Then Return False
        If sDisabledFields.Contains("," & sField & ",") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Example: "Edge line" becomes "EDGE_LINE". Names are then cut to 30 characters.
    ''' </summary>
    Private Function SafeLayerName(ByVal sLayer As String) As String
        sLayer = sLayer.ToUpper.Replace(" ", "_")
        If sLayer.Length > 30 Then sLayer = sLayer.Substring(0, 30)
        Return sLayer
    End Function

    ''' <summary>
    ''' Modes 1 and 2 return the name without cleaning it. The combined form does clean it, for
    ''' example "wv pipe" and "Depth" become "WV_PIPE_DEPTH".
    ''' </summary>
    Private Function mkLayerName(ByVal sTextType As String, ByVal sFeatureCode As String) As String
        If _iDXFLayeringMode = 1 Then Return sTextType
        If _iDXFLayeringMode = 2 Then Return sFeatureCode
        Return SafeLayerName(sFeatureCode & "_" & sTextType)
    End Function
#End Region

End Class
