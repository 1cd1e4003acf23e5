Imports pelritoMaths

' Jobs 7-18: DXF, paper space, LOG/XML/GPX, segments, split, MX7/MX8, iStar, lat/long, MX .INP.
Public Class CadGpsCameraTests

    ' A DXF whose ENTITIES section holds the given entities, each written as "code|value|...".
    Private Shared Function Dxf(ParamArray ents As String()) As String()
        ' Joins the entity strings with "|" inside the ENTITIES section markers, then splits on
        ' "|" so every group code and every value becomes its own line, as DXF expects. For
        ' example, Dxf("0|POINT") gives ten lines: 0, SECTION, 2, ENTITIES, 0, POINT, 0, ENDSEC,
        ' 0, EOF. No value passed in may contain "|", or it would be split too.
        Return ("0|SECTION|2|ENTITIES|" & String.Join("|", ents) & "|0|ENDSEC|0|EOF").Split("|"c)
    End Function

    ' The grid point of the ITM converter: the expected value of the lat/long jobs.
    Private Shared Function Itm(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double) As dPT3d
        Dim pt As New dPT3d
        ' The converter is built from the Integrated ITM.DAT file under the Daldarix folder.
        ' LatLngAlttoENZ fills pt.X, pt.Y and pt.Z in place. The expected grid values therefore
        ' come from the converter's own output rather than from fixed numbers.
        Call New pelritoDesktopCoordSys.DesktopCoordSysConverter(pelritoUtils.GetMyDaldarixFolder() & "\Resources\Integrated ITM.DAT").LatLngAlttoENZ(dLat, dLng, dAlt, pt.X, pt.Y, pt.Z)
        Return pt
    End Function

    Private Shared Function F3(ByVal pt As dPT3d, ByVal sSep As String) As String
        ' Formats only X and Y to three decimals and leaves Z out. For example, a point (1.5, 2,
        ' 3) with separator " " gives "1.500 2.000".
        Return pt.X.ToString("0.000") & sSep & pt.Y.ToString("0.000")
    End Function

    Private Shared Function LineOf(ByVal lines As String(), ByVal sClass As String) As String
        ' The closing quote is part of the match, so "Manholes" does not match "Manholes_Circle".
        ' Single throws unless exactly one line carries the class, so each class a test looks up
        ' must appear once in the output.
        Return lines.Single(Function(s) s.Contains("_CLASS:""" & sClass & """"))
    End Function

    <Fact>
    Public Sub DxfToJflConvertsEveryEntityType()
        Dim sDir As String = NewFolder()
        Dim sDxf As String = WriteInput(sDir, "site.dxf", Dxf(
            "0|POINT|8|2D_Trees|10|500000.5|20|700000.25|30|0",
            "0|INSERT|8|Signs|2|BLK|10|500100|20|700100|30|5",
            "0|CIRCLE|8|Manholes|10|500200|20|700200|30|0|40|2",
            "0|ARC|8|Kerb|10|500300|20|700300|40|10|50|0|51|90",
            "0|LWPOLYLINE|8|Building|90|3|70|1|38|7|10|500400|20|700400|10|500410|20|700400|10|500410|20|700410",
            "0|POLYLINE|8|Field|66|1|70|1|0|VERTEX|10|500500|20|700500|0|VERTEX|10|500510|20|700500|0|VERTEX|10|500510|20|700510|0|SEQEND",
            "0|SPLINE|8|Z-Road|70|0|11|500600|21|700600|31|0|11|500610|21|700605|31|0",
            "0|LINE|8|Hedge|10|500700|20|700700|30|0|11|500720|21|700700|31|0",
            "0|TEXT|8|2D_Notes|10|500800|20|700800|30|0|40|2.5|1|Hello|50|45",
            "0|POINT|8|Sheet|10|10|20|20|30|0"))
        Dim sJfl As String = Path.Combine(sDir, "site.jfl")
        ' "ann" is passed as the user argument. The call must return True before the output file
        ' is read.
        Assert.True(New JFLtoASCII().ConvertDXFtoJFL(sDxf, sJfl, "ann"))
        Dim lines As String() = File.ReadAllLines(sJfl)
        Assert.Equal(10, lines.Length) ' the paper-space point on "Sheet" is dropped
        ' Skips the header and drops the first four characters of each _FOID, parsing the rest as
        ' a number. Each converted record must therefore carry a four-character prefix before a
        ' numeric id.
        Dim foids = lines.Skip(1).Select(Function(s) CLng(pelritoUtils.ExtractJSONfield("_FOID", s).Substring(4))).ToList
        ' The nine entity ids must run consecutively from the first. If foids(0) is N, the list
        ' must be N, N+1, …, N+8.
        Assert.Equal(Enumerable.Range(0, 9).Select(Function(i) foids(0) + i), foids)
        Assert.Contains("_GEOM:""POINT(500000.5 700000.25)"",_STYLE:""Blue,3""}", LineOf(lines, "2D_Trees"))
        Assert.Contains("_GEOM:""POINT(500100 700100 5)""", LineOf(lines, "Signs"))
        Dim sCircle As String = LineOf(lines, "Manholes_Circle")
        ' The circle has radius 2 about (500200, 700200) and starts at the top, (500200, 700202).
        ' The second vertex is 36° round: 2·sin36° ≈ 1.1756 and 2·cos36° ≈ 1.6180. That gives ten
        ' chords, so there are eleven vertices: two fixed, eight matched, and the closing repeat
        ' of the first.
        Assert.Matches("_GEOM:""LINESTRING\(500200 700202,500201.175570505 700201.618033989,([^,]+,){8}500200 700202\)"",_STYLE:""Yellow,4""", sCircle)
        ' The arc has radius 10 and runs from 0° to 90°, so it starts at (500310, 700300) and ends
        ' at (500300, 700310). The 19 vertices give 18 chords of 5° each.
        Assert.Matches("_GEOM:""LINESTRING\(500310 700300,([^,]+,){17}500300 700310\)""", LineOf(lines, "Kerb_Arc"))
        ' The group 70 flag 1 closes the LWPOLYLINE into a POLYGON that repeats its first vertex.
        ' The group 38 elevation of 7 becomes the Z of every vertex.
        Assert.Contains("_GEOM:""POLYGON(500400 700400 7,500410 700400 7,500410 700410 7,500400 700400 7)"",_STYLE:""Blue,1""", LineOf(lines, "Building"))
        ' The closed POLYLINE also repeats its first vertex, but it is expected as a LINESTRING,
        ' not a POLYGON.
        Assert.Contains("_GEOM:""LINESTRING(500500 700500,500510 700500,500510 700510,500500 700500)""", LineOf(lines, "Field"))
        ' The spline's group 11/21 points become the vertices. Their Z of 0 is not written.
        Assert.Contains("_GEOM:""LINESTRING(500600 700600,500610 700605)""", LineOf(lines, "Z-Road"))
        ' A LINE entity's class takes the suffix "_line" after its layer name.
        Assert.Contains("_GEOM:""LINESTRING(500700 700700,500720 700700)"",_STYLE:""Brown,1""", LineOf(lines, "Hedge_line"))
        ' TEXT entities go under class TEXT. The string and height come from groups 1 and 40.
        Assert.Contains("_GEOM:""POINT(500800 700800)"",_STYLE:""Gray,3"",TEXTSTR:""Hello"",TEXTHGT:""2.5"",TEXTROT:""0.0""}", LineOf(lines, "TEXT"))
    End Sub

    ' Layer/class rules (suffixes, closed-polyline rename, single CAD layer, tidied names, contours,
    ' ignored text) through SetConversionSetting or the config.
    <Theory>
    <InlineData("", "", "_CLASS:""2D_Plot"",|_CLASS:""2D_Ring"",|_CLASS:""Z-100"",|_CLASS:""2D_Tree"",|TEXTSTR:""Hi""", "CADLayer")>
    <InlineData("APPENDDXFGEOMTYPE", "", "_CLASS:""2D_Plot_Polygon"",|_CLASS:""2D_Ring_Polygon"",|_CLASS:""Z-100_Line"",|_CLASS:""2D_Tree_Point"",|TEXTSTR", "CADLayer")>
    <InlineData("SINGLECADLAYER", "", "_CLASS:""CADLayer_Line"",|CADLayer:""2D_Plot""}|CADLayer:""Z-100""}|_CLASS:""CADLayer_Point"",|_CLASS:""CADLayer_Text"",|CADLayer:""2D_Notes""}", "Contour")>
    <InlineData("APPENDDXFGEOMTYPE,SINGLECADLAYER,TIDYLAYERNAME", "", "CADLayer:""Plot_Polygon""}|CADLayer:""Ring_Polygon""}|_CLASS:""CADLayer_Contour"",|CADLayer:""Z-100_Line""}|CADLayer:""Tree_Point""}|_CLASS:""CADLayer_Text"",|CADLayer:""Notes""}", "2D_")>
    <InlineData("IGNOREDXFTEXT", "", "_CLASS:""2D_Plot"",", "TEXTSTR")>
    <InlineData("", "USESINGLECADLAYER", "CADLayer:""2D_Plot""}|TEXTSTR", "_CLASS:""2D_Plot""")>
    <InlineData("", "MASTERCONSOLESTYLE", "_CLASS:""CADLayer_Line"",|CADLayer:""2D_Plot_Polygon""}", "TEXTSTR")>
    Public Sub DxfLayerAndClassRules(ByVal sSettings As String, ByVal sConfigKey As String, ByVal sExpected As String, ByVal sAbsent As String)
        Dim sDir As String = NewFolder()
        Dim sDxf As String = WriteInput(sDir, "rules.dxf", Dxf(
            "0|LWPOLYLINE|8|2D_Plot|90|3|70|1|10|500000|20|700000|10|500010|20|700000|10|500010|20|700010",
            "0|POLYLINE|8|2D_Ring|70|1|0|VERTEX|10|500000|20|700000|0|VERTEX|10|500020|20|700000|0|VERTEX|10|500020|20|700020|0|SEQEND",
            "0|LINE|8|Z-100|10|500000|20|700000|11|500050|21|700000",
            "0|POINT|8|2D_Tree|10|500001|20|700001",
            "0|TEXT|8|2D_Notes|10|500002|20|700002|1|Hi"))
        Dim oConv As New JFLtoASCII
        ' Each comma-separated setting name is switched on with "True". An empty sSettings gives
        ' no entries because empty parts are removed.
        For Each s As String In sSettings.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            oConv.SetConversionSetting(s, "True")
        Next
        ' The old config value is read only when a key is given. The Finally block can then put it
        ' back even if the conversion throws, so later tests do not see the changed setting.
        Dim sOld As String = If(sConfigKey = "", "", pelritoUtils.GetConfigSetting(sConfigKey))
        Try
            If sConfigKey <> "" Then pelritoUtils.SetConfigSetting(sConfigKey, "1")
            Assert.True(oConv.ConvertDXFtoJFL(sDxf, Path.Combine(sDir, "rules.jfl"), "ann"))
        Finally
            If sConfigKey <> "" Then pelritoUtils.SetConfigSetting(sConfigKey, sOld)
        End Try
        Dim sOut As String = File.ReadAllText(Path.Combine(sDir, "rules.jfl"))
        ' Each "|"-separated piece must appear somewhere in the whole output file, not on any
        ' particular line.
        For Each s As String In sExpected.Split("|"c)
            Assert.Contains(s, sOut)
        Next
        ' Exactly one string per row must be absent. In the IGNOREDXFTEXT row, for example, no
        ' TEXTSTR may appear at all.
        Assert.DoesNotContain(sAbsent, sOut)
    End Sub

    <Fact>
    Public Sub RemovePaperSpaceDropsSmallCoordinatesOnlyBesideLargeOnes()
        Dim sDir As String = NewFolder()
        Dim m As String() = {"{Name:""m""},", "{_GEOM:""POINT(500000 700000)""},", "{_GEOM:""POINT(10 20)""},", "{_GEOM:""LINESTRING(5 5,500000 700000)""},", "{_GEOM:""POLYGON(500000 700000,5 5)""},"}
        ' sMixed gets the header and all four records. sSmall gets only the header and the small
        ' point (10, 20).
        Dim sMixed As String = WriteInput(sDir, "m.jfl", m), sSmall As String = WriteInput(sDir, "s.jfl", m(0), m(2))
        Dim oConv As New JFLtoASCII
        ' In the mixed file, the point at (10, 20) and the linestring starting at (5, 5) are
        ' dropped. A file holding only small coordinates comes back unchanged.
        oConv.RemovePaperSpace(sMixed)
        oConv.RemovePaperSpace(sSmall)
        Assert.Equal({m(0), m(1), m(4)}, File.ReadAllLines(sMixed)) ' only the first vertex counts
        Assert.Equal({m(0), m(2)}, File.ReadAllLines(sSmall))
    End Sub

    <Fact>
    Public Sub LogToJflWritesNodesAndTrack()
        ' Selects the same coordinate system that the Itm helper loads, so the expected grid
        ' points match what the converter writes.
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sDir As String = NewFolder()
        ' Each LOG line is read as time, an unused field, latitude and longitude.
        Dim sLog As String = WriteInput(sDir, "Track1.LOG", "120000,x,52.5,-1.5", "120001,x,48.0,-1.5", "120002,x,52.5002,-1.5002")
        Dim sJfl As String = Path.Combine(sDir, "t.jfl")
        Assert.True(New JFLtoASCII().ConvertLOGtoJFL(sLog, sJfl, ""))
        Dim lines As String() = File.ReadAllLines(sJfl)
        Assert.Equal(4, lines.Length) ' header, two nodes (48N is outside the window), track
        ' The expected points use altitude 50 even though the LOG lines carry no altitude.
        Dim p1 As dPT3d = Itm(52.5, -1.5, 50), p2 As dPT3d = Itm(52.5002, -1.5002, 50)
        Dim s1 As String = F3(p1, " "), s2 As String = F3(p2, " ")
        ' Only the first node's _FOID is read from the output. The second node and the track must
        ' follow it as lFoid+1 and lFoid+2.
        Dim lFoid As Long = CLng(pelritoUtils.ExtractJSONfield("_FOID", lines(1)))
        Assert.Equal("{_CLASS:""NODE"",_FOID:""" & lFoid & """,_GEOM:""POINT(" & s1 & ")"",TIMESTAMP:""120000""},", lines(1))
        Assert.Equal("{_CLASS:""NODE"",_FOID:""" & (lFoid + 1) & """,_GEOM:""POINT(" & s2 & ")"",TIMESTAMP:""120002""},", lines(2))
        ' The track's vertices are joined with ", ", including a space, and the class and JOBNAME
        ' come from the file name Track1.
        Assert.Equal("{_CLASS:""Track1"",_FOID:""" & (lFoid + 2) & """,_GEOM:""LINESTRING(" & s1 & ", " & s2 & ")"",JOBNAME:""Track1""},", lines(3))
    End Sub

    ' Missing input gives False (and a message from the DXF and camera jobs).
    <Theory>
    <InlineData("DXF")>
    <InlineData("LOG")>
    <InlineData("XML")>
    <InlineData("MX7")>
    <InlineData("ISTAR")>
    Public Sub MissingInputIsReported(ByVal sJob As String)
        Dim sDir As String = NewFolder()
        Dim sIn As String = Path.Combine(sDir, "none.txt"), sOut As String = Path.Combine(sDir, "o.jfl")
        Dim oConv As New JFLtoASCII
        Dim msgs As New List(Of String)
        ' Every eProgress message is collected so the Locked message can be checked below.
        AddHandler oConv.eProgress, Sub(m) msgs.Add(m)
        Dim bOk As Boolean
        Select Case sJob
            Case "DXF" : bOk = oConv.ConvertDXFtoJFL(sIn, sOut, "u")
            Case "LOG" : bOk = oConv.ConvertLOGtoJFL(sIn, sOut, "")
            Case "XML" : bOk = oConv.ConvertXMLtoJFL(sIn, sOut, "")
            Case "MX7" : bOk = oConv.ConvertMX7toJFL(sIn, sOut, "u", False)
            Case "ISTAR" : bOk = oConv.ConvertiStartoJFL(sIn, sOut, "u", False)
        End Select
        Assert.False(bOk)
        ' For DXF, MX7 and ISTAR, exactly one message must arrive and contain the input path
        ' followed by " is Locked". LOG and XML only need to return False.
        If sJob <> "LOG" And sJob <> "XML" Then Assert.Contains(sIn & " is Locked", msgs.Single, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub GpxToLogWritesOneGpggaLinePerTrackPoint()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sDir As String = NewFolder()
        ' The second track point is south and east, with no ele or time elements, which tests the
        ' hemisphere letters and an empty time field.
        Dim sGpx As String = WriteInput(sDir, "a.gpx", "<?xml version=""1.0""?>",
            "<gpx version=""1.1""><metadata><time>2015-06-01T00:00:00Z</time></metadata><trk><trkseg>",
            "<trkpt lat=""52.5"" lon=""-1.5""><ele>10</ele><time>2015-06-01T12:34:56Z</time></trkpt>",
            "<trkpt lat=""-52.5001"" lon=""1.5""></trkpt>", "</trkseg></trk></gpx>")
        Dim sLog As String = Path.Combine(sDir, "a.LOG")
        Call New JFLtoASCII().GPXtoLOG(sGpx, sLog)
        Dim p1 As dPT3d = Itm(52.5, -1.5, 50), p2 As dPT3d = Itm(-52.5001, 1.5, 50)
        ' Each line holds the time as hhmmss, the absolute latitude and longitude with N/S and E/W
        ' from their signs, and altitude 50 whatever the ele value. The grid X,Y and Z from the
        ' converter are appended after the fixed GPGGA fields.
        Assert.Equal({"$GPGGA,123456,52.5,N,1.5,W,1,99,5.5,50,M,56.05,M,,*7E," & F3(p1, ",") & "," & p1.Z.ToString("0.000"),
                      "$GPGGA,,52.5001,S,1.5,E,1,99,5.5,50,M,56.05,M,,*7E," & F3(p2, ",") & "," & p2.Z.ToString("0.000")}, File.ReadAllLines(sLog))
    End Sub

    ' The track (grid X,Y,Z after the GPGGA fields, as GPXtoLOG writes them) is cut within 1
    ' unit of each transition point, after a copy of the JFL. Each piece carries the status of the
    ' transition that starts it.
    <Fact>
    Public Sub LogToPolyLineStatusCutsTheTrackAtTransitions()
        Dim sDir As String = NewFolder()
        ' The $GPRMC line must be skipped. The five GPGGA lines give grid X 1000, Z 50 and Y =
        ' 2000 + 5·i, that is 2000, 2005, 2010, 2015 and 2020.
        Dim sLog As String = WriteInput(sDir, "g.LOG", {"$GPRMC,skipped"}.Concat(Enumerable.Range(0, 5).Select(Function(i) "$GPGGA," & i & ",52,N,1,W,1,99,5.5,50,M,56.05,M,,*7E,1000," & (2000 + 5 * i) & ",50")).ToArray)
        ' The transition at Y 2005.5 lies within 1 of the vertex at 2005, and the one at 2015 lies
        ' on a vertex, so the track is cut at those two vertices.
        Dim sJfl As String = WriteInput(sDir, "t.jfl", "{Name:""t""},", "{_CLASS:""KxGood"",_FOID:""1"",_GEOM:""POINT(1000 2005.5)""},", "{_CLASS:""KxPoor"",_FOID:""2"",_GEOM:""POINT(1000 2015)""},")
        Dim sNew As String = Path.Combine(sDir, "t2.jfl")
        Assert.True(New JFLtoASCII().ConvertLOGtoPolyLineStatusJFL(sLog, sJfl, sNew))
        Dim lines As String() = File.ReadAllLines(sNew)
        ' The first three lines must be an exact copy of the input JFL.
        Assert.Equal(File.ReadAllLines(sJfl), lines.Take(3))
        Assert.Equal(6, lines.Length)
        Dim lFoid As Long = CLng(pelritoUtils.ExtractJSONfield("_FOID", lines(3)))
        ' The piece before the first transition gets VALUE "NA". Each cut vertex ends one piece
        ' and starts the next.
        Assert.Equal("{_CLASS:""Condition"",_FOID:""" & lFoid & """,_GEOM:""LINESTRING(1000 2000 50,1000 2005 50)"",VALUE:""NA""},", lines(3))
        Assert.Equal("{_CLASS:""Condition"",_FOID:""" & (lFoid + 1) & """,_GEOM:""LINESTRING(1000 2005 50,1000 2010 50,1000 2015 50)"",VALUE:""KxGood""},", lines(4))
        ' The piece from the last transition to the end of the track is written with no VALUE
        ' field.
        Assert.Equal("{_CLASS:""Condition"",_FOID:""" & (lFoid + 2) & """,_GEOM:""LINESTRING(1000 2015 50,1000 2020 50)""},", lines(5))
    End Sub

    <Fact>
    Public Sub XmlToJflTakesFoidCoordinatesAndAttributes()
        Dim sDir As String = NewFolder()
        Dim sXml As String = WriteInput(sDir, "a.xml", "<?xml version=""1.0""?>", "<Records>", " <KxTree>", "  <FID>0018</FID>",
            "  <X>500000.1</X>", "  <Y>700000.2</Y>", "  <GEOM>POINT</GEOM>", "  <Species>Oak</Species>", "  <Height>12</Height>", " </KxTree>", "</Records>")
        Dim sJfl As String = Path.Combine(sDir, "x.jfl")
        Assert.True(New JFLtoASCII().ConvertXMLtoJFL(sXml, sJfl, ""))
        Dim lines As String() = File.ReadAllLines(sJfl)
        ' The FID keeps its leading zeros as _FOID, and X and Y are written to three decimals.
        ' FID, X, Y and GEOM are not repeated as attributes, while the other elements follow in
        ' order.
        Assert.Equal({lines(0), "{_CLASS:""KxTree"",_FOID:""0018"",_GEOM:""POINT(500000.100 700000.200)"",_STYLE:""Blue,3"",Species:""Oak"",Height:""12""},"}, lines)
    End Sub

    ' Int(total / length) segments, the last taking the rest; a long leg is cut more than once.
    <Fact>
    Public Sub JflToSegmentsCutsLinesIntoLengths()
        Dim sDir As String = NewFolder()
        Dim sJfl As String = WriteInput(sDir, "s.jfl", "{Name:""s""},", "{_CLASS:""Pt"",_FOID:""8"",_GEOM:""POINT(1 1)""},",
            "{_CLASS:""Rd"",_FOID:""7"",_GEOM:""LINESTRING(0 0,250 0)"",R:""x""},", "{_CLASS:""Rd"",_FOID:""9"",_GEOM:""LINESTRING(0 0,0 350)""},",
            "{_CLASS:""Rd"",_FOID:""10"",_GEOM:""LINESTRING(0 0,60 0,60 30)""},", "{_CLASS:""Rd"",_FOID:""11"",_GEOM:""LINESTRING(0 0,60 0,60 80,0 80)""},")
        Dim sOut As String = Path.Combine(sDir, "s2.jfl")
        ' Segment length is 100. The POINT record must not appear in the output, and attributes
        ' such as R:"x" are carried onto each piece.
        Call New JFLtoASCII().ConvertJFLtoSegments(sJfl, sOut, 100)
        Dim lines As String() = File.ReadAllLines(sOut)
        Assert.Equal("{_CLASS:""Rd"",_FOID:""7-001"",_GEOM:""LINESTRING(0 0,100 0)"",R:""x""},", lines(0))
        ' Substring(11) drops "LINESTRING(". Length 250 gives Int(2.5) = 2 pieces, 0–100 and
        ' 100–250. Length 350 gives 3 pieces, the last 200–350. Length 90 gives Int(0.9) = 0, so
        ' the line is kept whole as -001. Length 200 splits at 100 along the path: 60 on the first
        ' leg plus 40 up the second, which gives the vertex (60, 40).
        Assert.Equal({"7-001 0 0,100 0", "7-002 100 0,250 0", "9-001 0 0,0 100", "9-002 0 100,0 200", "9-003 0 200,0 350", "10-001 0 0,60 0,60 30",
                      "11-001 0 0,60 0,60 40", "11-002 60 40,60 80,0 80"}, lines.Select(Function(l) pelritoUtils.ExtractJSONfield("_FOID", l) & " " & pelritoUtils.ExtractJSONfield("_GEOM", l).Substring(11).TrimEnd(")"c)))
    End Sub

    ' "Sub\Field-Append": a folder per Region, a file per Road value and geometry type with the
    ' header renamed; values cut at " - " and ","; names leaving the folder skipped.
    <Fact>
    Public Sub SplitJflOnFieldWritesFilesPerValue()
        Dim sDir As String = NewFolder()
        Dim sJfl As String = WriteInput(sDir, "sp.jfl", "{Name:""Drag"",User:""u""},", "{_CLASS:""R"",_GEOM:""LINESTRING(0 0,1 1)"",Region:""North"",Road:""A1, B""},",
            "{_CLASS:""S"",_GEOM:""POINT(0 0)"",Region:""North"",Road:""A1""},", "{_CLASS:""S"",_GEOM:""POINT(0 0)"",Region:""North"",Road:""A1 - East""},",
            "{_CLASS:""S"",_GEOM:""POINT(0 0)"",Region:""..\Kx"",Road:""M1""},", "{_CLASS:""S"",_GEOM:""POINT(0 0)"",Region:""South"",Road:""..\..\Kx""},")
        Dim sOut As String = Path.Combine(sDir, "out")
        ' The pattern sets the folder from Region and the file name from Road plus the geometry
        ' type.
        Call New JFLtoASCII().SplitJFLOnField(sJfl, sOut, "Region\Road-_GEOM")
        Dim lines As String() = File.ReadAllLines(sJfl)
        ' The header's Name becomes the file's base name, and its other fields, such as User, are
        ' kept. "A1, B" is cut at the comma to A1.
        Assert.Equal({"{Name:""A1-LINESTRING"",User:""u""},", lines(1)}, File.ReadAllLines(Path.Combine(sOut, "North", "A1-LINESTRING.JFL")))
        ' "A1 - East" is cut at " - ", so it lands in the same A1-POINT file as the plain "A1"
        ' record.
        Assert.Equal({"{Name:""A1-POINT"",User:""u""},", lines(2), lines(3)}, File.ReadAllLines(Path.Combine(sOut, "North", "A1-POINT.JFL")))
        ' Only the input and the two North files may exist anywhere under sDir. The records whose
        ' Region or Road would climb out of the output folder produce nothing.
        Assert.Equal(3, Directory.GetFiles(sDir, "*", SearchOption.AllDirectories).Length) ' the input and these two
        Assert.False(Directory.Exists(Path.Combine(sDir, "Kx")))
    End Sub

    ' MX7 (tabs, lat/long to grid, VehConf under the name before "~") and MX8 ("T3DFrameNo", sensor
    ' X/Y, PC_/BD_ folders, a 0,0 row counted in the warning).
    <Fact>
    Public Sub Mx7AndMx8ToJflConvertCameraRows()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sOld As String = pelritoUtils.GetConfigSetting("IMPORTCSVFEATURE")
        Dim sDir As String = NewFolder()
        ' Maps session names to vehicle configs. MX7 file "Run5~b" is looked up by the part before
        ' "~", Run5, which gives VC-Blue.
        WriteInput(sDir, "SessionConfigs.txt", "Run5=VC-Blue", "Run6=VC-8")
        ' The MX7 file is tab-separated, with a blank line between header and data.
        Dim sMx7 As String = WriteInput(sDir, "Run5~b.csv", String.Join(vbTab, "gps_seconds[s]", "latitude[deg]", "longitude[deg]", "altitude_ellipsoidal[m]", "panorama_file_name", "Speed"),
            "", String.Join(vbTab, "1117000000", "53.35", "-6.26", "60", "f1_y2015_000087_x", "12"))
        Directory.CreateDirectory(Path.Combine(sDir, "PC_Run6"))
        ' The BD_Run6 folder holds a JPG whose name matches image A_B_C_12, so the MX8 record gets
        ' a BD path relative to the CSV's folder.
        WriteInput(Directory.CreateDirectory(Path.Combine(sDir, "BD_Run6")).FullName, "BD_A_B_C_12.JPG", "x")
        Dim sMx8 As String = WriteInput(sDir, "Run6.csv", "T3DFrameNo,GpsSeconds,X-Sensor,Y-Sensor,Z-Sensor,ImageName,H-Veh,P-Veh,R-Veh",
            "1,1117000000,500000.5,700000.5,55.5,A_B_C_12_panorama.jpg,90,1.5,2.5", "2,1117000001,0,0,0,A_B_7.jpg,200,0,0")
        Dim oConv As New JFLtoASCII
        Try
            ' The config value sets the _CLASS of every camera record. It is restored in Finally.
            pelritoUtils.SetConfigSetting("IMPORTCSVFEATURE", "KxCam")
            ' User "bob,5" is split into User "bob" and JobDesc "5". The output goes into a
            ' subfolder "o", and Name comes from the file name mx7.
            Assert.True(oConv.ConvertMX7toJFL(sMx7, Path.Combine(sDir, "o", "mx7.jfl"), "bob,5", False))
            Assert.True(oConv.ConvertMX7toJFL(sMx8, Path.Combine(sDir, "mx8.jfl"), "bob", False))
        Finally
            pelritoUtils.SetConfigSetting("IMPORTCSVFEATURE", sOld)
        End Try
        Dim lines As String() = File.ReadAllLines(Path.Combine(sDir, "o", "mx7.jfl"))
        Assert.StartsWith("{Name:""mx7"",JobDesc:""5"",User:""bob"",", lines(0))
        Dim pt As dPT3d = Itm(53.35, -6.26, 60)
        ' "f1_y2015_000087_x" gives PanoNum 87 from its numeric part with leading zeros dropped,
        ' and PanoBatch "Run5/f1_y2015" from the session name plus the leading parts.
        Assert.Equal({lines(0), "{_CLASS:""KxCam"",_FOID:""1117000000"",_GEOM:""" & pt.asWKT & """,_STYLE:""Blue,3"",DateStamp:""30/05/2015 05:46:23"",Speed:""12"",Alt:""60.000"",VehConf:""VC-Blue"",PanoNum:""87"",PanoBatch:""Run5/f1_y2015"",Z:""" & pt.Z.ToString("0.000") & """},"}, lines)
        lines = File.ReadAllLines(Path.Combine(sDir, "mx8.jfl"))
        Assert.Equal("{_CLASS:""KxCam"",_FOID:""1117000000"",_GEOM:""POINT(500000.5 700000.5)"",_STYLE:""Blue,3"",T3DFrameNo:""1"",DateStamp:""30/05/2015 05:46:23"",GpsSeconds:""1117000000"",X-Sensor:""500000.5"",Y-Sensor:""700000.5"",Z-Sensor:""55.5"",ImageName:""A_B_C_12_panorama.jpg"",heading:""270.000"",pitch:""1.5"",roll:""2.5"",Z:""55.500"",VehConf:""VC-8"",PanoNum:""12"",PanoBatch:""Run6/A_B_C"",pointcloud:""MX8"",BD:""BD_Run6\BD_A_B_C_12.JPG""},", lines(1))
        ' The row at 0,0 is still written, with PanoNum 7 from "A_B_7.jpg" and no BD field.
        Assert.Matches("_GEOM:""POINT\(0 0\)"",.*,heading:""20.000"",.*,PanoNum:""7"",PanoBatch:""Run6/A_B"",pointcloud:""MX8""}", lines(2))
        ' The warning counts the single 0,0 row.
        Assert.Equal("1 null coorindate records imported", oConv.GetAnyConversionWarning())
        ' A Lane name takes its number from the last part; an MX8 file without ImageName (the old
        ' "ImageNmae") converts beside a BD_ folder.
        Dim sLane As String = WriteInput(sDir, "Run5~c.csv", "panorama_file_name", "f1_y2015_Lane_m1_front_125210_081649_000087.mx7.zip")
        Assert.True(oConv.ConvertMX7toJFL(sLane, Path.Combine(sDir, "lane.jfl"), "bob", False))
        ' For a Lane name, the part after "Lane" is replaced by XXXXXX in the batch and the
        ' trailing number parts are dropped, while PanoNum is 87 from the last part. With no
        ' coordinate columns, Alt is 0.000.
        Assert.Contains("RawImage:""f1_y2015_Lane_m1_front_125210_081649_000087.mx7.zip"",Alt:""0.000"",VehConf:""VC-Blue"",PanoNum:""87"",PanoBatch:""Run5/f1_y2015_Lane_XXXXXX_front""", File.ReadAllLines(Path.Combine(sDir, "lane.jfl"))(1))
        Directory.CreateDirectory(Path.Combine(sDir, "BD_Run7"))
        Dim sOld8 As String = WriteInput(sDir, "Run7.csv", "T3DFrameNo,GpsSeconds,X-Sensor,Y-Sensor,Z-Sensor,ImageNmae", "1,1117000000,500000.5,700000.5,55.5,A_B_C_12_panorama.jpg")
        Assert.True(oConv.ConvertMX7toJFL(sOld8, Path.Combine(sDir, "old8.jfl"), "bob", False))
        ' The file still converts and takes its point from X-Sensor and Y-Sensor.
        Assert.Contains("_GEOM:""POINT(500000.5 700000.5)"",", File.ReadAllLines(Path.Combine(sDir, "old8.jfl"))(1))
    End Sub

    <Fact>
    Public Sub IStarToJflConvertsSystemTimeRows()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sDir As String = NewFolder()
        WriteInput(sDir, "SessionConfigs.txt", "Star1=VC-S")
        ' systemtime_sec becomes _FOID, frame_index becomes PanoNum, and the extra Road column is
        ' carried through.
        Dim sCsv As String = WriteInput(sDir, "Star1.csv", "systemtime_sec,lat,lon,altitude,frame_index,Road", "1433160000,53.35,-6.26,60,44,R1")
        Dim sJfl As String = Path.Combine(sDir, "o", "is.jfl")
        Assert.True(New JFLtoASCII().ConvertiStartoJFL(sCsv, sJfl, "bob", False))
        Dim pt As dPT3d = Itm(53.35, -6.26, 60)
        ' With IMPORTCSVFEATURE restored, the class is expected to be MX, and PanoBatch is the
        ' session name plus "/pano".
        Assert.Equal("{_CLASS:""MX"",_FOID:""1433160000"",_GEOM:""" & pt.asWKT & """,_STYLE:""Blue,3"",DateStamp:""01/06/2015 11:59:43"",Road:""R1"",Alt:""60.000"",VehConf:""VC-S"",PanoNum:""44"",PanoBatch:""Star1/pano"",Z:""" & pt.Z.ToString("0.000") & """},", File.ReadAllLines(sJfl)(1))
    End Sub

    <Fact>
    Public Sub LatLongPolygonsGoToGrid()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sDir As String = NewFolder()
        ' JFL coordinates are in longitude-then-latitude order, which is why Itm below is called
        ' with the latitude first.
        Dim sJfl As String = WriteInput(sDir, "ll.jfl", "{Name:""ll""},", "{_CLASS:""Field"",_FOID:""1"",_GEOM:""POLYGON(-6.26 53.35,-6.25 53.35,-6.25 53.36)"",A:""1""},",
            "{_CLASS:""Tree"",_FOID:""2"",_GEOM:""POINT(-6.26 53.35)""},", "{_CLASS:""Hedge"",_FOID:""3"",_GEOM:""LINESTRING(-6.26 53.35,-6.25 53.35)""},")
        Dim sOut As String = Path.Combine(sDir, "ll2.jfl")
        Assert.True(New JFLtoASCII().ConvertLLJFLtoJFL(sJfl, sOut, "u"))
        Dim p1 As dPT3d = Itm(53.35, -6.26, 0), p2 As dPT3d = Itm(53.35, -6.25, 0), p3 As dPT3d = Itm(53.36, -6.25, 0)
        ' Substring(6) drops "POINT(". The three-vertex input polygon is expected to come back
        ' closed, with p1 repeated as a fourth vertex.
        Dim sRing As String = String.Join(",", {p1, p2, p3, p1}.Select(Function(p) p.asWKT.Substring(6).TrimEnd(")"c)))
        ' The linestring's two vertices equal the first two vertices of the ring.
        Assert.Equal({"{Name:""ll""},", "{_CLASS:""Field"",_FOID:""1"",_GEOM:""POLYGON(" & sRing & ")"",A:""1""},", "{_CLASS:""Tree"",_FOID:""2"",_GEOM:""" & p1.asWKT & """},",
                      "{_CLASS:""Hedge"",_FOID:""3"",_GEOM:""LINESTRING(" & String.Join(",", sRing.Split(","c).Take(2)) & ")""},"}, File.ReadAllLines(sOut))
    End Sub

    ' "P..." codes take number 0, other short codes a string number per record; Z 0 takes Z.
    <Fact>
    Public Sub JflToMxInpNumbersStrings()
        Dim sDir As String = NewFolder()
        Dim sJfl As String = WriteInput(sDir, "i.jfl", "{Name:""i""},", "{_CLASS:""KB"",_FOID:""1"",_GEOM:""LINESTRING(1 2,3 4 5)"",Z:""9""},",
            "{_CLASS:""X"",_FOID:""2"",_GEOM:""POINT(10 20)"",Code:""P*T"",Z:""4""},", "{_CLASS:""KB"",_FOID:""3"",_GEOM:""LINESTRING(5 6,7 8)""},",
            "{_CLASS:""Kerb"",_FOID:""4"",_GEOM:""POINT(11 21)""},", "{_CLASS:""X"",_FOID:""5"",_GEOM:""POINT(12 22)"",Code:""A""},", "{_CLASS:""KB"",_FOID:""6"",_GEOM:""POLYGON(1 1,2 1,1 1)""},")
        Dim sInp As String = Path.Combine(sDir, "SURV1.INP")
        ' The empty third argument still yields a file whose survey name, SURV1, comes from the
        ' output file name.
        Assert.True(New JFLtoASCII().ConvertJFLtoMXINP(sJfl, sInp, ""))
        ' After the four header lines, each vertex gets one 201 line of code, X, Y, Z, and 999
        ' ends the file. The first KB record has no third coordinate, so its first vertex takes Z
        ' 9 from its Z field, while the second vertex keeps its own 5. The "P*T" code loses "*"
        ' and takes number 00. Repeated KB records count up KB01 to KB03. The four-character Kerb
        ' takes no number. "A" is padded to A001.
        Assert.Equal({"delete,SURV1", "create,SURV1", "survey,SURV1", "200,3=REAL", "201,3=KB01,,1,2,9", "201,3=KB01,,3,4,5", "201,3=PT00,,10,20,4",
                      "201,3=KB02,,5,6,0", "201,3=KB02,,7,8,0", "201,3=Kerb,,11,21,0", "201,3=A001,,12,22,0",
                      "201,3=KB03,,1,1,0", "201,3=KB03,,2,1,0", "201,3=KB03,,1,1,0", "999"}, File.ReadAllLines(sInp))
    End Sub

    ' The 12th "ABC" string is "ABCC" (10 is A); the 100th "AB" wraps to "AB01".
    <Theory>
    <InlineData("ABC", 12, "ABCC")>
    <InlineData("AB", 100, "AB01")>
    Public Sub MxInpStringNumbersWrap(ByVal sCode As String, ByVal iRecords As Integer, ByVal sLast As String)
        Dim sDir As String = NewFolder()
        ' Builds iRecords point records with the same class, so the record number alone decides
        ' each code's suffix.
        Dim sJfl As String = WriteInput(sDir, "n.jfl", Enumerable.Range(1, iRecords).Select(Function(i) "{_CLASS:""" & sCode & """,_FOID:""" & i & """,_GEOM:""POINT(1 2)""},").ToArray)
        Dim sInp As String = Path.Combine(sDir, "n.INP")
        Assert.True(New JFLtoASCII().ConvertJFLtoMXINP(sJfl, sInp, ""))
        Dim lines As String() = File.ReadAllLines(sInp)
        ' Length − 2 is the last 201 line, because the final line is always "999". For ABC, 10, 11
        ' and 12 give A, B and C.
        Assert.Equal("201,3=" & sLast & ",,1,2,0", lines(lines.Length - 2))
    End Sub

End Class
