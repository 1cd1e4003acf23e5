Imports System.Globalization

' Jobs 1-6, 28 and 29: CSV, MapInfo, KML/KMZ, survey certificate and HTML. Classes are named Exf*.
Public Class ExchangeFormatTests

    ''' <summary>
    ''' Writes a form definition for a class at the path GetFormFilePath gives: a header object
    ''' line, a "[" line, one "{...}," line per field, then a closing "]". The forms folder is
    ''' created first so the write does not fail when it does not exist yet. Each caller deletes the
    ''' file in Finally, so the class does not reach other tests.
    ''' </summary>
    Private Shared Sub WriteForm(ByVal sClass As String, ByVal sHeader As String, ByVal ParamArray fields As String())
        Directory.CreateDirectory(pelritoUtils.GetMyDaldarixFormsFolder())
        ' For example, WriteForm("ExfWall", "FeatureType:""Linear""",
        ' "FieldName:""Kind"",FieldType:""Text""") writes {FeatureType:"Linear"}, then [, then
        ' {FieldName:"Kind",FieldType:"Text"}, then ].
        File.WriteAllLines(pelritoUtils.GetFormFilePath(sClass), {"{" & sHeader & "},", "["}.Concat(fields.Select(Function(f) "{" & f & "},")).Concat({"]"}))
    End Sub

    ''' <summary>
    ''' Reads one named value from a JFL record line through pelritoUtils.ExtractJSONfield.
    ''' Assertions can then check single fields without depending on field order or on the rest of
    ''' the line.
    ''' </summary>
    Private Shared Function Field(ByVal sName As String, ByVal sLine As String) As String
        Return pelritoUtils.ExtractJSONfield(sName, sLine)
    End Function

    ' The n-th lon,lat pair in <coordinates> of the text, as numbers.
    Private Shared Function LonLat(ByVal sText As String, ByVal n As Integer) As Double()
        ' Splitting on the opening tag leaves the text before the first tag at index 0, so n = 1
        ' is the first coordinates element. Cutting at the next "<" and trimming leaves its
        ' content. For "-6.26,53.35,0 -6.25,53.36,0" the comma split gives "-6.26", "53.35", "0
        ' -6.25", and so on; only the first two are kept, so a line yields its first vertex.
        Dim sCoords As String = sText.Split({"<coordinates>"}, StringSplitOptions.None)(n).Split("<"c)(0).Trim
        ' The invariant culture keeps "." as the decimal point whatever the machine's culture.
        Return sCoords.Split(","c).Take(2).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray
    End Function

    ''' <summary>
    ''' Expected multi-line MIF text is joined with the platform newline, so those asserts hold only
    ''' if the converter writes the same line ending.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine
    ''' <summary>
    ''' A green point record at ITM grid figures that the KML tests expect to come out at about
    ''' 53.35 N 6.26 W. The KML-to-JFL test expects the same figures back to the centimetre.
    ''' </summary>
    Private Const Tree As String = "{_CLASS:""ExfTree"",_FOID:""T1"",_GEOM:""POINT(715845.936 734720.331)"",_STYLE:""Green,3"",Species:""Oak""},"
    ''' <summary>
    ''' A red two-vertex line that starts at the tree's point. Its second vertex is the grid
    ''' position that -6.25, 53.36 in DriveKML comes back to.
    ''' </summary>
    Private Const Hedge As String = "{_CLASS:""ExfHedge"",_FOID:""H1"",_GEOM:""LINESTRING(715845.936 734720.331,716484.384 735849.183)"",_STYLE:""Red,2""},"

    <Fact>
    Public Sub CSVtoJFL_SectionsHAPMSMarkersAndNullCoordinateWarning()
        Dim sFolder As String = NewFolder()
        ' Three sections follow one another: inventory rows, a defects row with empty coordinates,
        ' then a HAPMS table of route end points. That table is not written as features; it only
        ' supplies markers for routes that the rows above use.
        Dim sCSV As String = WriteInput(sFolder, "survey.csv", "INVENTORY DATA,,,", "SubAsset,Easting,Northing,HAPMS_ROUTE_ID,Note",
                                        "Kerb - Damaged,500000,300000,R1,""a,b""", "Sign,500050,300050,R1,c", ",,,,",
                                        "DEFECTS DATA,,,", "SubAsset,Easting,Northing", "Pothole,,",
                                        "HAPMS E_N DATA,,,,,,", "Route,X1,Y1,X2,Y2", "R1,500000,300000,500100,300000", "R2,1,1,2,2")
        Dim oConverter As New welsaRio.JFLtoASCII
        ' The call still returns True although one record had no coordinates; that case only
        ' raises a warning.
        Assert.True(oConverter.ConvertCSVtoJFL(sCSV, sFolder & "/survey.JFL", "tester"))
        Dim lines As String() = File.ReadAllLines(sFolder & "/survey.JFL")
        ' The first output line is the job header, named after the CSV file without its extension.
        Assert.Equal("survey", Field("Name", lines(0)))
        ' The counter also steps on banners, headers and the ",,,," end line.
        Dim lFOID As Long = CLng(Field("_FOID", lines(1)))
        ' Only the part of "Kerb - Damaged" before " - " becomes the class. The quoted "a,b" keeps
        ' its comma as ";" so the value stays whole. Extra columns become fields, and the default
        ' style is Blue,3.
        Assert.Equal("{_CLASS:""Kerb"",_FOID:""" & lFOID & """,_GEOM:""POINT(500000 300000)"",_STYLE:""Blue,3"",HAPMS_ROUTE_ID:""R1"",Note:""a;b""},", lines(1))
        Assert.Equal({"Sign", (lFOID + 1).ToString, "POINT(500050 300050)"}, {Field("_CLASS", lines(2)), Field("_FOID", lines(2)), Field("_GEOM", lines(2))})
        ' Tracing the counter from L on the Kerb row: Sign gets L+1, the ",,,," line L+2, the
        ' DEFECTS banner L+3 and its header L+4, so Pothole gets L+5. Its empty Easting and
        ' Northing give POINT(0 0), and its class gains _Defect.
        Assert.Equal({"Pothole_Defect", (lFOID + 5).ToString, "POINT(0 0)"}, {Field("_CLASS", lines(3)), Field("_FOID", lines(3)), Field("_GEOM", lines(3))})
        ' Only R1 is on a written feature: its markers cross the line's ends at right angles.
        Assert.Equal({"{_CLASS:""HAPMS_ROUTE"",_FOID:""CP-ST-R1"",_GEOM:""LINESTRING(500000 299950,500000 300050)"",_STYLE:""Yellow,1""},",
                      "{_CLASS:""HAPMS_ROUTE"",_FOID:""CP-ED-R1"",_GEOM:""LINESTRING(500100 299950,500100 300050)"",_STYLE:""Red,1""},"}, lines.Skip(4))
        ' The warning counts records written with null coordinates, here only the Pothole; the
        ' test pins the exact wording.
        Assert.Equal("1 null coorindate records imported", oConverter.GetAnyConversionWarning())
    End Sub

    <Fact>
    Public Sub CSVtoJFL_LatLongColumnsGoToGridAndAClassRowStartsANewHeader()
        ' These rows carry latitude and longitude, so the conversion takes the grid system from
        ' GPSCOORDSYS. The setting is shared across the process, so each test that needs ITM sets
        ' it itself.
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sFolder As String = NewFolder()
        ' Each row whose first cell is _CLASS is taken as a new header. The three header rows
        ' therefore switch between Latitude/Longitude, Easting/Northing/Level and LAT/LONG naming
        ' within one file.
        Dim sCSV As String = WriteInput(sFolder, "trees.csv", "_CLASS,_FOID,Latitude,Longitude", "ExfTree,T1,53.35,-6.26",
                                        "_CLASS,_FOID,Easting,Northing,Level", "ExfBush,B1,100,200,5", "_CLASS,_FOID,LAT,LONG", "ExfTree,T2,53.35,-6.26")
        Assert.True(New welsaRio.JFLtoASCII().ConvertCSVtoJFL(sCSV, sFolder & "/trees.JFL", "tester"))
        Dim lines As String() = File.ReadAllLines(sFolder & "/trees.JFL")
        ' Converted points are written with three decimals and a Z of 50.000 although the CSV has
        ' no level. The record ends ",}," because no columns are left over as fields.
        Assert.Equal("{_CLASS:""ExfTree"",_FOID:""T1"",_GEOM:""POINT(715845.936 734720.331 50.000)"",_STYLE:""Blue,3"",},", lines(1))
        ' Easting, Northing and Level are copied into the geometry as written, with no rounding or
        ' padding.
        Assert.Equal("{_CLASS:""ExfBush"",_FOID:""B1"",_GEOM:""POINT(100 200 5)"",_STYLE:""Blue,3"",},", lines(2))
        ' The LAT/LONG spelling after the third header gives the same grid point as
        ' Latitude/Longitude.
        Assert.Equal("POINT(715845.936 734720.331 50.000)", Field("_GEOM", lines(3)))
    End Sub

    <Fact>
    Public Sub CSVtoJFL_APlainFileAfterAConnectPlusFileKeepsItsRowsAndKeys()
        Dim sFolder As String = NewFolder()
        Dim oConverter As New welsaRio.JFLtoASCII
        ' A header starting "MULTIPOINT EMPTY" marks the Connect Plus layout, where the first
        ' column is the geometry. Rows whose geometry is still MULTIPOINT EMPTY are dropped, so
        ' only one record follows the job line.
        Assert.True(oConverter.ConvertCSVtoJFL(WriteInput(sFolder, "cp.csv", "MULTIPOINT EMPTY,ASSET_CONDITION_ID", "POINT(500000 300000),3 - Fair", "MULTIPOINT EMPTY,3"), sFolder & "/cp.JFL", "tester"))
        Dim lines As String() = File.ReadAllLines(sFolder & "/cp.JFL")
        ' ASSET_CONDITION_ID "3 - Fair" is written as CONDITION_SCORE, holding only its leading
        ' number.
        Assert.Equal({"POINT(500000 300000)", "3"}, {Field("_GEOM", lines(1)), Field("CONDITION_SCORE", lines(1))})
        Assert.Equal(2, lines.Length)
        ' The same converter object then reads an ordinary CSV. It must not stay in Connect Plus
        ' mode, so ASSET_CONDITION_ID keeps its own name and full value.
        Assert.True(oConverter.ConvertCSVtoJFL(WriteInput(sFolder, "plain.csv", "_CLASS,_GEOM,ASSET_CONDITION_ID", "ExfTree,,12"), sFolder & "/plain.JFL", "tester"))
        lines = File.ReadAllLines(sFolder & "/plain.JFL")
        ' An empty _GEOM cell stays an empty string. A _FOID is supplied although the file has
        ' none, so its value is read back from the line before comparing.
        Assert.Equal("{_CLASS:""ExfTree"",_FOID:""" & Field("_FOID", lines(1)) & """,_GEOM:"""",_STYLE:""Blue,3"",ASSET_CONDITION_ID:""12""},", lines(1))
    End Sub

    <Fact>
    Public Sub JFLtoMIDMIF_OnePairPerClassWithTheFormsColumns()
        Dim sFolder As String = NewFolder()
        Try
            ' The forms give the MapInfo column types: Text with length 20 becomes Char(20),
            ' Numeric with length 8 and 2 decimals becomes Decimal(8,2), and Date/Time becomes
            ' Date.
            WriteForm("ExfPole", "FeatureType:""Point""", "FieldName:""Name"",FieldType:""Text"",FieldLength:""20""",
                      "FieldName:""Height"",FieldType:""Numeric"",FieldLength:""8"",FieldDecimals:""2""", "FieldName:""Surveyed"",FieldType:""Date/Time""")
            WriteForm("ExfWall", "FeatureType:""Linear""", "FieldName:""Kind"",FieldType:""Text""")
            ' The records alternate between classes, yet each class gets a single MIF/MID pair
            ' holding its records in input order.
            Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{Name:""job""},",
                "{_CLASS:""ExfPole"",_FOID:""P1"",_GEOM:""POINT(500000.5 300000.25)"",Name:""North, pole"",Height:""7.5"",Surveyed:""15/02/2008 13:05:59""},",
                "{_CLASS:""ExfWall"",_FOID:""W1"",_GEOM:""LINESTRING(500000 300000,500010 300020)"",Kind:""Stone""},",
                "{_CLASS:""ExfPole"",_FOID:""P2"",_GEOM:""POINT(500100 300100)"",Name:""South"",Height:""8""},")
            ' The second argument is the output folder; the files in it are named after each
            ' class.
            Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoMIDMIF(sJFL, sFolder, ""))
            Dim sMIF As String = File.ReadAllText(sFolder & "/ExfPole.MIF")
            Assert.Contains("Columns 3" & NL & "  Name Char(20)" & NL & "  Height Decimal(8,2)" & NL & "  Surveyed Date" & NL & "Data", sMIF)
            ' Points keep their coordinates exactly as given, and a Symbol clause follows the
            ' first point.
            Assert.Contains("Point 500000.5 300000.25" & NL & "    Symbol (35, 255, 12)" & NL & "Point 500100 300100", sMIF)
            ' A value holding a comma is quoted. The day/month/year date with time becomes eight
            ' digits, year first, with the time dropped. P2 has no Surveyed value, so its row ends
            ' with an empty cell.
            Assert.Equal({"""North, pole"",7.5,20080215", "South,8,"}, File.ReadAllLines(sFolder & "/ExfPole.MID"))
            ' Pline vertices are written with three decimals, and the Red,2 style becomes the Pen
            ' clause.
            Assert.Contains("Pline 2" & NL & "500000.000 300000.000" & NL & "500010.000 300020.000" & NL & "    Pen (1,2,12550144)", File.ReadAllText(sFolder & "/ExfWall.MIF"))
            Assert.Equal({"Stone"}, File.ReadAllLines(sFolder & "/ExfWall.MID"))
        Finally
            ' Form files live in a shared folder, so they are removed even when an assert fails.
            File.Delete(pelritoUtils.GetFormFilePath("ExfPole"))
            File.Delete(pelritoUtils.GetFormFilePath("ExfWall"))
        End Try
    End Sub

    <Fact>
    Public Sub MIDMIFtoJFL_RegionPlineLinePointAndMultiplePline()
        Dim sFolder As String = NewFolder()
        ' A Region gives its ring count, then a point count and the points for each ring. Pline
        ' Multiple lists its sections the same way. Pen and Symbol lines are style clauses between
        ' objects.
        WriteInput(sFolder, "ExfMap.MIF", "Version 300", "Delimiter "","" ", "Columns 2", "  Ref Char(10)", "  Note Char(20)", "Data", "",
                   "Region  1", "  4", "1 1", "2 1", "2 2", "1 1", "    Pen (1,2,0)", "Pline 2", "10 10", "20 20", "Line 5 6 7 8",
                   "Point 3 4", "    Symbol (35,0,12)", "Pline Multiple 2", "  2", "0 0", "1 1", "  2", "5 5", "6 6",
                   "Region  2", "  4", "0 0", "4 0", "4 4", "0 0", "  4", "5 5", "6 5", "6 6", "5 5")
        ' A quoted value broken over two lines is one record.
        Dim sMID As String = WriteInput(sFolder, "ExfMap.MID", "R1,""area, big""", "P1,pl", "L1,line", "T1,""two", "lines""", "M1,multi", "R2,rings")
        ' Only the MID path is passed; the MIF of the same name beside it supplies the geometry
        ' and the column list.
        Assert.True(New welsaRio.JFLtoASCII().ConvertMIDMIFtoJFL(sMID, sFolder & "/map.JFL", "tester"))
        ' Skip(1) passes over the job header line, leaving one line per output record.
        Dim records = File.ReadAllLines(sFolder & "/map.JFL").Skip(1).Select(Function(l) Field("Ref", l) & "|" & Field("_GEOM", l) & "|" & Field("Note", l))
        ' Objects pair with MID records in order. A multi-section Pline and a two-ring Region each
        ' become one record per section, repeating that record's values, so seven MID records give
        ' eight JFL records. The quoted value split over two lines is joined with no separator.
        Assert.Equal({"R1|POLYGON(1 1,2 1,2 2,1 1)|area, big", "P1|LINESTRING(10 10,20 20)|pl", "L1|LINESTRING(5 6,7 8)|line",
                      "T1|POINT(3 4)|twolines", "M1|LINESTRING(0 0,1 1)|multi", "M1|LINESTRING(5 5,6 6)|multi",
                      "R2|POLYGON(0 0,4 0,4 4,0 0)|rings", "R2|POLYGON(5 5,6 5,6 6,5 5)|rings"}, records)
        ' The class comes from the MIF file name.
        Assert.Equal("ExfMap", Field("_CLASS", File.ReadAllLines(sFolder & "/map.JFL")(1)))
    End Sub

    <Fact>
    Public Sub MIDMIFtoJFL_UnbalancedQuoteInTheLastRecordEndsTheFile()
        Dim sFolder As String = NewFolder()
        ' Both MIF points exist, but the last MID record opens a quote that never closes.
        WriteInput(sFolder, "ExfOpen.MIF", "Columns 2", "  Ref Char(10)", "  Note Char(20)", "Data", "Point 1 2", "Point 3 4")
        Dim sMID As String = WriteInput(sFolder, "ExfOpen.MID", "A1,shut", "A2,""open")
        ' The conversion runs as a task so that a reader still searching for the closing quote
        ' fails the test after ten seconds instead of hanging the run.
        Dim oTask = Threading.Tasks.Task.Run(Function() New welsaRio.JFLtoASCII().ConvertMIDMIFtoJFL(sMID, sFolder & "/open.JFL", "tester"))
        Assert.True(oTask.Wait(10000), "the conversion did not finish")
        Assert.True(oTask.Result)
        ' The open record still becomes a record, with the stray quote removed from its value.
        Assert.Equal({"A1|shut", "A2|open"}, File.ReadAllLines(sFolder & "/open.JFL").Skip(1).Select(Function(l) Field("Ref", l) & "|" & Field("Note", l)))
    End Sub

    <Fact>
    Public Sub MIDMIF_RoundTripKeepsGeometryAndValues()
        Dim sFolder As String = NewFolder()
        Try
            ' Only ExfSign has a form. ExfArea has none, yet it still gets a MID/MIF pair that
            ' reads back.
            WriteForm("ExfSign", "FeatureType:""Point""", "FieldName:""Name"",FieldType:""Text""", "FieldName:""Count"",FieldType:""Numeric""")
            Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{Name:""job""},",
                "{_CLASS:""ExfSign"",_FOID:""S1"",_GEOM:""POINT(500000.5 300000.25)"",Name:""Stop, here"",Count:""3""},",
                "{_CLASS:""ExfArea"",_FOID:""A1"",_GEOM:""POLYGON(0 0,10 0,10 10,0 0)""},")
            Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoMIDMIF(sJFL, sFolder, ""))
            Dim oConverter As New welsaRio.JFLtoASCII
            ' One converter instance reads both pairs in turn, so nothing from the first read may
            ' alter the second.
            Assert.True(oConverter.ConvertMIDMIFtoJFL(sFolder & "/ExfSign.MID", sFolder & "/sign.JFL", "tester"))
            Assert.True(oConverter.ConvertMIDMIFtoJFL(sFolder & "/ExfArea.MID", sFolder & "/area.JFL", "tester"))
            Dim sSign As String = File.ReadAllLines(sFolder & "/sign.JFL")(1)
            ' The comma-holding value and the numeric count come back unchanged, and the point
            ' keeps its fractional coordinates.
            Assert.Equal({"ExfSign", "POINT(500000.5 300000.25)", "Stop, here", "3"}, {Field("_CLASS", sSign), Field("_GEOM", sSign), Field("Name", sSign), Field("Count", sSign)})
            Assert.Equal("POLYGON(0 0,10 0,10 10,0 0)", Field("_GEOM", File.ReadAllLines(sFolder & "/area.JFL")(1)))
        Finally
            File.Delete(pelritoUtils.GetFormFilePath("ExfSign"))
        End Try
    End Sub

    <Fact>
    Public Sub JFLtoKML_PlacemarksInLatLongAndTemplateFilled_AlsoAsKMZ()
        ' KML is written in longitude and latitude, so the grid figures are converted using
        ' GPSCOORDSYS.
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{Name:""job""},", Tree, Hedge)
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoKML(sJFL, sFolder & "/walk.KML", ""))
        Dim sKML As String = File.ReadAllText(sFolder & "/walk.KML")
        ' The document name comes from the output file name without its extension. The absence of
        ' "{" shows that every template placeholder was filled.
        Assert.Contains("<name>walk</name>", sKML)
        Assert.DoesNotContain("{", sKML)
        ' Each placemark is named by class and FOID, and each extra field becomes a table row with
        ' its value in bold.
        Assert.Contains("<name>ExfTree T1</name>", sKML)
        Assert.Contains("<tr><td>Species</td><td><b>Oak</td></tr>", sKML)
        ' The _STYLE colour picks the pin style: Green gives #greenPin before the Point, and Red
        ' gives #redPin before the LineString.
        Assert.Contains("<styleUrl>#greenPin</styleUrl>" & NL & "<Point>", sKML)
        Assert.Contains("<styleUrl>#redPin</styleUrl>" & NL & "<LineString>", sKML)
        ' The first coordinates element is the tree: its grid point converted to -6.26, 53.35,
        ' checked to four decimal places.
        Dim pt As Double() = LonLat(sKML, 1)
        Assert.Equal(-6.26, pt(0), 4)
        Assert.Equal(53.35, pt(1), 4)
        ' The KMZ holds the same KML as tmp/tmp_google.kml, with the Icons folder beside the output.
        Directory.CreateDirectory(sFolder & "/Icons")
        File.WriteAllText(sFolder & "/Icons/pin.png", "icon")
        ' The same call with a .KMZ output packs the KML into a zip instead.
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoKML(sJFL, sFolder & "/walk.KMZ", ""))
        Using oZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(sFolder & "/walk.KMZ")
            ' The zip holds exactly the icon and the KML, with the KML stored under
            ' tmp/tmp_google.kml.
            Assert.Equal({"Icons/pin.png", "tmp/tmp_google.kml"}, oZip.Entries.Select(Function(e) e.FileName).OrderBy(Function(s) s))
            Dim ms As New MemoryStream
            oZip("tmp/tmp_google.kml").Extract(ms)
            ' The packed KML matches the plain file once a leading UTF-8 byte order mark is
            ' removed.
            Assert.Equal(sKML, Text.Encoding.UTF8.GetString(ms.ToArray).TrimStart(ChrW(&HFEFF)))
        End Using
    End Sub

    <Fact>
    Public Sub JFLtoKML_AddsTheReflectivityLayerAndTheGPSTrackBesideTheJob()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{Name:""job""},", Tree)
        Using oZip As New Ionic.Zip.ZipFile()
            ' The reflectivity folder is named after the test folder, so its copy in the output
            ' can be found without matching anything else.
            oZip.AddEntry("tmp/tmp_google.kml", "<kml><Document><Folder><name>" & Path.GetFileName(sFolder) & "</name></Folder></Document></kml>")
            oZip.Save(sFolder & "/reflect.kmz")
        End Using
        ' The .info file beside the job points to the reflectivity KMZ through its REFLECTKML key.
        WriteInput(sFolder, "job.info", "REFLECTKML=" & sFolder & "/reflect.kmz")
        ' Each log line is a GPGGA sentence with grid easting, northing and a third value
        ' appended. The track uses those grid figures, not the sentence's own position.
        WriteInput(sFolder, "job.log", "$GPGGA,130559.00,5300.0,N,00230.0,W,1,15,0.6,50.38,M,10.00,M,,*4A,715845.936,734720.331,0",
                   "$GPGGA,130600.00,5300.0,N,00230.0,W,1,15,0.6,50.38,M,10.00,M,,*4A,716484.384,735849.183,0")
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoKML(sJFL, sFolder & "/job.KML", ""))
        Dim sKML As String = File.ReadAllText(sFolder & "/job.KML")
        Assert.Contains("<Folder><name>" & Path.GetFileName(sFolder) & "</name></Folder>", sKML)
        Assert.Contains("<name>GPSTracks</name>", sKML)
        ' The track placemark's name is GPStrack followed by GPS and the first fix's time field.
        Assert.Contains("<name>GPStrack GPS130559</name>", sKML)
        ' The track comes before the job's layers; its grid points are turned to lat/long too.
        Assert.Equal(-6.26, LonLat(sKML, 1)(0), 4)
        ' A job whose .info has no REFLECTKML gets no reflectivity layer, not the one unpacked above.
        WriteInput(sFolder, "job2.info", "OTHER=1")
        ' job2.JFL is written inside the call, and at this point no job2.log exists.
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoKML(WriteInput(sFolder, "job2.JFL", "{Name:""job""},", Tree), sFolder & "/job2.KML", ""))
        Assert.DoesNotContain("<Folder><name>" & Path.GetFileName(sFolder) & "</name></Folder>", File.ReadAllText(sFolder & "/job2.KML"))
        ' A log with no track sentences gives no track folder and no empty placemark.
        WriteInput(sFolder, "job2.log", "no fix yet")
        ' Now job2.log exists, but it holds no GPGGA lines.
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoKML(sFolder & "/job2.JFL", sFolder & "/job2.KML", ""))
        Assert.DoesNotContain("GPSTracks", File.ReadAllText(sFolder & "/job2.KML"))
    End Sub

    ''' <summary>
    ''' Two folders whose names give the classes. The hedge placemark has no description; the tree's
    ''' CDATA description holds name: &lt;b&gt;value&lt;/b&gt; pairs separated by &lt;br/&gt;.
    ''' </summary>
    Private Const DriveKML As String = "<?xml version=""1.0""?><kml xmlns=""http://www.opengis.net/kml/2.2""><Document><name>doc</name>" &
        "<Folder><name>ExfHedge</name><Placemark><name>h</name><LineString><coordinates>-6.26,53.35,0 -6.25,53.36,0</coordinates></LineString></Placemark></Folder>" &
        "<Folder><name>ExfTree</name><Placemark><name>t</name><description><![CDATA[Species: <b>Oak</b><br/>Height: <b>12</b><br/>]]></description>" &
        "<styleUrl>#greenPin</styleUrl><Point><coordinates>-6.26,53.35,0</coordinates></Point></Placemark></Folder></Document></kml>"

    <Fact>
    Public Sub KMLtoJFL_PointsAndLinesBackToGrid_AlsoFromKMZ()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sFolder As String = NewFolder()
        Using oZip As New Ionic.Zip.ZipFile()
            ' The KMZ stores the KML as doc.kml at its root, not under tmp/.
            oZip.AddEntry("doc.kml", DriveKML)
            oZip.Save(sFolder & "/drive.kmz")
        End Using
        For Each sInput As String In {WriteInput(sFolder, "walk.kml", DriveKML), sFolder & "/drive.kmz"}
            ' The output goes to an out folder that the test never creates. Each file is named
            ' after the input's extension, so the KML and KMZ runs write separate files.
            Dim sJFL As String = sFolder & "/out/" & Path.GetExtension(sInput).Substring(1) & ".JFL"
            Assert.True(New welsaRio.JFLtoASCII().ConvertKMLtoJFL(sInput, sJFL, ""))
            Dim lines As String() = File.ReadAllLines(sJFL)
            ' No job header line is written here, only one line per placemark.
            Assert.Equal(2, lines.Length)
            ' A placemark with no description adds no data, not even a stray quote.
            Assert.Equal("ExfHedge", Field("_CLASS", lines(0)))
            ' The line's last vertex ends with a Z of 100 although the KML altitudes are 0.
            Assert.EndsWith(" 100)"",},", lines(0))
            Dim pts As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(Field("_GEOM", lines(0)), pts)
            ' Rounded to centimetres, -6.26,53.35 comes back as 715845.94, 734720.33, and
            ' -6.25,53.36 as 716484.38, 735849.18.
            Assert.Equal({715845.94, 734720.33, 716484.38, 735849.18}, pts.SelectMany(Function(p) {Math.Round(p.X, 2), Math.Round(p.Y, 2)}))
            ' The description pairs become fields, and the styleUrl is kept as KMLStyle.
            Assert.Equal({"ExfTree", "#greenPin", "Oak", "12"}, {Field("_CLASS", lines(1)), Field("KMLStyle", lines(1)), Field("Species", lines(1)), Field("Height", lines(1))})
            Dim pt As New pelritoMaths.dPT3d(Field("_GEOM", lines(1)))
            Assert.Equal({715845.94, 734720.33, 100}, {Math.Round(pt.X, 2), Math.Round(pt.Y, 2), pt.Z})
        Next
        ' In reflectivity mode every reading is a ReflectReading, the first in its folder too.
        Dim sReading As String = "<Placemark><name>r</name><description><![CDATA[No. Satellites: <b>6</b><br/>]]></description><Point><coordinates>-6.26,53.35,0</coordinates></Point></Placemark>"
        Dim sReflect As String = WriteInput(sFolder, "reflect.kml", "<kml><Document><Folder><name>Run1</name>" & sReading & sReading & "</Folder></Document></kml>")
        ' The third argument carries the options. DEFAULTCLASS Reflectivity turns on reflectivity
        ' mode, where the folder name Run1 does not become the class.
        Assert.True(New welsaRio.JFLtoASCII().ConvertKMLtoJFL(sReflect, sFolder & "/out/reflect.JFL", "{DEFAULTCLASS:""Reflectivity""}"))
        Assert.Equal({"ReflectReading", "ReflectReading"}, File.ReadAllLines(sFolder & "/out/reflect.JFL").Select(Function(l) Field("_CLASS", l)))
    End Sub

    <Fact>
    Public Sub JFLtoSurveyCert_OneRowPerFeature()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteInput(sFolder, "locate.JFL", "{Name:""job""},",
            "{_CLASS:""ExfLocate"",_FOID:""A-12-3"",_GEOM:""POINT(715845.936041 734720.330968 4.5)"",Mode:""Peak"",Depth:""1.2"",Current:""30"",Phase:""0"",FaultFindSignal:""5"",SignalStrength:""80"",Gain:""40"",CapturedDate:""15/02/2008 13:05:59"",QA:""0.9""},")
        ' The certificate takes its latitude and longitude from the grid point through
        ' GPSCOORDSYS.
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoSurveyCert(sJFL, sFolder & "/cert.csv", ""))
        Dim lines As String() = File.ReadAllLines(sFolder & "/cert.csv")
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("Locator mode,File Index,Locate Depth,", lines(0))
        Dim cells As String() = lines(1).Split(","c)
        ' The first nine cells are the mode, the middle part of the FOID "A-12-3" as the file
        ' index, then depth, current, phase, fault-find signal, signal strength, gain and the
        ' captured date as given.
        Assert.Equal("Peak,12,1.2,30,0,5,80,40,15/02/2008 13:05:59", String.Join(",", cells.Take(9)))
        ' Latitude goes in the tenth cell and longitude in the twelfth, written as the magnitude
        ' 6.26 with no sign; the cells after them hold "1" and "3".
        Assert.Equal(53.35, Double.Parse(cells(9), CultureInfo.InvariantCulture), 4)
        Assert.Equal(6.26, Double.Parse(cells(11), CultureInfo.InvariantCulture), 4)
        Assert.Equal({"1", "3"}, {cells(10), cells(12)})
        ' QA 0.9 and the Z of 4.5 appear, the Z twice with three decimals. The captured date is
        ' split into day, month and year cells, and the row ends with an empty cell.
        Assert.Equal("2,9,0.9,4.500,1,4.500,1,0,1024,1,15,02,2008,", String.Join(",", cells.Skip(13)))
    End Sub

    <Fact>
    Public Sub JFLtoHTML_FillsStationHtml()
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteInput(sFolder, "station.JFL", "{Name:""job""},", "{_CLASS:""Station"",_FOID:""S1"",_GEOM:""POINT(1 2)"",Name:""Main & Co""},",
                                        "{_CLASS:""Pole"",_FOID:""P1"",Height:""7""},", "{_CLASS:""Pole"",_FOID:""P2"",Height:""8""},")
        ' The output is written beside the input, with the same name and an .HTML extension.
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoHTML(sJFL, ""))
        Dim sHTML As String = File.ReadAllText(sFolder & "/station.HTML")
        ' The Name value is HTML-escaped, so "&" becomes "&amp;".
        Assert.Contains("<h1>Station Main &amp; Co</h1>", sHTML)
        Assert.Contains("<tr><td>Location</td><td>POINT(1 2)</td></tr>", sHTML)
        ' Pole rows appear in input order, and the next unused slot is cleared to empty cells.
        ' Carriage returns are removed so the check does not depend on the line ending.
        Assert.Contains("<tr><td>P1</td><td>7</td></tr>" & vbLf & "<tr><td>P2</td><td>8</td></tr>" & vbLf & "<tr><td></td><td></td></tr>", sHTML.Replace(vbCr, ""))
        Assert.DoesNotContain("{", sHTML)
        ' With a single Pole, the slots from the second on are blanked too.
        sJFL = WriteInput(sFolder, "one.JFL", "{_CLASS:""Station"",_FOID:""S1"",_GEOM:""POINT(1 2)"",Name:""N""},", "{_CLASS:""Pole"",_FOID:""P1"",Height:""7""},")
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoHTML(sJFL, ""))
        Assert.DoesNotContain("{", File.ReadAllText(sFolder & "/one.HTML"))
    End Sub

    <Fact>
    Public Sub JFLtoHTMLTable_OneTablePerClass()
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{Name:""job""},", "{_CLASS:""ExfWall"",_FOID:""W1"",_GEOM:""LINESTRING(0 0,10 0)"",_STYLE:""Red,1"",Kind:""<stone>""},",
                                        "{_CLASS:""ExfPost"",_FOID:""P1"",_GEOM:""POINT(0 0)"",Kind:""oak""},")
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoHTMLTable(sJFL, sFolder & "/job.html"))
        ' All line breaks are removed, so only the order of the markup is compared.
        Dim sHTML As String = File.ReadAllText(sFolder & "/job.html").Replace(vbCr, "").Replace(vbLf, "")
        ' There is one table per class, in input order. The columns are the record's keys without
        ' _STYLE. The line's expected value is LINE (5,0), the midpoint of its two vertices; the
        ' point's geometry cell is empty, and < and > in values are escaped.
        Assert.Contains("<table><thead><tr><th>_CLASS</th><th>_FOID</th><th>_GEOM</th><th>Kind</th></tr></thead><tbody>" &
                        "<tr><td>ExfWall</td><td>W1</td><td>LINE (5,0)</td><td>&lt;stone&gt;</td></tr></tbody></table>" &
                        "<table><thead><tr><th>_CLASS</th><th>_FOID</th><th>_GEOM</th><th>Kind</th></tr></thead><tbody>" &
                        "<tr><td>ExfPost</td><td>P1</td><td></td><td>oak</td></tr></tbody></table></body></html>", sHTML)
    End Sub

    <Fact>
    Public Sub NoCoordinateSystemStopsKMLAndSurveyCert()
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{Name:""job""},", Tree)
        Try
            ' An empty GPSCOORDSYS leaves no grid system to convert to latitude and longitude.
            pelritoUtils.SetConfigSetting("GPSCOORDSYS", "")
            Dim sError As String = ""
            Assert.False(New welsaRio.JFLtoASCII().ConvertJFLtoKML(sJFL, sFolder & "/job.KML", sError))
            Assert.Equal("No CoordSys Defined", sError)
            sError = ""
            Assert.False(New welsaRio.JFLtoASCII().ConvertJFLtoSurveyCert(sJFL, sFolder & "/cert.csv", sError))
            Assert.Equal("No CoordSys Defined", sError)
            ' Neither conversion creates its output file when it fails this way.
            Assert.False(File.Exists(sFolder & "/job.KML") Or File.Exists(sFolder & "/cert.csv"))
        Finally
            ' ITM is restored for the other tests, which share the setting.
            pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        End Try
    End Sub

    <Fact>
    Public Sub UnreadableInputsAreReported()
        Dim sFolder As String = NewFolder()
        Dim sMissing As String = sFolder & "/missing"
        Dim oConverter As New welsaRio.JFLtoASCII
        Dim sProgress As String = ""
        ' CSV conversion reports its failure through the eProgress event rather than through an
        ' error string.
        AddHandler oConverter.eProgress, Sub(sMsg) sProgress = sMsg
        Assert.False(oConverter.ConvertCSVtoJFL(sMissing & ".csv", sFolder & "/a.JFL", "tester"))
        ' A missing input is reported with the Locked wording.
        Assert.Equal(sMissing & ".csv is Locked, unable to convert at this time", sProgress)
        WriteInput(sFolder, "onlymid.MID", "1")
        ' A MID file with no MIF beside it cannot be converted.
        Assert.False(oConverter.ConvertMIDMIFtoJFL(sFolder & "/onlymid.MID", sFolder & "/b.JFL", "tester"))
        Dim sError As String = ""
        ' A file named .kmz that is not a zip archive is reported as unzippable.
        Assert.False(oConverter.ConvertKMLtoJFL(WriteInput(sFolder, "bad.kmz", "not a zip"), sFolder & "/c.JFL", sError))
        Assert.Equal("Unable to Unzip", sError)
        Assert.False(oConverter.ConvertJFLtoHTML(sMissing & ".JFL", sError))
        Assert.Equal("Input " & sMissing & ".JFL is Locked, unable to convert at this time", sError)
        Assert.False(oConverter.ConvertJFLtoHTMLTable(sMissing & ".JFL", sFolder & "/d.html"))
        ' Here the JFL exists, but the output folder does not, so the conversion fails.
        Assert.False(oConverter.ConvertJFLtoMIDMIF(WriteInput(sFolder, "e.JFL", "{_CLASS:""ExfX"",_GEOM:""POINT(1 2)""},"), sMissing, sError))
        ' A missing JFL fails for the MID/MIF, and next the KML, outputs as well.
        Assert.False(oConverter.ConvertJFLtoMIDMIF(sMissing & ".JFL", sFolder, sError))
        Assert.False(oConverter.ConvertJFLtoKML(sMissing & ".JFL", sFolder & "/f.KML", sError))
    End Sub

End Class
