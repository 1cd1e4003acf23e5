' Converts GPS and survey data to and from JFL files, in which each line is one brace-wrapped
' record of key:"value" pairs ending in a comma, and a record with a _CLASS is a feature. The
' sources are comma-separated position logs, GPX tracks, a tagged XML export and MX7 delimited
' rows. GPXtoLOG produces GPGGA-style lines through ExportLogPoint, which appends projected X, Y
' and Z fields, and ConvertLOGtoPolyLineStatusJFL reads those fields back while it walks a JFL
' file's classed records as transition points. ConvertJFLtoSegments cuts LINESTRING records with
' SplitIntoSegments, and SplitJFLOnField writes one file per field value, using IsInsideFolder to
' keep every output path under the target folder. Projection uses a converter built from a .DAT
' file whose name comes from the GPSCOORDSYS setting.
Imports System.Data.SQLite
Imports System.IO
Imports Ionic.Zip
Imports System.Math
Imports System.Xml

Partial Public Class JFLtoASCII

#Region "Convert LOG to JFL file"

    ''' <summary>
    ''' Reads a comma-separated log where field 0 is the timestamp, field 2 the latitude and field 3
    ''' the longitude. Each accepted point is projected and written as a NODE record with its own
    ''' consecutive FOID, and it also becomes a vertex of one LINESTRING that is written last.
    ''' Returns True on success; on an exception it puts the message in sErrorMsg, closes whichever
    ''' streams were opened and returns False, the Boolean default, because that path has no Return.
    ''' </summary>
    Public Function ConvertLOGtoJFL(ByVal sLOG As String, ByVal sJFL As String, ByRef sErrorMsg As String) As Boolean
        Dim iNumLines As Integer = 0
        Dim sClass As String = ""
        Dim sCoordSysFile As String = GetConfigSetting("GPSCOORDSYS")
        ' The setting holds only a base name; the full path is the Resources folder under
        ' GetMyDaldarixFolder plus that name plus ".DAT".
        sCoordSysFile = GetMyDaldarixFolder() & "\Resources\" & sCoordSysFile & ".DAT"
        Dim myCoordSys As New pelritoDesktopCoordSys.DesktopCoordSysConverter(sCoordSysFile)
        If myCoordSys Is Nothing Then
            ShowError("Coord Sys Failed")
            Return False
        End If

        ' The final LINESTRING record uses the log's file name without its extension as both its
        ' _CLASS and its JOBNAME.
        sClass = IO.Path.GetFileNameWithoutExtension(sLOG)

        'First get the parentJOBFOID
        Dim lJobFOID As Long = GenerateStartingFOID()
        Dim sGEOM As String
        Dim dLat As Double, dLng As Double
        Dim dX As Double, dY As Double, dAlt As Double
        Dim sTimeStamp As String
        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter = Nothing

        Try
            sr = New StreamReader(sLOG)
            sw = New StreamWriter(sJFL)

            ' The header is always written first, so the output has a header line even when no log
            ' line passes the filter.
            sw.WriteLine(ExportHelper.mkJobHeader(IO.Path.GetFileNameWithoutExtension(sJFL), _sDefaultClass, ""))

            Dim sLine As String
            Dim sJobGEOM As String = ""
            Dim sLineGEOM As String = "LINESTRING("
            While True
                sLine = sr.ReadLine
                If sLine Is Nothing Then Exit While
                sTimeStamp = getCSVField(0, sLine, ",")
                dLat = getCSVFieldN(2, sLine, ",")
                dLng = getCSVFieldN(3, sLine, ",")
                dX = 0
                dY = 0
                dAlt = 0

                ' Only points strictly inside this latitude/longitude window are kept; any other
                ' line adds no node and no vertex. For example, latitude 51.5 and longitude -0.1
                ' pass, but longitude -3 or latitude 60 is dropped. A line whose fields do not
                ' parse is filtered the same way, by whatever getCSVFieldN returns.
                If dLat > 50 And dLat < 60 And dLng < 4 And dLng > -2 Then
                    myCoordSys.LatLngAlttoENZ(dLat, dLng, 50, dX, dY, dAlt)
                    ' Each vertex is followed by ", ", and the trailing separator is removed once
                    ' the loop ends.
                    sLineGEOM = sLineGEOM & dX.ToString("0.000") & " " & dY.ToString("0.000") & ", "

                    sGEOM = "POINT(" & dX.ToString("0.000") & " " & dY.ToString("0.000") & ")"
                    Dim s As String = "{_CLASS:""NODE"",_FOID:""" & lJobFOID & """,_GEOM:""" & sGEOM & """,TIMESTAMP:""" & sTimeStamp & """},"
                    sw.WriteLine(s)
                    lJobFOID = lJobFOID + 1
                End If
            End While
            ' Trim drops the trailing space and Trim(","c) the trailing comma, so
            ' "LINESTRING(1.000 2.000, 3.000 4.000, " becomes "LINESTRING(1.000 2.000, 3.000
            ' 4.000)". If no point passed the filter, the result is "LINESTRING()".
            sLineGEOM = sLineGEOM.Trim.Trim(","c) & ")"

            ' After the loop, lJobFOID is one past the last node's FOID, so the line record never
            ' shares a FOID with a node. With a start of 1000 and three nodes (1000 to 1002), the
            ' line gets 1003.
            sJobGEOM = "{" & pelritoUtils.mkJSONpair("_CLASS", sClass) & "," & pelritoUtils.mkJSONpair("_FOID", lJobFOID.ToString) & "," & pelritoUtils.mkJSONpair("_GEOM", sLineGEOM)
            sJobGEOM = sJobGEOM & "," & pelritoUtils.mkJSONpair("JOBNAME", IO.Path.GetFileNameWithoutExtension(sLOG))
            sJobGEOM = sJobGEOM & "},"
            sw.WriteLine(sJobGEOM)
            sr.Close()
            sw.Close()

            Return True
        Catch ex As Exception
            sErrorMsg = ex.Message
            If Not sr Is Nothing Then sr.Close()
            If Not sw Is Nothing Then sw.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes lines from the front of the caller's list until it finds one with a non-empty
    ''' _CLASS, and returns that line. Header lines and other unclassed lines are discarded along
    ''' the way. Returns "" once the list is empty, so each call moves the caller one transition
    ''' forward.
    ''' </summary>
    Private Function GetNextTransition(ByVal sLines As List(Of String)) As String
        While sLines.Count > 0
            Dim sl As String = sLines.First
            sLines.RemoveAt(0)
            If ExtractJSONfield("_CLASS", sl) <> "" Then
                Return sl
            End If
        End While
        Return ""
    End Function

    ''' <summary>
    ''' Copies the source JFL unchanged into the new file, then walks the $GPGGA lines of the log
    ''' and gathers their projected points into a polyline. When a point comes within 1 unit of the
    ''' current transition's point, the polyline so far is written as a Condition record, and a new
    ''' one starts at that same point. Always returns True, because it has no error handling.
    ''' </summary>
    Public Function ConvertLOGtoPolyLineStatusJFL(ByVal sLog As String, ByVal sJFL As String, ByVal sNEWJFL As String) As Boolean
        Dim iNumLines As Integer = 0

        Dim sClass As String = ""

        sClass = "Condition"

        'First get the parentJOBFOID
        Dim lFOID As Long = GenerateStartingFOID()

        Dim sr As New StreamReader(sLog)
        Dim swNEW As New StreamWriter(sNEWJFL)

        ' The copy is written before GetNextTransition begins removing lines from sJFLLines, so
        ' the copied output is complete even though the list is later consumed.
        Dim sJFLLines As List(Of String) = IO.File.ReadAllLines(sJFL).ToList
        For Each sJFLLine As String In sJFLLines
            swNEW.WriteLine(sJFLLine)
        Next

        Dim sTransition As String = GetNextTransition(sJFLLines)
        ' A piece's VALUE is the class of the transition where it started; "NA" marks the piece
        ' before the first transition.
        Dim sStatus As String = "NA"
        Dim sTransitionGeom As String = ExtractJSONfield("_GEOM", sTransition)
        Dim dPTs As New List(Of dPT3d)

        Dim sLine As String
        While True
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit While
            If sLine.StartsWith("$GPGGA") Then
                ' Fields 15, 16 and 17 are the projected X, Y and Z that
                ' ExportLogPoint appends after the 15 GPGGA-style fields, so GetDist compares
                ' projected units, not degrees.
                Dim dX As Double = getCSVFieldN(15, sLine, ",") 'X Coord
                Dim dY As Double = getCSVFieldN(16, sLine, ",") 'Y Coord
                Dim dZ As Double = getCSVFieldN(17, sLine, ",") 'Z Coord
                Dim ptTransition As New dPT3d(sTransitionGeom)
                ' The distance is measured in projected units against the transition's _GEOM
                ' point. For example, a log point at (100.4, 200.3) and a transition at (100, 200)
                ' are 0.5 apart, which closes the current piece.
                If GetDist(dX, dY, ptTransition.X, ptTransition.Y) < 1 Then
                    dPTs.Add(New dPT3d(dX, dY, dZ))
                    Dim sWKT As String = PolyLinetoWKT(dPTs, False)
                    Dim sJSON As String = "{_CLASS:""" & sClass & """,_FOID:""" & lFOID & """,_GEOM:""" & sWKT & """,VALUE:""" & sStatus & """},"
                    swNEW.WriteLine(sJSON)
                    ' The class of the transition just reached becomes the status of the next
                    ' piece. With transitions A and then B, the piece up to A is written with
                    ' VALUE NA, and the piece from A to B with VALUE A.
                    sStatus = ExtractJSONfield("_CLASS", sTransition)
                    sTransition = GetNextTransition(sJFLLines)
                    sTransitionGeom = ExtractJSONfield("_GEOM", sTransition)
                    lFOID = lFOID + 1
                    dPTs.Clear()

                    ' The closing point is added again as the first vertex of the new piece, so
                    ' consecutive pieces join without a gap.
                    dPTs.Add(New dPT3d(dX, dY, dZ))
                Else
                    dPTs.Add(New dPT3d(dX, dY, dZ))
                End If
            End If
        End While

        sr.Close()

        ' A trailing piece is written only if it has at least two points, so it forms a line. It
        ' has no VALUE pair.
        If dPTs.Count > 1 Then
            Dim sWKT As String = PolyLinetoWKT(dPTs, False)
            Dim sJSON As String = "{_CLASS:""" & sClass & """,_FOID:""" & lFOID & """,_GEOM:""" & sWKT & """},"
            swNEW.WriteLine(sJSON)
        End If

        swNEW.Close()


        Return True
    End Function

#End Region

#Region "Convert XML to JFL file"

    ''' <summary>
    ''' Parses the XML line by line, not with an XML reader, so it depends on the layout: a record
    ''' opens on a line that starts with exactly one space and "&lt;", and closes on one that starts
    ''' with " &lt;/". Child lines are indented further, so they match neither test. Inside a
    ''' record, the first non-GEOM child sets the FOID, the second and third set the two
    ''' coordinates, and any further child becomes a JSON pair. Error handling matches
    ''' ConvertLOGtoJFL: on an exception sErrorMsg is set and False is returned.
    ''' </summary>
    Public Function ConvertXMLtoJFL(ByVal sXML As String, ByVal sJFL As String, ByRef sErrorMsg As String) As Boolean
        Dim iNumLines As Integer = 0

        'First get the parentJOBFOID
        Dim lFOID As Long = GenerateStartingFOID()
        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter = Nothing

        Try
            sr = New StreamReader(sXML)
            sw = New StreamWriter(sJFL)

            sw.WriteLine(ExportHelper.mkJobHeader(IO.Path.GetFileNameWithoutExtension(sJFL), "FastMap Office", ""))

            Dim sLine As String
            Dim bGetData As Boolean = False
            Dim sMyFOID As String = ""
            Dim sMyJSON As String = ""
            Dim iField As Integer
            Dim sFieldName As String = ""
            Dim sClass As String = ""
            Dim dLat As Double = 0
            Dim dLng As Double = 0
            While True
                sLine = sr.ReadLine
                If sLine Is Nothing Then Exit While
                ' The closing test must come before the opening test, because " </" also starts
                ' with " <".
                If sLine.StartsWith(" </") Then
                    bGetData = False
                    sMyJSON = sMyJSON.Trim(","c)
                    ' The second child's value becomes the first POINT coordinate and the third
                    ' child's value the second, each formatted to three decimals.
                    Dim sWKT As String = "POINT(" & dLat.ToString("0.000") & " " & dLng.ToString("0.000") & ")"

                    Dim sStyle As String = ExportHelper.FindAppropiateStyle(sClass, "NA")
                    Dim s As String = "{_CLASS:""" & sClass & """,_FOID:""" & sMyFOID & """,_GEOM:""" & sWKT & """," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "," & sMyJSON & "},"
                    sw.WriteLine(s)
                    ' The counter advances for every record, even when the first child has
                    ' replaced sMyFOID, so FOIDs from the counter never repeat.
                    lFOID = lFOID + 1
                ElseIf sLine.StartsWith(" <") Then '<FID>0018</FID>
                    bGetData = True
                    sMyFOID = lFOID.ToString
                    sMyJSON = ""
                    dLat = 0
                    dLng = 0
                    iField = 0
                    sMyJSON = ""
                    ' Turning ">" into "<" lets a single delimiter split the tag.
                    ' "<FID>0018</FID>" becomes "<FID<0018</FID<", where field 1 is "FID" and
                    ' field 2 is "0018". For an opening line such as "<Tree>", field 1 gives the
                    ' class "Tree".
                    sLine = sLine.Trim.Replace(">", "<")
                    sClass = getCSVField(1, sLine, "<")
                ElseIf bGetData Then
                    sLine = sLine.Trim.Replace(">", "<")
                    If sLine.StartsWith("<GEOM") Then
                    Else
                        If iField = 0 Then
                            sMyFOID = getCSVField(2, sLine, "<")
                        End If
                        If iField = 1 Then
                            dLat = ToDouble(getCSVField(2, sLine, "<"))
                        End If
                        If iField = 2 Then
                            dLng = ToDouble(getCSVField(2, sLine, "<"))
                        End If
                        If iField > 2 Then
                            sMyJSON = sMyJSON & ExportHelper.mkJSONpair(getCSVField(1, sLine, "<"), getCSVField(2, sLine, "<")) & ","
                        End If

                        iField = iField + 1
                    End If
                End If
            End While

            sr.Close()
            sw.Close()

            Return True
        Catch ex As Exception
            sErrorMsg = ex.Message
            If Not sr Is Nothing Then sr.Close()
            If Not sw Is Nothing Then sw.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one GPGGA-style line: the time, the unsigned latitude with N or S, the unsigned
    ''' longitude with E or W, and a fixed set of filler fields. Projected X, Y and Z are then
    ''' appended, so they land at fields 15, 16 and 17, which are the positions
    ''' ConvertLOGtoPolyLineStatusJFL reads. The coordinates stay as the decimal text from the
    ''' source.
    ''' </summary>
    Private Sub ExportLogPoint(ByVal sw As StreamWriter, ByRef myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter, ByVal slat As String, ByVal slon As String, ByVal stime As String)
        Dim dX As Double, dY As Double, dAlt As Double

        myCoordSys.LatLngAlttoENZ(ToDouble(slat), ToDouble(slon), 50.0, dX, dY, dAlt)
        ' Keeps only the text after "T" and removes "Z" and the colons, so "…T12:34:56Z" becomes
        ' "123456".
        stime = getCSVField(1, stime, "T").Replace("Z", "").Replace(":", "")

        Dim sNS As String = "N"
        Dim sWE As String = "E"
        ' The sign becomes the hemisphere letter, and Replace removes every "-", so "-1.25" is
        ' written as "1.25" with "W".
        If slat.StartsWith("-") Then sNS = "S" : slat = slat.Replace("-", "")
        If slon.StartsWith("-") Then sWE = "W" : slon = slon.Replace("-", "")

        Dim sLogPt As String = "$GPGGA,"
        sLogPt = sLogPt & stime & "," & slat & "," & sNS & "," & slon & "," & sWE
        sLogPt = sLogPt & ",1,99,5.5,50,M,56.05,M,,*7E"

        sLogPt = sLogPt & "," & dX.ToString("0.000") & "," & dY.ToString("0.000") & "," & dAlt.ToString("0.000")
        sw.WriteLine(sLogPt)
    End Sub

    ''' <summary>
    ''' Streams the GPX file with XmlTextReader and tracks two flags: whether the reader is inside a
    ''' trkpt element and whether it is inside a time element. A trkpt's lat and lon attributes and
    ''' the text of its time element are captured. At each closing trkpt, one line is written
    ''' through ExportLogPoint. If a trkpt has no time child, it is written with an empty time.
    ''' </summary>
    Public Sub GPXtoLOG(ByVal sGPX As String, ByVal sLOG As String)
        'http://www.topografix.com/gpx/1/1

        Dim gpxReader As XmlTextReader
        gpxReader = New XmlTextReader(sGPX)
        ' With no resolver, the reader does not fetch external DTDs or entities that the file
        ' refers to.
        gpxReader.XmlResolver = Nothing
        Dim sw As New StreamWriter(sLOG)

        Dim bTrackptNode As Boolean = False
        Dim bTimeNode As Boolean = False
        Dim sLat As String = ""
        Dim sLon As String = ""
        Dim sTime As String = ""


        Dim sCoordSysFile As String = GetConfigSetting("GPSCOORDSYS")
        sCoordSysFile = GetMyDaldarixFolder() & "\Resources\" & sCoordSysFile & ".DAT"
        Dim myCoordSys As New pelritoDesktopCoordSys.DesktopCoordSysConverter(sCoordSysFile)
        If myCoordSys Is Nothing Then
            ShowError("Coord Sys Failed")
        Else
            While gpxReader.Read()
                Select Case gpxReader.NodeType
                    Case XmlNodeType.Element
                        ' Values are reset at each trkpt start, so a point never takes the
                        ' previous point's lat, lon or time.
                        If gpxReader.Name = "trkpt" Then
                            bTrackptNode = True
                            sLat = ""
                            sLon = ""
                            sTime = ""
                        End If

                        If gpxReader.Name = "time" Then
                            bTimeNode = True
                        End If

                        ' Loop over the attributes.
                        If gpxReader.HasAttributes Then
                            ' MoveToNextAttribute moves the reader onto the attributes, so after
                            ' this Name means an attribute name. This is why the element-name
                            ' checks above must run first.
                            While gpxReader.MoveToNextAttribute()
                                If bTrackptNode And gpxReader.Name = "lat" Then
                                    sLat = gpxReader.Value
                                End If
                                If bTrackptNode And gpxReader.Name = "lon" Then
                                    sLon = gpxReader.Value
                                End If
                            End While
                        End If
                    Case XmlNodeType.Text
                        If bTimeNode Then
                            sTime = gpxReader.Value
                        End If
                    Case XmlNodeType.EndElement
                        If gpxReader.Name = "time" Then
                            bTimeNode = False
                        End If
                        If gpxReader.Name = "trkpt" Then
                            'Write lat,long,time to LOG file

                            ExportLogPoint(sw, myCoordSys, sLat, sLon, sTime)
                            bTrackptNode = False
                        End If
                End Select
            End While
            ' The writer and reader are closed only in the branch that processed the file.
            sw.Close()
            gpxReader.Close()
        End If
    End Sub

#End Region

#Region "Split JFL Transitions into segments"

    ''' <summary>
    ''' Cuts a polyline into pieces of dNewSegmentLength, and the last piece takes the remainder.
    ''' Planned pieces equal the total length divided by the target length, rounded down, with a
    ''' minimum of 1; only that many minus one cuts are made. For example, length 250 with target
    ''' 100 plans 2 pieces: 100, then 150. Length 90 plans 1 piece, which keeps the whole line. dPTs
    ''' must hold at least one point.
    ''' </summary>
    Private Function SplitIntoSegments(ByVal dPTs As List(Of dPT3d), ByVal sSegmentGEOMs As List(Of String), ByVal dNewSegmentLength As Double) As Integer

        'Take the P1 to Pn series of points, 
        'We need to break it up into maximum segments of ~ segmentlength length.

        'First pass - calculate total length of the polyline.
        'Second pass - determine number of segments
        'Third pass - split into segments

        Dim j As Integer
        Dim dTotalLength As Double = 0
        Dim iNumSegments As Integer
        Dim dThisLength As Double
        Dim dTotalThisSegmentLength As Double = 0
        Dim dPT1 As dPT3d
        Dim sSegment As List(Of dPT3d)

        'First pass - calculate total length of the polyline.
        For j = 0 To dPTs.Count - 2
            dThisLength = GetDist(dPTs(j).X, dPTs(j).Y, dPTs(j + 1).X, dPTs(j + 1).Y)
            dTotalLength = dTotalLength + dThisLength
        Next

        'Second pass - determine number of segments
        iNumSegments = Int(dTotalLength / dNewSegmentLength)
        ' A line shorter than the target still produces one piece instead of zero.
        If iNumSegments = 0 Then iNumSegments = 1


        'Third pass - split into segments
        dThisLength = 0
        dTotalThisSegmentLength = 0
        sSegment = New List(Of dPT3d)
        sSegment.Add(dPTs(0))
        Dim iSegmentsDone As Integer = 0
        j = 0
        dPT1 = New dPT3d(dPTs.First)
        While j < dPTs.Count - 1
            dThisLength = GetDist(dPT1.X, dPT1.Y, dPTs(j + 1).X, dPTs(j + 1).Y)
            ' Once the planned number of cuts has been made, iSegmentsDone equals iNumSegments -
            ' 1, and every remaining vertex goes into the final piece whatever its length.
            If dTotalThisSegmentLength + dThisLength < dNewSegmentLength Or iSegmentsDone = iNumSegments - 1 Then
                sSegment.Add(dPTs(j + 1))
                dTotalThisSegmentLength = dTotalThisSegmentLength + dThisLength
                j = j + 1
                dPT1 = dPTs(j)
            Else
                ' Places the cut point on the current edge at the distance still needed to reach
                ' the target length. j is not advanced, so the rest of the same edge is measured
                ' again from the cut point, and one long edge can be cut more than once.
                Dim dBrg As Double = GetBearing(dPT1.X, dPT1.Y, dPTs(j + 1).X, dPTs(j + 1).Y)
                Dim dDist As Double = dNewSegmentLength - dTotalThisSegmentLength

                Dim dPT3 As New dPT3d(0, 0, 0)
                BrgDistCalc2D(dPT1.X, dPT1.Y, dBrg, dDist, dPT3.X, dPT3.Y)
                sSegment.Add(dPT3)

                Dim sGEOM As String = PolyLinetoWKT(sSegment, False)
                sSegmentGEOMs.Add(sGEOM)

                sSegment.Clear()
                ' The cut point also starts the next piece, so adjacent pieces share an endpoint.
                sSegment.Add(dPT3)

                dTotalThisSegmentLength = 0
                dPT1 = dPT3
                iSegmentsDone = iSegmentsDone + 1
            End If
        End While
        Dim sFinalGEOM As String = PolyLinetoWKT(sSegment, False)
        sSegmentGEOMs.Add(sFinalGEOM)

        ' Returns the planned count; the caller receives the geometries through sSegmentGEOMs.
        Return iNumSegments
    End Function

    ''' <summary>
    ''' Writes only records that have a _CLASS and a LINESTRING geometry; the header and all other
    ''' lines are left out of the output. Each piece is a copy of the original line with _GEOM
    ''' replaced and a three-digit suffix added to the FOID, so FOID "1234" becomes "1234-001",
    ''' "1234-002", and so on.
    ''' </summary>
    Public Sub ConvertJFLtoSegments(ByVal sJFL As String, ByVal sSegmentJFL As String, ByVal dNewSegmentLength As Double)
        Dim sr As New StreamReader(sJFL)
        Dim sw As New StreamWriter(sSegmentJFL)

        Dim sLine As String
        Dim sClass As String
        Dim sFOID As String
        Dim sJFLLine As String
        Dim sGEOM As String
        Dim dPTs As List(Of dPT3d)
        While True
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit While
            sClass = ExtractJSONfield("_CLASS", sLine)
            sFOID = ExtractJSONfield("_FOID", sLine)
            sGEOM = ExtractJSONfield("_GEOM", sLine)

            If sClass <> "" And sGEOM.StartsWith("LINESTRING") Then
                'Split into segments
                'Break up into several "Transitions"
                dPTs = New List(Of dPT3d)
                WKTtoPTS(sGEOM, dPTs)

                Dim sSegmentGEOMs As New List(Of String)
                Dim iSegments As Integer = SplitIntoSegments(dPTs, sSegmentGEOMs, dNewSegmentLength)
                Dim i As Integer = 0
                For Each s As String In sSegmentGEOMs
                    Dim sSegmentFOID As String = sFOID & "-" & (i + 1).ToString("000")
                    sJFLLine = ReplaceJSONfield("_GEOM", s, sLine)
                    sJFLLine = ReplaceJSONfield("_FOID", sSegmentFOID, sJFLLine)
                    sw.WriteLine(sJFLLine)
                    i = i + 1
                Next

            End If
        End While
        sw.Close()
        sr.Close()


    End Sub
#End Region

    ''' <summary>
    ''' Appends each classed line with a non-empty value of sField to a file in sFolder named after
    ''' that value. A new file first gets the most recent header line, which is an unclassed line
    ''' with a "name" field. sField can take the form "sub\field", which adds subfolders named by
    ''' the sub field's value, and "field-other", which appends the other field's value to the file
    ''' name. For example, "Region\Town-_GEOM" gives files like Region value\Town value-POINT.JFL.
    ''' </summary>
    Public Sub SplitJFLOnField(ByVal sJFL As String, ByVal sFolder As String, ByVal sField As String)
        'Create the folder - but don't care if it already exists
        Dim sr As New StreamReader(sJFL)
        Directory.CreateDirectory(sFolder)
        Dim sHEADER As String = ""
        Dim sClass As String = ""
        Dim sAppendField As String = ""
        Dim sGEOM As String = ""
        Dim bSubFolder As Boolean = False
        Dim sSubFolderField As String = ""

        If sField.Contains("\") Then
            sSubFolderField = getCSVField(0, sField, "\")
            sField = getCSVField(1, sField, "\")
            bSubFolder = True
        End If

        If sField.Contains("-") Then
            sGEOM = getCSVField(1, sField, "-")
            sField = getCSVField(0, sField, "-")
        End If

        ' A SiteName split always uses subfolder mode.
        If sField = "SiteName" Then bSubFolder = True
        Dim sHEADER_Old As String = ""
        While True
            Dim sLine As String = sr.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sThisClass As String = ExtractJSONfield("_CLASS", sLine)
            If sThisClass = "" Then
                If ExtractJSONfield("name", sLine) <> "" Then
                    sHEADER_Old = sLine 'This is the JOB's header record from the JFL file.
                End If
            End If

            Dim sValue As String = ExtractJSONfield(sField, sLine)

            If sField = "RouteID" And sValue <> "" Then
                sValue = Left(sValue, 3)
                sAppendField = "-" & ExtractJSONfield("OBJECTID", sLine)
                sHEADER = "Representa"
                sClass = "CM"
            End If

            If sGEOM <> "" Then
                Dim sAppend As String = ExtractJSONfield(sGEOM, sLine)
                ' For _GEOM, only the geometry type is kept: "POINT(1 2)" gives "POINT".
                If sGEOM = "_GEOM" Then sAppend = getCSVField(0, sAppend, "(")
                sAppendField = "-" & sAppend
            End If

            If sField = "_GEOM" Then
                sValue = getCSVField(0, sValue, "(")
            End If

            If sThisClass <> "" And sValue <> "" Then
                ' When sHEADER is empty, no filter applies; otherwise the line is saved only if
                ' that field equals sClass.
                If sHEADER = "" Or ExtractJSONfield(sHEADER, sLine) = sClass Then 'Save the line to a file
                    ' The file name keeps only the text before a dash or a comma, so "Alpha -
                    ' Beta" gives "Alpha".
                    If sValue.Contains(" - ") Then sValue = getCSVField(0, sValue, "-").Trim
                    If sValue.Contains(",") Then sValue = getCSVField(0, sValue, ",").Trim
                    Dim sJFLFileName As String = sValue & sAppendField 'This is the job name
                    Dim sThisFileName As String = sFolder & "\" & sJFLFileName & ".JFL"

                    If bSubFolder Then
                        Dim sThisSubFolder As String = ExtractJSONfield(sSubFolderField, sLine)
                        If Not IsInsideFolder(sFolder, sFolder & "\" & sThisSubFolder) Then Continue While
                        Directory.CreateDirectory(sFolder & "\" & sThisSubFolder)
                        sThisFileName = sFolder & "\" & sThisSubFolder & "\" & sJFLFileName & ".JFL"
                    End If

                    If Not IsInsideFolder(sFolder, sThisFileName) Then Continue While

                    Dim bJobHeader As Boolean = True
                    ' An existing file only gets more lines appended, so files left from an
                    ' earlier run keep their content and are not given a second header.
                    If IO.File.Exists(sThisFileName) Then
                        bJobHeader = False
                    End If

                    ' The file is opened and closed for each line, so lines with the same value
                    ' from different parts of the input go into the same file.
                    Dim sw As New StreamWriter(sThisFileName, True)
                    If bJobHeader Then
                        'Replace the file name in the opening header, with this one.
                        Dim sNewHEADER As String = sHEADER_Old.Replace("<JOBNAME>", sJFLFileName)
                        sNewHEADER = sNewHEADER.Replace("Drag", sJFLFileName)
                        sw.WriteLine(sNewHEADER)
                    End If

                    sw.WriteLine(sLine)
                    sw.Close()
                End If
            End If
        End While
        sr.Close()

    End Sub

    Private Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        ' Both paths are made absolute, and the base gets exactly one trailing separator. Without
        ' it, "C:\out" would also match "C:\output\x". The comparison ignores case.
        Dim sFullBase As String = Path.GetFullPath(sBase).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim sFullPath As String = Path.GetFullPath(sPath)
        Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Keeps only the characters that compare between "A" and "Z", so "North West Survey" gives
    ''' "NWS".
    ''' </summary>
    Private Function JustCaps(ByVal sFullName As String) As String
        Dim sCaps As String = ""
        Dim j As Integer = sFullName.Length
        For i = 0 To j - 1
            Dim sLetter As String = sFullName.Substring(i, 1)
            If sLetter >= "A" And sLetter <= "Z" Then
                sCaps = sCaps & sLetter
            End If
        Next
        Return sCaps
    End Function

#Region "MX7 to JSON"
    ''' <summary>
    ''' Turns one delimited MX7 row into a JFL record by matching each value to the header name at
    ''' the same position. Special columns set the FOID and DateStamp, the coordinates and the
    ''' panorama batch and number; every other named column is copied as a pair. The geometry comes
    ''' from the projected X/Y, or from latitude/longitude when both projected values are 0. Records
    ''' whose geometry text is exactly POINT(0 0) are counted in _iNullCoordPointsEncountered.
    ''' </summary>
    Private Function ConvertSingleLineMX7toJSON(sHeader() As String, ByVal sPanoBatch As String, ByVal iPanoNum As Long, ByVal sVehicleConfig As String, ByVal sCSV As String, ByVal sDelimiter As String)
        Dim bCSVLineHasQuots As Boolean = False
        Dim sFOID As String = ""
        Dim sWKT As String = "POINT(0 0)"
        Dim sClass As String = _sDefaultClass
        Dim dLat As Double, dLng As Double, dAlt As Double
        Dim sJSON As String = ""
        Dim dDateStart As DateTime = New DateTime(1980, 1, 6, 0, 0, 0)
        Dim sThisPanoBatch As String = ""
        Dim sPanoBatchFromInstrCenterFile As String = ""


        sCSV = ReplaceExtendedChars(sCSV)
        If ContainsUnicodeCharacter(sCSV) Then ShowError("Problem CSV Line:" & sCSV)


        If _sFoidCompanyPrefix <> "" Then
            sPanoBatchFromInstrCenterFile = JustCaps(_sFoidCompanyPrefix)
        End If

        'Need to handle this - if any fields contain a "," character then the field is enclosed in quotes ....
        '"LineString(21.5 12.145, .....)","453"
        If sCSV.Contains("""") Then
            sCSV = RemoveQuotes(sCSV)
            bCSVLineHasQuots = True
        End If
        Dim sFields() As String = sCSV.Split(sDelimiter)

        Dim dMX7X As Double = 0
        Dim dMX7Y As Double = 0
        Dim dMX7Z As Double = 0

        Dim iTotFields = sHeader.Count - 1
        For iField As Integer = 0 To iTotFields
            Dim sAttrib = sHeader(iField)
            Dim sValue = ""
            ' The header drives the loop: fields missing at the end of a row count as empty, and
            ' row fields beyond the header are ignored.
            If iField < sFields.Length Then sValue = sFields(iField)
            If sAttrib = "" Then
                Continue For
            End If
            ' Removing "[deg]" lets "latitude[deg]" match "latitude".
            sAttrib = sAttrib.Replace("[deg]", "")

            If sAttrib = "gps_seconds[s]" Then
                sFOID = sValue
                ' The capitals of the prefix go in front of the seconds value, so prefix "North
                ' West Survey" with value 123.4 gives FOID "NWS-123.4".
                If sPanoBatchFromInstrCenterFile <> "" Then sFOID = sPanoBatchFromInstrCenterFile & "-" & sFOID
                Dim sDateStamp_dt As String = ""
                Try
                    ' The seconds value, minus 17, is added to a fixed starting DateTime. If the
                    ' value cannot be used, DateStamp is still written, but as an empty value.
                    Dim dt As DateTime = dDateStart.AddSeconds(ToDouble(sValue) - 17)
                    sDateStamp_dt = StandardDate(dt, True)
                Catch 'DO NOTHING WHEN THIS FAILS!   You'll get it on the next record!
                End Try
                sJSON = sJSON & pelritoUtils.mkJSONpair("DateStamp", sDateStamp_dt) & ","

            ElseIf sAttrib = "latitude" Then
                dLat = ToDouble(sValue)
            ElseIf sAttrib = "longitude" Then
                dLng = ToDouble(sValue)
            ElseIf sAttrib = "altitude_ellipsoidal[m]" Then
                dAlt = ToDouble(sValue)
            ElseIf sAttrib = "projectedX[m]" Then
                dMX7X = ToDouble(sValue)
            ElseIf sAttrib = "projectedY[m]" Then
                dMX7Y = ToDouble(sValue)
            ElseIf sAttrib = "projectedZ[m]" Then
                dMX7Z = ToDouble(sValue)
            Else
                If sAttrib = "panorama_file_name" Or sAttrib = "file_name" Then
                    Dim sPanoFileName As String = sValue
                    ' "?0" must be replaced before the general "?", or it would become "-0"
                    ' instead of "_0".
                    sPanoFileName = sPanoFileName.Replace("?0", "_0")
                    sPanoFileName = sPanoFileName.Replace("?", "-")
                    ' A value with a ":" in it is treated as a full path and reduced to the file
                    ' name without its extension.
                    If sPanoFileName.Contains(":") Then sPanoFileName = IO.Path.GetFileNameWithoutExtension(sPanoFileName)
                    ' The batch is the two underscore-separated parts in front, and the number is
                    ' the third part. For example, "abc_def_12_x" gives "batch/abc_def" and 12.
                    sThisPanoBatch = sPanoBatch & "/" & getCSVField(0, sPanoFileName, "_") & "_" & getCSVField(1, sPanoFileName, "_")
                    iPanoNum = getCSVFieldI(2, sPanoFileName, "_")
                    If sPanoFileName.Contains("_Lane") Then 'f1_y2015_Lane_m1_front_125210_081649_000087.mx7.zip
                        ' The number is the last part, before its extension: 87 here.
                        iPanoNum = ToInt(getCSVField(0, getCSVField(7, sPanoFileName, "_"), "."))
                        ' For Lane names, the batch keeps underscore fields 0, 1 and 2, then the
                        ' literal "XXXXXX", then field 4, so the fields that change between frames
                        ' are dropped.
                        sThisPanoBatch = sPanoBatch & "/" & getCSVField(0, sPanoFileName, "_") & "_" & getCSVField(1, sPanoFileName, "_") & "_" & getCSVField(2, sPanoFileName, "_") & "_XXXXXX_" & getCSVField(4, sPanoFileName, "_")
                        sJSON = sJSON & pelritoUtils.mkJSONpair("RawImage", sPanoFileName) & ","
                    End If

                Else
                    sJSON = sJSON & pelritoUtils.mkJSONpair(sAttrib, sValue) & ","
                End If
            End If
        Next

        sJSON = sJSON & pelritoUtils.mkJSONpair("Alt", dAlt.ToString("0.000")) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("VehConf", sVehicleConfig) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoNum", iPanoNum.ToString) & ","
        sJSON = sJSON & pelritoUtils.mkJSONpair("PanoBatch", sThisPanoBatch) & ","
        ' Only for classes with this prefix are Project, Road, Section and Direction taken from
        ' "/" positions 0, 2, 3 and 4 of the batch path.
        If sClass.StartsWith("Telberio") Then
            sJSON = sJSON & pelritoUtils.mkJSONpair("Project", getCSVField(0, sThisPanoBatch, "/")) & ","
            sJSON = sJSON & pelritoUtils.mkJSONpair("Road", getCSVField(2, sThisPanoBatch, "/")) & ","
            sJSON = sJSON & pelritoUtils.mkJSONpair("Section", getCSVField(3, sThisPanoBatch, "/")) & ","
            sJSON = sJSON & pelritoUtils.mkJSONpair("Direction", getCSVField(4, sThisPanoBatch, "/")) & ","
        End If

        If dMX7X = 0 And dMX7Y = 0 Then  'Then calculate X,Y using lat, long
            Dim dPT1 As dPT3d = quickLatLngtoEN(New dPT3d(dLng, dLat, dAlt))
            sWKT = dPT1.asWKT()
            dMX7Z = dPT1.Z
            ' If the converted values are both under 360 in magnitude, the point is written with
            ' seven decimals instead of the default asWKT output.
            If Abs(dPT1.X) < 360 And Abs(dPT1.Y) < 360 Then sWKT = dPT1.asWKT7dp()
        Else
            Dim dPoint As New dPT3d(dMX7X, dMX7Y, dMX7Z)
            sWKT = dPoint.asWKT()
        End If

        sJSON = sJSON & pelritoUtils.mkJSONpair("Z", dMX7Z.ToString("0.000")) & ","
        ' Removes the comma left after the last pair; the fixed pairs above mean the string is
        ' never empty here.
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)
        Dim sStyle As String = ExportHelper.FindAppropiateStyle(sClass, "NA")
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sWKT) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "," & sJSON & "},"
        If sWKT = "POINT(0 0)" Then
            _iNullCoordPointsEncountered += 1
        End If
        Return sJSON

    End Function
#End Region


End Class
