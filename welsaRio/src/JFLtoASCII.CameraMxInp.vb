' Converts survey CSV exports into JFL job files and JFL files onward into an INP point listing.
' In a JFL file each data row becomes one JSON-style line that starts with _CLASS, _FOID, _GEOM
' and _STYLE and is followed by that row's fields. The public Convert methods first reset shared
' class fields: the default class, the FOID field name, the null-coordinate counter and the
' conversion warning. They then take the first non-blank line as the header and pass each later
' non-blank line to a per-line converter chosen by file type. The per-line converters read those
' fields and increase the counter, so they depend on a public method having set them first. The
' other helpers reproject existing JFL geometry, number feature codes for INP output, filter and
' sort records by section chainage, and build HMD header, section and observation text.
Imports System.IO
Imports pelritoDesktopCoordSys
Imports System.Text

Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Builds one JFL record from an iStar line by pairing each header name with the field at the
    ''' same index. lat, lon and altitude are held back to form the geometry instead of being
    ''' written as fields. The line ends with "}," so every record written carries a trailing comma.
    ''' iPanoNum is ByVal, so resetting it from frame_index changes only this record and leaves the
    ''' caller's running count alone.
    ''' </summary>
    Private Function ConvertSingleLineiStartoJSON(ByVal sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long, ByVal sVehicleConfig As String, ByVal sCSV As String, ByVal sDelimiter As String)
        Dim bQuotedLine As Boolean = False
        Dim sFOID As String = ""
        Dim sGeom As String = "POINT(0 0)"
        ' Every row gets this class, which ConvertiStartoJFL sets to "MX" before any line is
        ' converted.
        Dim sDataClass As String = _sDefaultClass 'style of point to locate unlisted defect code
        Dim dLat As Double, dLng As Double, dAlt As Double
        Dim sJSON As String = ""
        ' Epoch for systemtime_sec; the seconds value is added to it, less the offset shown below.
        Dim dtStart As Date = New Date(1970, 1, 1, 0, 0, 0)
        Dim sMX8Batch As String = "" 'only relevant for mx8 defects
        'Quotes are removed from the line if any are present
        sCSV = pelritoUtils.ReplaceExtendedChars(sCSV)
        If pelritoUtils.ContainsUnicodeCharacter(sCSV) Then
            pelritoUtils.ShowError("Problem CSV Line:" & sCSV)
        End If
        ' Quote handling is done per line here, because ConvertiStartoJFL does not strip quotes
        ' from data lines itself.
        If sCSV.Contains("""") Then
            sCSV = RemoveQuotes(sCSV)
            bQuotedLine = True
        End If
        ' Splitting happens after quote removal, so a delimiter inside a quoted value becomes a
        ' field boundary.
        Dim A() As String = sCSV.Split(sDelimiter)
        Dim dLeftE As Double = 0
        Dim dLeftN As Double = 0 'Initialized to avoid a compiler warning
        Dim dLeftZ As Double = 0 'Initialized to avoid a compiler warning
        Dim sWidth As String
        Dim ptNewStyleLLLeft As pelritoMaths.dPT3d
        Dim sDefectStyle As String
        ' The header drives the loop, so extra trailing fields in the data line are dropped and
        ' missing fields become empty strings.
        For i = 0 To sHeader.Count - 1
            Dim sHead As String = sHeader(i)
            Dim sData As String = ""
            '(for safety)
            '(Deals with the case where the list of data has less entries than the JFL Header)
            '(This occurs when working with old data files where the last couple of records of every line are omitted)
            If i < A.Length Then
                sData = A(i)
            End If
            If sHead <> "" Then
                ' Removing "[deg]" lets headers such as "lat[deg]" match the plain names tested
                ' below.
                sHead = sHead.Replace("[deg]", "")
                If sHead = "systemtime_sec" Then
                    sFOID = sData
                    Dim sFOID_StdDateTime As String = ""
                    ' A systemtime_sec value that cannot be turned into a date leaves DateStamp
                    ' empty instead of failing the whole line.
                    Try
                        Dim dtFOIDtime As Date = dtStart.AddSeconds(pelritoUtils.ToDouble(sFOID) - 17) '(time needs modification to become standard GPS time)
                        sFOID_StdDateTime = pelritoUtils.StandardDate(dtFOIDtime, True)
                    Catch
                    End Try
                    ' The raw seconds value becomes _FOID, and only the converted date is written
                    ' as a field.
                    sJSON &= pelritoUtils.mkJSONpair("DateStamp", sFOID_StdDateTime) & ","
                ElseIf sHead = "lat" Then
                    dLat = pelritoUtils.ToDouble(sData)
                ElseIf sHead = "lon" Then
                    dLng = pelritoUtils.ToDouble(sData)
                ElseIf sHead = "altitude" Then
                    dAlt = pelritoUtils.ToDouble(sData)
                ElseIf sHead = "frame_index" Then
                    ' With a frame_index column, PanoBatch becomes "<batch>/pano" and PanoNum
                    ' becomes the frame index; without one, PanoBatch stays empty and PanoNum is
                    ' the caller's line count.
                    sWidth = sData
                    sMX8Batch = sPanoBatch & "/pano"
                    iPanoNum = pelritoUtils.ToInt(sData)
                Else
                    ' Any header not handled above is copied through unchanged as a name/value
                    ' pair.
                    sJSON &= pelritoUtils.mkJSONpair(sHead, sData) & ","
                End If
            End If
        Next

        sJSON &= pelritoUtils.mkJSONpair("Alt", dAlt.ToString("0.000")) & ","

        'Here we add in the Vehicle Config for this segment
        sJSON &= pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        sJSON &= pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON &= pelritoUtils.mkJSONpair("PanoBatch", sMX8Batch) & ","

        ' The point is built longitude first, so X is easting-like and Y northing-like before
        ' quickLatLngtoEN converts it.
        Dim ptNewStyleLLCens As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(dLng, dLat, dAlt)
        ptNewStyleLLLeft = quickLatLngtoEN(ptNewStyleLLCens)

        sGeom = ptNewStyleLLLeft.asWKT()
        ' Coordinates whose magnitudes are both under 180 still look like degrees and are written
        ' with 7 decimals; larger projected values use the default WKT format.
        If Math.Abs(ptNewStyleLLLeft.X) < 180 And Math.Abs(ptNewStyleLLLeft.Y) < 180 Then
            sGeom = ptNewStyleLLLeft.asWKT7dp()
        End If

        ' Z comes from the converted point, while Alt holds the raw altitude column, so both
        ' values are written.
        dLeftZ = ptNewStyleLLLeft.Z
        sJSON &= pelritoUtils.mkJSONpair("Z", dLeftZ.ToString("0.000")) & ","
        ' Drops the trailing comma left by the last pair so the field list can be placed inside
        ' the braces.
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

        sDefectStyle = ExportHelper.FindAppropiateStyle(sDataClass, "NA")
        ' The four underscore fields always come first, ahead of the row fields, and the record
        ' ends with "},".
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sDataClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sDefectStyle) & "," & sJSON & "},"
        ' The counter is raised only when the WKT text matches this string exactly, because sGeom
        ' is always replaced by asWKT output above.
        If sGeom = "POINT(0 0)" Then
            _iNullCoordPointsEncountered += 1
        End If
        Return sJSON
    End Function

    ''' <summary>
    ''' Looks for a folder named "PC_" plus the CSV file name beside the CSV, for example
    ''' C:\d\run1.csv gives C:\d\PC_run1; returns "" when that folder does not exist.
    ''' </summary>
    Private Function FindPointCloudFolder(ByVal sSourceCSVFile As String, ByVal sBatch As String) As String
        Dim sFolder As String = Path.GetDirectoryName(sSourceCSVFile) & "\PC_" & Path.GetFileNameWithoutExtension(sSourceCSVFile)
        If Directory.Exists(sFolder) = False Then Return ""
        Return sFolder

    End Function

    ''' <summary>
    ''' Returns a path relative to the CSV folder. For example, C:\d\run1.csv with pano
    ''' "A_B_0005_panorama" checks C:\d\BD_run1\BD_A_B_0005.JPG and returns
    ''' "BD_run1\BD_A_B_0005.JPG". It returns "" if the folder or the file is missing.
    ''' </summary>
    Private Function FindBackDownImage(ByVal sSourceCSVFile As String, ByVal sBatch As String, ByVal sPanoImage As String) As String
        Dim sBackFolder As String = "BD_" & Path.GetFileNameWithoutExtension(sSourceCSVFile)
        Dim sFolder As String = Path.GetDirectoryName(sSourceCSVFile) & "\" & sBackFolder
        If Directory.Exists(sFolder) = False Then Return ""
        sFolder &= "\BD_" & sPanoImage.Replace("_panorama", "") & ".JPG"
        If File.Exists(sFolder) = False Then Return ""
        Return sBackFolder & "\" & Path.GetFileName(sFolder)

    End Function

    ''' <summary>
    ''' Builds one JFL record from an MX8 line. Unlike the iStar converter, every named column,
    ''' sensor coordinates included, is also written as a field, and the geometry is taken as is
    ''' without projection. PanoBatch and PanoNum come from the ImageName field, and the point-cloud
    ''' and back-down image lookups add optional fields.
    ''' </summary>
    Private Function ConvertSingleLineMX8toJSON(ByVal sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long, ByVal sVehicleConfig As String, ByVal sCSV As String, ByVal sDelimiter As String, ByVal sSourceCSVFile As String)

        Dim bQuotedLine As Boolean = False

        Dim sFOID As String = ""
        Dim sGeom As String = "POINT(0 0)"
        Dim sDataClass As String = _sDefaultClass
        Dim sDefectStyle As String
        Dim dLat As Double, dLng As Double, dAlt As Double
        Dim sJSON As String = ""
        ' Epoch for the GPS seconds column; the same offset of 17 seconds is taken off as in the
        ' iStar converter.
        Dim dtStart As Date = New Date(1980, 1, 6, 0, 0, 0)
        Dim sMX8Batch As String = "" 'only relevant for mx8 defects
        Dim sPanoImage As String = ""
        Dim A() As String = sCSV.Split(sDelimiter)
        For i = 0 To sHeader.Count - 1
            Dim sHead As String = sHeader(i)
            Dim sData As String = ""
            If i < A.Length Then
                sData = A(i)
            End If

            If sHead = "" Then
                'Unnamed data fields are ignored
            Else

                sHead = sHead.Replace("[deg]", "")
                ' Either spelling of the GPS seconds header supplies _FOID and a DateStamp; here
                ' the conversion is not guarded by Try.
                If sHead = "GpsSeconds" Or sHead = "gps_seconds[s]" Then
                    sFOID = sData
                    Dim dtNewTime As Date = dtStart.AddSeconds(pelritoUtils.ToDouble(sFOID) - 17)
                    Dim sString As String = pelritoUtils.StandardDate(dtNewTime, True)
                    sJSON &= pelritoUtils.mkJSONpair("DateStamp", sString) & ","

                ElseIf sHead = "X-Sensor" Then
                    ' X-Sensor is stored in dLat and later used as the point's X, so the names do
                    ' not reflect the axis order.
                    dLat = pelritoUtils.ToDouble(sData)
                ElseIf sHead = "Y-Sensor" Then
                    dLng = pelritoUtils.ToDouble(sData)
                ElseIf sHead = "Z-Sensor" Then
                    dAlt = pelritoUtils.ToDouble(sData)
                ElseIf sHead = "ImageName" Then
                    sPanoImage = sData		'Notes: Name changed from ImageNmae to ImageName at some point
                    ' A value containing ":" is taken as a full path and reduced to the bare file
                    ' name.
                    If sPanoImage.Contains(":") Then sPanoImage = Path.GetFileNameWithoutExtension(sPanoImage)
                    sPanoImage = sPanoImage.Replace(".jpg", "")
                    ' More than two underscores means a three-part batch prefix. For example,
                    ' "R1_C2_D3_0042" gives batch "<batch>/R1_C2_D3" and pano field "0042". With
                    ' two or fewer underscores, the first two parts form the batch and the third
                    ' part is the number.
                    If pelritoUtils.getCharCount(sPanoImage, "_") > 2 Then
                        sMX8Batch = sPanoBatch & "/" & pelritoUtils.getCSVField(0, sPanoImage, "_") & "_" & pelritoUtils.getCSVField(1, sPanoImage, "_") & "_" & pelritoUtils.getCSVField(2, sPanoImage, "_")
                        iPanoNum = pelritoUtils.getCSVFieldI(3, sPanoImage, "_")

                    Else
                        sMX8Batch = sPanoBatch & "/" & pelritoUtils.getCSVField(0, sPanoImage, "_") & "_" & pelritoUtils.getCSVField(1, sPanoImage, "_")
                        iPanoNum = pelritoUtils.getCSVFieldI(2, sPanoImage, "_")


                    End If
                ElseIf sHead = "H-Veh" Then
                    ' The vehicle heading is turned 180 degrees and wrapped into 0 to 360. For
                    ' example, 30 becomes -150 and then 210, while 200 becomes 20.
                    sHead = "heading"
                    Dim dHeading As Double = pelritoUtils.ToDouble(sData)
                    dHeading -= 180
                    If dHeading < 0 Then dHeading += 360
                    sData = dHeading.ToString("0.000")

                End If

                ' These renames run after the If chain, so pitch and roll are still written by the
                ' shared pair line below.
                If sHead = "P-Veh" Then sHead = "pitch"
                If sHead = "R-Veh" Then sHead = "roll"

                ' Every named column reaches this line, including those already captured above, so
                ' GPS seconds and the sensor coordinates also appear as ordinary fields.
                sJSON &= pelritoUtils.mkJSONpair(sHead, sData) & ","
            End If

        Next


        sJSON &= pelritoUtils.mkJSONpair("Z", dAlt.ToString("0.000")) & ","
        'Here we add in the Vehicle Config for this segment
        sJSON &= pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        sJSON &= pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON &= pelritoUtils.mkJSONpair("PanoBatch", sMX8Batch) & ","
        ' Only the existence of the PC_ folder matters; the record is marked with a fixed "MX8"
        ' point-cloud value.
        Dim sPointCloudFolder As String = FindPointCloudFolder(sSourceCSVFile, sMX8Batch)
        If sPointCloudFolder <> "" Then
            sJSON &= pelritoUtils.mkJSONpair("pointcloud", "MX8") & ","
        End If

        Dim sBackFolderImg As String = FindBackDownImage(sSourceCSVFile, sMX8Batch, sPanoImage)
        If sBackFolderImg <> "" Then
            sJSON &= pelritoUtils.mkJSONpair("BD", sBackFolderImg) & ","
        End If

        ' The point is used as read, with no call to quickLatLngtoEN, so its WKT uses the file's
        ' own coordinates.
        Dim ptNewStyleCens As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(dLat, dLng, dAlt)
        sGeom = ptNewStyleCens.asWKT
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

        sDefectStyle = ExportHelper.FindAppropiateStyle(sDataClass, "NA")
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sDataClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sDefectStyle) & "," & sJSON & "},"
        If sGeom = "POINT(0 0)" Then
            _iNullCoordPointsEncountered += 1
        End If
        Return sJSON


    End Function

    ''' <summary>
    ''' Converts a tab- or comma-delimited MX7 or MX8 CSV file into a JFL file. It returns True on
    ''' success. On any exception it returns False, and it reports only a failure to open the source
    ''' file.
    ''' </summary>
    Public Function ConvertMX7toJFL(ByVal sCSV As String, ByVal sJFL As String, ByVal sUser As String, ByVal bKellysSystem As Boolean) As Boolean
        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        ' A configured IMPORTCSVFEATURE overrides the default "MX" class; the system flag below
        ' can replace both.
        _sDefaultClass = pelritoUtils.GetConfigSetting("IMPORTCSVFEATURE")

        If _sDefaultClass = "" Then _sDefaultClass = "MX"

        _FoidField = "gps_seconds[s]"

        Dim lFOID As Long = pelritoUtils.GenerateStartingFOID()
        Dim iPointNum As Integer = 1
        Dim bIsMX8 As Boolean = False

        Dim sPanoBatch As String = Path.GetFileNameWithoutExtension(sCSV)
        ' A "~" in the file name cuts off everything after it, so "run1~b.csv" gives batch "run1".
        If sPanoBatch.Contains("~") Then
            sPanoBatch = pelritoUtils.getCSVField(0, sPanoBatch, "~")
        End If
        Dim sVehicleConfig As String
        If bKellysSystem Then
            'Added to accommodate a folder naming convention - all folders are named with a date
            Dim sMainFolder As String = Path.GetDirectoryName(sCSV)
            ' With the system flag set, the batch is built from parent folder names at levels 4,
            ' 3, 1 and 0 around a fixed "MX7" segment, and the class is fixed.
            sPanoBatch = GetFolderLevel(4, sMainFolder) & "/MX7/" & GetFolderLevel(3, sMainFolder) & "/" & GetFolderLevel(1, sMainFolder) & "/" & GetFolderLevel(0, sMainFolder)
            _sDefaultClass = "Telberio-MX7"
        End If

        ' The vehicle configuration is looked up by batch name in SessionConfigs.txt beside the
        ' CSV.
        sVehicleConfig = pelritoUtils.GetSetting(sPanoBatch, Path.GetDirectoryName(sCSV) & "\SessionConfigs.txt", -1)

        Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
        Dim result As Integer = 0
        Dim sProgress As String = ""
        Dim rFSO As StreamReader = Nothing
        Dim wFSO As StreamWriter = Nothing
        Try
            ' result records the stage reached: 1 means the reader has not opened yet, and 2 means
            ' it has, so only a failure to open the source file produces the "Locked" message.
            result = 1

            rFSO = New StreamReader(sCSV, System.Text.Encoding.ASCII)
            result = 2

            wFSO = New StreamWriter(sJFL)

            ' sUser may carry "name,progress"; both parts go into the job header that forms the
            ' file's first line.
            If sUser.Contains(",") Then
                sProgress = pelritoUtils.getCSVField(1, sUser, ",")
                sUser = pelritoUtils.getCSVField(0, sUser, ",")
            End If
            wFSO.WriteLine(ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, sProgress))

            Dim sLine As String

            Dim sHeader() As String = Nothing
            Dim sDelimiter As String = vbTab

            Do
                sLine = rFSO.ReadLine
                If sLine Is Nothing Then Exit Do

                If sLine = "" Then
                Else
                    ' Lines that start with a quote have surrounding quotes trimmed before header
                    ' detection or conversion.
                    If sLine.StartsWith("""") Then
                        sLine = sLine.Trim(Chr(34))
                    End If
                    If sHeader Is Nothing Then
                        ' A header starting with "T3DFrameNo" marks an MX8 file, which is always
                        ' comma-delimited. Other headers switch to commas only when they have no
                        ' tab and more than five commas; otherwise tab stays the default.
                        If sLine.StartsWith("T3DFrameNo") Then
                            sDelimiter = ","
                            bIsMX8 = True
                        Else
                            'Need a better way to detect if we are liable to have a header line
                            If sLine.Contains(vbTab) = False And pelritoUtils.getCharCount(sLine, ",") > 5 Then
                                sDelimiter = ","
                            End If
                        End If
                        sHeader = sLine.Split(sDelimiter)
                    Else
                        Dim sConversion As String = ""
                        If bIsMX8 = False Then
                            ' iPointNum is passed as the line's PanoNum fallback and counts
                            ' converted lines from 1.
                            sConversion = ConvertSingleLineMX7toJSON(sHeader, sPanoBatch, iPointNum, sVehicleConfig, sLine, sDelimiter)
                        Else
                            sConversion = ConvertSingleLineMX8toJSON(sHeader, sPanoBatch, iPointNum, sVehicleConfig, sLine, sDelimiter, sCSV)
                        End If


                        iPointNum += 1
                        wFSO.WriteLine(sConversion)

                    End If
                    lFOID += 1
                End If
            Loop

            rFSO.Close()
            wFSO.Close()
            ' The warning is the only report of how many records had null coordinates; the method
            ' still returns True.
            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If
            Return True

        Catch ex As Exception
            If Not rFSO Is Nothing Then rFSO.Close()
            If Not wFSO Is Nothing Then wFSO.Close()
            'An appropriate conversion message for the task manager
            If result = 1 Then
                AddProgress(sCSV & " is Locked, unable to convert at this time")
            End If
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Converts an iStar CSV into a JFL file. Setup, the job header, the error handling and the
    ''' stage flag work the same way as in ConvertMX7toJFL, but the class is fixed at "MX" and there
    ''' is no MX8 detection.
    ''' </summary>
    Public Function ConvertiStartoJFL(ByVal sCSV As String, ByVal sJFL As String, ByVal sUser As String, ByVal bKellysSystem As Boolean) As Boolean

        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        _sDefaultClass = "MX"
        _FoidField = "systemtime_sec"

        Dim lFOID As Long = pelritoUtils.GenerateStartingFOID()
        Dim iPointNum As Integer = 1


        Dim sPanoBatch As String = Path.GetFileNameWithoutExtension(sCSV)
        If sPanoBatch.Contains("~") Then
            sPanoBatch = pelritoUtils.getCSVField(0, sPanoBatch, "~")
        End If
        Dim sVehicleConfig As String = pelritoUtils.GetSetting(sPanoBatch, Path.GetDirectoryName(sCSV) & "\SessionConfigs.txt", -1)

        Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
        Dim result As Integer = 0
        Dim sProgress As String = ""
        Dim rFSO As StreamReader = Nothing
        Dim wFSO As StreamWriter = Nothing
        Try
            result = 1

            rFSO = New StreamReader(sCSV, System.Text.Encoding.ASCII)
            result = 2

            wFSO = New StreamWriter(sJFL)

            If sUser.Contains(",") Then
                sProgress = pelritoUtils.getCSVField(1, sUser, ",")
                sUser = pelritoUtils.getCSVField(0, sUser, ",")
            End If
            wFSO.WriteLine(ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, sProgress))

            Dim sLine As String

            Dim sHeader() As String = Nothing
            Dim sDelimiter As String = vbTab

            Do
                sLine = rFSO.ReadLine
                If sLine Is Nothing Then Exit Do

                If sLine = "" Then
                Else

                    If sHeader Is Nothing Then
                        ' A header starting with "systemtime_sec" switches the file to commas; any
                        ' other header keeps tab as the delimiter.
                        If sLine.StartsWith("systemtime_sec") Then
                            sDelimiter = ","
                        End If

                        sHeader = sLine.Split(sDelimiter)
                    Else
                        Dim sConversion As String = ""
                        sConversion = ConvertSingleLineiStartoJSON(sHeader, sPanoBatch, iPointNum, sVehicleConfig, sLine, sDelimiter)

                        iPointNum += 1
                        wFSO.WriteLine(sConversion)

                    End If
                    lFOID += 1
                End If
            Loop

            rFSO.Close()
            wFSO.Close()
            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If
            Return True

        Catch ex As Exception
            If Not rFSO Is Nothing Then rFSO.Close()
            If Not wFSO Is Nothing Then wFSO.Close()
            'An appropriate conversion message for the task manager
            If result = 1 Then
                AddProgress(sCSV & " is Locked, unable to convert at this time")
            End If
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Reprojects WKT text vertex by vertex through quickLatLngtoEN. POLYGON and LINESTRING are
    ''' rebuilt with their original closed or open type, and POINT stays a single point. Any other
    ''' geometry text returns Nothing.
    ''' </summary>
    Private Function ConvertLLGeomToGeom(ByVal sLLGeom As String) As String
        ' POLYGON and LINESTRING text is converted vertex by vertex, and a POINT as its one vertex.
        If sLLGeom.StartsWith("POLYGON") Or sLLGeom.StartsWith("LINESTRING") Then
            Dim ptLLPoints As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)
            Dim ptENPoints As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sLLGeom, ptLLPoints)
            For Each pt As pelritoMaths.dPT3d In ptLLPoints
                Dim ptEN As pelritoMaths.dPT3d = New pelritoMaths.dPT3d
                ptEN = quickLatLngtoEN(pt)
                ptENPoints.Add(ptEN)
            Next
            Dim sENGeom As String = pelritoMaths.PolyLinetoWKT(ptENPoints, sLLGeom.StartsWith("POLYGON"))
            Return sENGeom
        End If
        If sLLGeom.StartsWith("POINT") Then Return pelritoMaths.PTtoWKT(quickLatLngtoEN(New pelritoMaths.dPT3d(sLLGeom)))

    End Function

    ''' <summary>
    ''' Copies a JFL file line by line and rewrites only the _GEOM field. Lines without geometry,
    ''' such as the job header, pass through unchanged.
    ''' </summary>
    Public Function ConvertLLJFLtoJFL(ByVal sCSV As String, ByVal sJFL As String, ByVal sUser As String) As Boolean
        Dim rFSO As StreamReader = New StreamReader(sCSV)
        Dim wFSO As StreamWriter = New StreamWriter(sJFL)
        Do
            Dim slineLL As String = rFSO.ReadLine
            If slineLL Is Nothing Then Exit Do
            Dim sLLGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", slineLL)
            If sLLGeom <> "" Then
                Dim sENGeom As String = ConvertLLGeomToGeom(sLLGeom)
                slineLL = pelritoUtils.UpdateJSONField("_GEOM", sENGeom, slineLL)

            End If
            wFSO.WriteLine(slineLL)
        Loop
        rFSO.Close()
        wFSO.Close()
        Return True
    End Function

    ''' <summary>
    ''' Returns how many times sMatchCode has been seen, counting this call, and records it in
    ''' sCodeList. Calling it with "BX" three times returns 1, 2 and 3.
    ''' </summary>
    Private Function FindStringNum(ByVal sMatchCode As String, ByVal sCodeList As List(Of String))
        Dim iCount As Integer = 0
        For Each s As String In sCodeList
            If s = sMatchCode Then iCount += 1
        Next
        sCodeList.Add(sMatchCode)
        Return iCount + 1
    End Function

    ''' <summary>
    ''' Pads or tags a code to four characters. Codes of four or more characters are returned
    ''' unchanged. A three-character code takes a digit for numbers 0 to 9 and a letter for 10 and
    ''' above, so 10 gives "A" and values over 35 are capped at "Z". Shorter codes take the tail of
    ''' a four-digit counter: "AB" with 7 gives "AB07", and "A" with 12 gives "A012".
    ''' </summary>
    Private Function AppendStringNum(ByVal sCode As String, ByVal iStrNum As Integer) As String
        Dim sCounter As String = iStrNum.ToString("0000")
        If sCode.Length >= 4 Then
            Return sCode
        End If
        If sCode.Length = 3 And iStrNum >= 10 Then
            ' Caps the number so the letter never goes past "Z" (65 + 35 - 10 = 90).
            If iStrNum > 35 Then iStrNum = 35
            Return sCode & Chr(65 + iStrNum - 10).ToString
        End If
        If sCode.Length = 2 Then
            ' Wraps large numbers by subtracting 99 so they fit in two digits. For example, 150
            ' becomes 51, giving "AB51".
            Do While iStrNum > 99
                iStrNum -= 99
                sCounter = iStrNum.ToString("0000")
            Loop
        End If
        If sCode.Length = 1 Then
            ' Wraps by 999 for one-character codes. For example, 1234 becomes 235, giving "A235".
            Do While iStrNum > 999
                iStrNum -= 999
                sCounter = iStrNum.ToString("0000")
            Loop
        End If
        ' The number of counter digits kept equals 4 minus the code length, so the result is
        ' always four characters.
        Return sCode & sCounter.Substring(sCode.Length)
    End Function

    ''' <summary>
    ''' Writes an INP file with delete, create and survey lines named after the output file, then
    ''' one "201" line per vertex of each JFL feature, and a closing "999" line.
    ''' </summary>
    Public Function ConvertJFLtoMXINP(ByVal sJFL As String, ByVal sINP As String, ByRef sErrorMsg As String) As Boolean
        Dim sString As String = Path.GetFileNameWithoutExtension(sINP)
        Dim rFSO As StreamReader = New StreamReader(sJFL)

        Dim wFSO As StreamWriter = New StreamWriter(sINP)
        Dim sCodeList As List(Of String) = New List(Of String)
        wFSO.WriteLine("delete," & sString)
        wFSO.WriteLine("create," & sString)
        wFSO.WriteLine("survey," & sString)
        wFSO.WriteLine("200,3=REAL")

        Do
            Dim sLine As String = rFSO.ReadLine
            If sLine Is Nothing Then Exit Do
            Dim sCode As String = pelritoUtils.ExtractJSONfield("Code", sLine)
            ' The Code field takes priority; _CLASS is used only when Code is empty, and asterisks
            ' are removed from either.
            If sCode = "" Then sCode = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            sCode = sCode.Replace("*", "")
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            Dim sZ As String = pelritoUtils.ExtractJSONfield("Z", sLine)

            ' Lines that lack a code or a geometry, such as the job header, write nothing.
            If sCode <> "" And sGeom <> "" Then
                Dim ptPoints As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)
                If sGeom.StartsWith("POINT") Then
                    ptPoints.Add(New pelritoMaths.dPT3d(sGeom))
                Else
                    pelritoMaths.WKTtoPTS(sGeom, ptPoints)
                End If
                ' Codes starting with "P" are padded with counter 0, for example "P" to "P000".
                ' After the first vertex the code already has four characters, so later vertices
                ' keep it unchanged.
                If sCode.StartsWith("P") Then
                    For Each pt As pelritoMaths.dPT3d In ptPoints
                        Dim sLine2 As String = "201,"
                        ' A vertex with zero Z takes the record's Z field instead.
                        If pt.Z = 0 Then pt.Z = pelritoUtils.ToDouble(sZ)
                        sCode = AppendStringNum(sCode, 0)
                        sLine2 &= "3=" & sCode & ",," & pt.asXYZ
                        wFSO.WriteLine(sLine2)
                    Next
                Else
                    ' Other codes are numbered per occurrence, so the first "BX" feature becomes
                    ' "BX01" and the second "BX02". All vertices of one feature share that label.
                    Dim iCounter As Integer = FindStringNum(sCode, sCodeList)
                    sCode = AppendStringNum(sCode, iCounter)

                    For Each pt As pelritoMaths.dPT3d In ptPoints
                        Dim sLine2 As String = "201,"
                        If pt.Z = 0 Then pt.Z = pelritoUtils.ToDouble(sZ)
                        sLine2 &= "3=" & sCode & ",," & pt.asXYZ
                        wFSO.WriteLine(sLine2)
                    Next
                End If
            End If

        Loop

        wFSO.WriteLine("999")
        rFSO.Close()
        wFSO.Close()
        Return True


    End Function

    ''' <summary>
    ''' Builds the fixed HMD table-definition block. It ends with "DSTART;" and no trailing newline,
    ''' so the caller must add the line break before any data.
    ''' </summary>
    Private Function HMDHeader() As String
        Dim sBuffer As String = "HMSTART ukPMS 001 "" "" ; , \" & Environment.NewLine
        sBuffer &= "TSTART;" & Environment.NewLine

        sBuffer &= "SURVEY\TYPE,VERSION,NUMBER,NAME,SUBSECT,CWXSPUSED,OFFCWXSPUSED;" & Environment.NewLine
        sBuffer &= "SECTION\NETWORK,NUMBER,LABEL,NORMDIR,SURVDIR,MASTER,LENGTH,COMMENT,SDATE,EDATE,STIME,ETIME,INSP;" & Environment.NewLine
        sBuffer &= "OBSERV\NUMBER,DEFECT,VERSION,XSECT,SCHAIN,ECHAIN;" & Environment.NewLine
        sBuffer &= "OBVAL\PARM,OPTION,VALUE,PERCENT;" & Environment.NewLine
        sBuffer &= "OBNOTE\NOTE,COMMENT;" & Environment.NewLine
        sBuffer &= "TEND\7;" & Environment.NewLine
        sBuffer &= "DSTART;"
        Return sBuffer
    End Function

    'ORIGINAL HMD HEADER example

    'HMSTART ukPMS 001 " " ; , \
    'TSTART;
    'SURVEY\TYPE,VERSION,NUMBER,NAME,SUBSECT,CWXSPUSED,OFFCWXSPUSED;
    '       SECTION\NETWORK,NUMBER,LABEL,NORMDIR,SURVDIR,MASTER,LENGTH,COMMENT,SDATE,EDATE,STIME,ETIME,INSP;
    '          OBSERV\NUMBER,DEFECT,VERSION,XSECT,SCHAIN,ECHAIN;
    '             OBVAL\PARM,OPTION,VALUE,PERCENT;
    '             OBNOTE\NOTE,COMMENT;
    'TEND\7;
    '*DSTART;

    Private Function HMDSectionHeader(ByVal sSectionID As String, ByVal dSectionLength As Double, ByVal sjobCard As String) As String
        ' Convert.ToInt32 rounds half to even, so 12.5 m becomes 12 and 13.5 m becomes 14.
        Dim dLenOfSectionM As Integer = Convert.ToInt32(dSectionLength)
        Dim sReturn As String = ""
        sReturn &= "SURVEY\DVI,,101,""DVI Survey "",20M,F,F;" & Environment.NewLine
        ' The date written to both date columns comes from the HMVDATE setting, with a fixed
        ' default when the setting is empty.
        Dim sHMVDate As String = pelritoUtils.GetConfigSetting("HMVDATE")
        If sHMVDate = "" Then sHMVDate = "220318"
        sReturn &= "SECTION\UKPMS,," & sSectionID & ",F,F,M, " & dLenOfSectionM.ToString & ",," & sHMVDate & "," & sHMVDate & ",,,""VALTAVIA"";"
        Return sReturn
    End Function

    ''' <summary>
    ''' Keeps the records whose SECTIONREF equals the wanted value and that have a STAR_CHAIN. It
    ''' returns them sorted by start chainage and sets dLastChn to the largest END_CHAIN among the
    ''' records kept.
    ''' </summary>
    Private Function ExtractAndSort(ByVal sLines As List(Of String), ByVal sWantedSectionRef As String, ByRef dLastChn As Double) As List(Of String)
        Dim batchResults As List(Of String) = New List(Of String)
        dLastChn = 0
        For Each sLine2 As String In sLines
            Dim sSectionRef As String = pelritoUtils.ExtractJSONfield("SECTIONREF", sLine2)
            If sSectionRef <> sWantedSectionRef Then Continue For
            Dim sFromChn As String = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sLine2)
            Dim dFrom As Double = pelritoUtils.ToDouble(sFromChn)
            Dim sToChn As String = pelritoUtils.ExtractJSONfield("END_CHAIN", sLine2)
            Dim dTo As Double = pelritoUtils.ToDouble(sToChn)
            ' An empty start chainage is forced to -1 so the test below drops the record, while an
            ' explicit 0 is kept.
            If sFromChn = "" Then dFrom = -1 'flagged as not to be included, in section
            If dFrom >= 0 Then
                ' A leading "C" pair holding the start chainage padded to fixed width, for example
                ' 12.5 becoming "000012.500", is put in place of the opening brace. Sorting the
                ' text then orders lines by chainage for values below 1,000,000.
                Dim sLine As String = "{" & pelritoUtils.mkJSONpair("C", dFrom.ToString("000000.000")) & "," & sLine2.Substring(1)
                batchResults.Add(sLine)
                If dTo > dLastChn Then dLastChn = dTo
            End If
        Next
        batchResults.Sort()
        Return batchResults
    End Function
    ''' <summary>
    ''' Keeps the records whose chainage span overlaps [dFrom, dTo]. For a segment from 10 to 20, a
    ''' record from 5 to 25 is kept, a record from 20 to 30 and one from 5 to 10 are not, and a
    ''' point at 15 with no end is kept.
    ''' </summary>
    Private Function ExtractElementsInSegment(ByVal sLines As List(Of String), ByVal dFrom As Double, ByVal dTo As Double) As List(Of String)
        Dim batchResults As List(Of String) = New List(Of String)
        For Each sLine2 As String In sLines
            Dim sFromChn As String = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sLine2)
            Dim dPointStart As Double = pelritoUtils.ToDouble(sFromChn)
            Dim sToChn As String = pelritoUtils.ExtractJSONfield("END_CHAIN", sLine2)
            Dim dPointEnd As Double = pelritoUtils.ToDouble(sToChn)
            ' A missing or zero END_CHAIN treats the record as a point at its start chainage.
            If dPointEnd = 0 Then dPointEnd = dPointStart
            Dim bMightBeInSegment As Boolean = False
            If dPointStart >= dFrom And dPointStart < dTo Then bMightBeInSegment = True
            If dPointEnd > dFrom And dPointEnd <= dTo Then bMightBeInSegment = True
            ' Catches records that start before the segment and run past its end, which neither
            ' end test above detects.
            If dPointStart < dFrom And dPointEnd >= dTo Then bMightBeInSegment = True
            If bMightBeInSegment = True Then batchResults.Add(sLine2)

        Next
        Return batchResults
    End Function

    ''' <summary>
    ''' Returns the observation values for a defect code. Area codes multiply length by width, with
    ''' a minimum of 1, so length 3 and width 0.25 gives "1,,1,V". Unlisted codes return "*******".
    ''' </summary>
    Private Function mkObsLine(ByVal sDefectCode As String, ByVal iLenOfDefectInSegment As Integer, ByVal sWidth As String) As String
        Dim sRes As String = "*******"
        Select Case sDefectCode
            Case "BUTS"
                sRes = "15,1,,"
            Case "BFRN", "BCRN", "BLSS"
                Dim dArea As Double = iLenOfDefectInSegment * pelritoUtils.ToDouble(sWidth)
                If dArea < 1 Then dArea = 1
                sRes = "1,," & dArea.ToString("0") & ",V"
            Case "BCRW"
                sRes = "2,," & iLenOfDefectInSegment.ToString("0") & ",V"
            Case "BTC2"
                sRes = "4,,1,V"
        End Select
        Return sRes
    End Function

    '///BUTS, Bits up to section
    '///KNUS, Nothing to nothing
    '///NNDE, Nothing to estimate
    '///AUTS, Adjacent up to section
    'These codes (and codes ending in BTS, KTS, CTS or FTS) are not defects
    Private Function isNonDefectCode(ByVal sDefectCode As String) As Boolean
        ' Exact codes are checked first, then the suffix rules; any single match returns True.
        If sDefectCode = "BUTS" Then Return True
        If sDefectCode = "KNUS" Then Return True
        If sDefectCode = "NNDE" Then Return True
        If sDefectCode = "AUTS" Then Return True
        If sDefectCode.EndsWith("BTS") Then Return True
        If sDefectCode.EndsWith("KTS") Then Return True
        If sDefectCode.EndsWith("CTS") Then Return True
        If sDefectCode.EndsWith("FTS") Then Return True
        Return False
    End Function

    '///BNAS, Bits not assessed
    '///KNNA, Nothing nothing not assessed
    '///NNOA
    '///ANAS, Adjacent not assessed
    'These codes (and codes ending in BNA, KNA, CAN or FNA) mark parts that were not assessed
    Private Function isNonAssessed(ByVal sDefectCode As String) As Boolean
        ' Exact codes are checked first, then the suffix rules, so any code ending in one of the
        ' listed suffixes counts as not assessed.
        If sDefectCode = "BNAS" Then Return True
        If sDefectCode = "KNNA" Then Return True
        If sDefectCode = "NNOA" Then Return True
        If sDefectCode = "ANAS" Then Return True
        If sDefectCode.EndsWith("BNA") Then Return True
        If sDefectCode.EndsWith("KNA") Then Return True
        If sDefectCode.EndsWith("CAN") Then Return True
        If sDefectCode.EndsWith("FNA") Then Return True
        Return False
    End Function

End Class
