#Region "Imports"

Imports System.IO
Imports pelritoDesktopCoordSys
Imports Ionic.Zip


#End Region

Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Name or title of the import column whose value becomes the record's _FOID.
    ''' ConvertMIDMIFtoJFL sets it from configuration, and ConvertSingleLineMIDtoJSON reads it, so
    ''' that method must not run before an import has set it.
    ''' </summary>
    Dim _FoidField As String
    ''' <summary>
    ''' Class given to every record imported from a MID/MIF pair. ConvertMIDMIFtoJFL takes it from
    ''' configuration, or from the MID file name when that setting is empty.
    ''' </summary>
    Dim _sDefaultClass As String


#Region "pelrito v2 JFL to MIF/MID - Export of vector data as mapinfo exchange format (tab)"

    ''' <summary>
    ''' Turns one WKT geometry into a MIF object block followed by the class style line. For
    ''' example, LINESTRING with three vertices gives "Pline 3", then three "x y" lines at three
    ''' decimals, then the indented style. POLYGON gives a single-ring "Region 1" block. A POINT's
    ''' coordinates use default number formatting rather than three decimals. Any other prefix
    ''' returns an empty string, so the caller writes a blank line to the MIF.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoMIF(sGEOM As String, sClass As String)
        'add simple POINT ( 300673.66 6512921.2 ) support
        Dim sMIFString As String = ""
        Dim bIsPolygon As Boolean = False
        Dim bIsLine As Boolean = False
        ' The style is looked up before the geometry type is known, so every returned block ends
        ' with it.
        Dim sMID As String = getMIDMIFStyle(sClass, sGEOM)

        If sGEOM.StartsWith("POLYGON") Then bIsPolygon = True
        If sGEOM.StartsWith("LINESTRING") Then bIsLine = True

        If sGEOM.StartsWith("POINT") Then
            'point(x,y) overload using dPT3d single pt structure
            Dim myPT As dPT3d = WKTtoPT(sGEOM)
            sMIFString = "Point " & myPT.X & " " & myPT.Y & Environment.NewLine
            sMIFString &= "    " & sMID
            Return sMIFString
        End If
        'loop thru poly data
        If bIsPolygon Or bIsLine Then
            Dim myShape As New List(Of dPT3d)
            ' WKTtoPTS fills myShape and returns the vertex count written into the Region or Pline
            ' header. The two must agree, or a reader of the MIF will lose its place in the
            ' following lines.
            Dim iNumPts As Integer = WKTtoPTS(sGEOM, myShape)

            If bIsPolygon Then sMIFString = "Region 1" & Environment.NewLine & "  " & iNumPts & Environment.NewLine
            If bIsLine Then sMIFString = "Pline " & iNumPts & Environment.NewLine
            For Each myPT In myShape
                'create output for gis
                sMIFString &= myPT.X.ToString("0.000") & " " & myPT.Y.ToString("0.000") & Environment.NewLine
            Next

            sMIFString &= "    " & sMID
        End If

        Return sMIFString
    End Function

    ''' <summary>
    ''' Builds one MIF "Columns" entry from a field definition. Spaces in the name become
    ''' underscores because a MIF column line is split on spaces. Type codes: "F" gives Float, "D"
    ''' gives Date, and "N" gives Integer when it has no decimals. For example, N with length 4 and
    ''' 2 decimals gives "Decimal(4,2)". Every other code, including "C", gives Char(length).
    ''' </summary>
    Private Function MIFColumnDef(myATPentry As ExportHelper.FieldDefEntry) As String
        'NumberOfReadingsValue  Decimal(4,0)
        Dim sDef As String = myATPentry.sFieldName.Replace(" ", "_") & " "
        Select Case myATPentry.sFieldType
            Case "F"
                sDef &= "Float"
            Case "D"
                sDef &= "Date"
            Case "N"
                If myATPentry.iFieldDecs = 0 Then
                    sDef = sDef & "Integer"
                Else
                    sDef = sDef & "Decimal(" & myATPentry.iFieldLength & "," & myATPentry.iFieldDecs & ")"
                End If
            Case Else
                sDef = sDef & "Char(" & myATPentry.iFieldLength & ")"
        End Select
        Return sDef
    End Function

    ''' <summary>
    ''' Writes the MIF header in the order it must appear: version, charset, delimiter, index,
    ''' CoordSys, the column count, one line per field, and finally "Data". Geometry blocks may
    ''' follow only after "Data".
    ''' </summary>
    Private Function OutputMIFheaderFromJSON(myATP As List(Of ExportHelper.FieldDefEntry)) As String
        Dim sMIFHeader As String = "Version 450" & Environment.NewLine
        sMIFHeader &= "Charset " & Chr(34) & "WindowsLatin1" & Chr(34) & Environment.NewLine
        sMIFHeader &= "Delimiter " & Chr(34) & "," & Chr(34) & Environment.NewLine
        sMIFHeader &= "Index 1" & Environment.NewLine
        'replaced with PELRITO view of the world
        Dim sMIFCoordSys As String = GetConfigSetting("MIDMIFHEADER").Replace("''", Chr(34))
        If sMIFCoordSys = "" Then sMIFCoordSys = "CoordSys Earth Projection 8, 79, " & Chr(34) & "m" & Chr(34) & ", -2, 49, 0.9996012717, 400000, -100000 Bounds (-7845061.1011, -15524202.1641) (8645061.1011, 4470074.53373)"
        sMIFHeader &= sMIFCoordSys & Environment.NewLine
        ' The count must equal the number of values ConvertSingleLineJSONtoMID writes per MID row.
        ' That is why any extra geometry fields are added to myATP before this header is built.
        sMIFHeader &= "Columns " & myATP.Count & Environment.NewLine
        For Each myATPentry As ExportHelper.FieldDefEntry In myATP
            sMIFHeader &= "  " & MIFColumnDef(myATPentry) & Environment.NewLine
        Next
        sMIFHeader &= "Data" & Environment.NewLine
        Return sMIFHeader
    End Function

    ''' <summary>
    ''' Appends computed coordinate columns to the field list according to the form's geometry type.
    ''' A point gets one easting/northing pair, a linear form gets start and end pairs, and an area
    ''' gets a central pair. Each is a 15-character text field. Any other type adds nothing.
    ''' </summary>
    Private Sub AddGeomExportFields(sClass As String, myATP As List(Of ExportHelper.FieldDefEntry))
        Dim sFormGeomType As String = _myExportHelper.GetFormGeomType(sClass)
        'add geom export fields if "BRILATEC"
        If sFormGeomType = "Point" Then
            myATP.Add(New ExportHelper.FieldDefEntry("PointEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("PointNorthing", "C", 15, 0))
        ElseIf sFormGeomType = "Linear" Then
            myATP.Add(New ExportHelper.FieldDefEntry("StartEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("StartNorthing", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("EndEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("EndNorthing", "C", 15, 0))
        ElseIf sFormGeomType = "Area" Then
            myATP.Add(New ExportHelper.FieldDefEntry("CentralEasting", "C", 15, 0))
            myATP.Add(New ExportHelper.FieldDefEntry("CentralNorthing", "C", 15, 0))
        End If
    End Sub

    ''' <summary>
    ''' Exports a JFL file as one MIF/MID pair per class in sFolder. It makes one full pass over the
    ''' input per class, writing only lines whose _CLASS matches. It returns False on any exception
    ''' after closing whatever is open. The error is written to the console, and sErrorMsg is left
    ''' untouched.
    ''' </summary>
    Public Function ConvertJFLtoMIDMIF(sJFL As String, sFolder As String, ByRef sErrorMsg As String) As Boolean
        Dim srJFL As StreamReader = Nothing
        Dim swMIF As StreamWriter = Nothing
        Dim swMID As StreamWriter = Nothing
        Dim bIsBrilatec As Boolean = False
        ' The configured company name decides whether the extra geometry columns from
        ' AddGeomExportFields are added.
        If (GetConfigSetting("COMPANY").ToUpper.Contains("BRILATEC")) Then bIsBrilatec = True

        ' Shared delimiter for the MID rows, matching the "Delimiter" declared in the MIF header.
        _sDelimiter = ","

        'load lookup tables etc, get here proper to save reloading it again and again :)
        _myExportHelper.ReadJPGOptions(sFolder)



        Try
            ' The distinct class list comes from a separate read of the JFL before the main reader
            ' is opened.
            Dim myCS As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)
            srJFL = New StreamReader(sJFL)
            For Each myCLS In myCS
                Dim myATP As New List(Of ExportHelper.FieldDefEntry)
                Dim sLine As String
                Dim bFirstPass As Boolean = False

                ' Rewinds to the start so each class scans the whole file. Output files are named
                ' after the class, so an existing pair for that class is overwritten.
                srJFL.BaseStream.Seek(0, SeekOrigin.Begin)
                swMIF = New StreamWriter(sFolder & "\" & myCLS.sClass & ".MIF")
                swMID = New StreamWriter(sFolder & "\" & myCLS.sClass & ".MID")
                Do
                    sLine = srJFL.ReadLine
                    If sLine Is Nothing Then Exit Do
                    Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                    If sClass = myCLS.sClass Then
                        ' The header needs the form's field list, so it is written only once the
                        ' first line of this class is met. A class with no matching lines leaves
                        ' both files empty.
                        If Not bFirstPass Then
                            _myExportHelper.LoadFormDefinition(sClass, myATP)
                            If bIsBrilatec Then AddGeomExportFields(sClass, myATP)
                            Dim sMIFheader As String = OutputMIFheaderFromJSON(myATP)
                            swMIF.WriteLine(sMIFheader)
                            bFirstPass = True
                        End If
                        If ExtractJSONfield("_FOID", sLine) = "DK0000008797" Then
                            Console.WriteLine(sLine)
                        End If
                        ' The MID row and the MIF object are written in step, so row n of the MID
                        ' belongs to object n of the MIF.
                        Dim sMID As String = ConvertSingleLineJSONtoMID(sLine, myATP)
                        swMID.WriteLine(sMID)

                        Dim sMIF As String = ConvertSingleLineJSONtoMIF(ExtractJSONfield("_GEOM", sLine), sClass)
                        swMIF.WriteLine(sMIF)
                    End If
                Loop
                swMID.Close()
                swMIF.Close()
            Next
            srJFL.Close()
            Return True
        Catch ex As Exception
            If Not srJFL Is Nothing Then srJFL.Close()
            If Not swMIF Is Nothing Then swMIF.Close()
            If Not swMID Is Nothing Then swMID.Close()
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region


#Region "pelrito v2 MIF to JFL from MIDMIF to JFL"
    ''' <summary>
    ''' Turns one comma-separated MID row into JSON pairs, matching values to myMIDATP by position.
    ''' The row therefore needs at least as many values as there are columns, or Item throws. Double
    ''' quotes are stripped, and .jpg paths are cut to the bare file name. The value of the _FOID
    ''' column, or of the configured FOID column (compared ignoring case), goes out through sFOID
    ''' instead of the JSON. A Nothing row returns an empty string.
    ''' </summary>
    Private Function ConvertSingleLineMIDtoJSON(myMIDATP As List(Of ExportHelper.FieldDefEntry),
                                        sCSV As String, ByRef sFOID As String)
        'reads a comma separated value
        'need control over how values are converted
        'for now only 1 class allowed at a time
        If sCSV Is Nothing Then Return ""
        Dim sDelimiter As String = ","
        Dim bIsBrilatec As Boolean = False
        ' sFOID is cleared on every call, so a row without a FOID column reports an empty value.
        ' The caller then generates an id.
        sFOID = ""
        Dim myRes As List(Of String) = SafeCSVSplit(sCSV, sDelimiter)
        Dim sJSON As String = ""
        For i As Integer = 0 To myMIDATP.Count - 1
            'if brilatec replace foi with _FOID=
            Dim sFieldName As String = myMIDATP.Item(i).sFieldName
            Dim sValue As String = myRes.Item(i)
            'cleanup QGIS gumph
            sValue = sValue.Replace(Chr(34), "")
            'replace any MAC euro with windows euro
            sValue = ReplaceExtendedChars(sValue)
            If ContainsUnicodeCharacter(sValue) Then ShowError("Not ASCII Character:" & sValue & " in " & sCSV)
            'may need to store _FOID here which is the title field in some customer systems
            If sValue.ToUpper.Contains(".JPG") Then
                With sValue
                    sValue = System.IO.Path.GetFileName(sValue)
                End With
            End If

            If sFieldName = "_FOID" Or
                sFieldName.ToLower = _FoidField.ToLower Then
                sFOID = sValue
            Else
                sJSON &= ExportHelper.mkJSONpair(sFieldName, sValue) & ","
            End If

        Next
        ' Drops the trailing comma left by the loop. With no attribute pairs, the result stays
        ' empty.
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)
        Return sJSON
    End Function

    ''' <summary>
    ''' Reads one MIF object starting at its first line, pulling any vertex lines from srMIF so the
    ''' reader ends just past the object. Matching ignores case. Lines that start no known object,
    ''' such as style lines, return an empty string, and the caller then skips them without using a
    ''' MID row. Multi-part objects come back as several WKT strings joined by "|".
    ''' </summary>
    Private Function ReadMIFgeom(sLine As String, srMIF As StreamReader)
        Dim sWKT As String = ""
        sLine = sLine.Trim.ToLower


        If sLine.StartsWith("region") Then
            Dim mypts As New List(Of dPT3d)
            ' The ring count follows the word "region". For example, "region 2" reads two rings,
            ' each being a count line and then that many "x y" lines. A missing or zero count is
            ' treated as one ring.
            Dim iBnd As Integer = ToInt(sLine.Substring(6))
            If iBnd < 1 Then iBnd = 1
            For i As Integer = 0 To iBnd - 1
                sLine = srMIF.ReadLine
                Dim iNumPts As Integer = ToInt(sLine.Trim)
                For j As Integer = 0 To iNumPts - 1
                    sLine = srMIF.ReadLine
                    sLine = sLine.Trim
                    mypts.Add(New dPT3d(getCSVFieldN(0, sLine, " "),
                                        getCSVFieldN(1, sLine, " "),
                                        0.0))
                Next
                ' Each ring becomes its own closed WKT, so a two-ring region returns two
                ' pipe-joined geometries rather than one polygon with a hole.
                sWKT &= PolyLinetoWKT(mypts, True) & "|"
                mypts.Clear()
            Next
            sWKT = sWKT.Trim("|"c)
        ElseIf sLine.StartsWith("pline") Then
            Dim sLineSplit As Integer = 1
            ' The single form reads the point count as field 1, as in "pline 5". The "multiple"
            ' form reads the section count as field 2, as in "pline multiple 3", and each section
            ' starts with its own count line.
            If Not sLine.Contains("multiple") Then
                Dim mypts As New List(Of dPT3d)
                Dim iNumPts As Integer = getCSVFieldI(1, sLine, " ")
                For j As Integer = 0 To iNumPts - 1
                    sLine = srMIF.ReadLine
                    sLine = sLine.Trim
                    mypts.Add(New dPT3d(getCSVFieldN(0, sLine, " "),
                                        getCSVFieldN(1, sLine, " "),
                                        0.0))

                Next
                sWKT = PolyLinetoWKT(mypts, False)
            Else
                Dim sMultiPLine As String = ""
                Dim mypts As New List(Of dPT3d)
                Dim iSegs As Integer = getCSVFieldI(2, sLine, " ")
                For i As Integer = 1 To iSegs
                    sLine = srMIF.ReadLine.Trim
                    Dim iNumPts As Integer = ToInt(sLine)
                    For j As Integer = 0 To iNumPts - 1
                        sLine = srMIF.ReadLine
                        sLine = sLine.Trim
                        mypts.Add(New dPT3d(getCSVFieldN(0, sLine, " "),
                                            getCSVFieldN(1, sLine, " "),
                                            0.0))

                    Next
                    sMultiPLine &= PolyLinetoWKT(mypts, False) & "|"
                    mypts.Clear()
                Next
                sWKT = sMultiPLine.Trim("|"c)
            End If
        ElseIf sLine.StartsWith("line") Then
            ' A MIF "line x1 y1 x2 y2" holds both ends on one line, so it becomes a two-point open
            ' WKT line without reading further.
            Dim myLineSeg As New List(Of dPT3d)
            Dim myPoint As New dPT3d(getCSVFieldN(1, sLine, " "),
                                   getCSVFieldN(2, sLine, " "), 0)
            myLineSeg.Add(myPoint)
            Dim myPoint2 As New dPT3d(getCSVFieldN(3, sLine, " "),
                        getCSVFieldN(4, sLine, " "), 0)
            myLineSeg.Add(myPoint2)
            sWKT = PolyLinetoWKT(myLineSeg, False)

        ElseIf sLine.StartsWith("point") Then
            Dim myPoint As New dPT3d(getCSVFieldN(1, sLine, " "),
                                   getCSVFieldN(2, sLine, " "), 0)
            sWKT = PTtoWKT(myPoint)
        ElseIf sLine.StartsWith("none") Then
            ' A "none" object still needs a geometry, so it becomes a point at 0,0. This keeps it
            ' paired with its MID row.
            Dim myPoint As New dPT3d(0, 0, 0)
            sWKT = PTtoWKT(myPoint)
        End If
        If sWKT.Contains("()") Then MsgBox("Bad geom:" & sLine)
        Return sWKT
    End Function

    ''' <summary>
    ''' Reads one logical MID row. A line with an odd number of double quotes has an open quoted
    ''' value, so following lines are appended until the count is even or the file ends. The line
    ''' breaks are not put back. For example, 1,"abc followed by def",2 yields 1,"abcdef",2.
    ''' </summary>
    Private Function ReadNextAttribLine(srMID As StreamReader) As String
        'handle bad mdb export with empty field replaced with carriage return LF
        Dim sLine As String = srMID.ReadLine
        If sLine Is Nothing Then Return Nothing
        Dim icount As Integer = getCharCount(sLine, Chr(34))
        If icount = 0 Then Return sLine
        If Not isOdd(icount) Then Return sLine
        Do
            sLine &= srMID.ReadLine
            icount = getCharCount(sLine, Chr(34))
        Loop While isOdd(icount) And Not srMID.EndOfStream
        Return sLine
    End Function

    ''' <summary>
    ''' Imports a MID/MIF pair into a JFL file. The MIF is read line by line: the Columns section
    ''' gives the field names, and after Data each geometry object is matched to the next MID row.
    ''' It returns False when either file is missing. Any exception closes the files, reports the
    ''' MID as locked, and returns False.
    ''' </summary>
    Public Function ConvertMIDMIFtoJFL(sMID As String, sJFL As String, sUser As String) As Boolean
        _sDefaultClass = GetConfigSetting("IMPORTCSVFEATURE")
        _FoidField = GetConfigSetting("IMPORTCSVFOIDFIELD")

        ' Start of the running number used for records whose row has no FOID value.
        Dim iLastFoid As Long = GenerateStartingFOID()

        If _sDefaultClass = "" Then
            _sDefaultClass = Path.GetFileNameWithoutExtension(sMID)
            'check there is no "_CLASS" Field....pleanty of documentation in the maps
        End If

        Dim sMIF As String = Path.ChangeExtension(sMID, ".MIF")
        If Not File.Exists(sMID) Or Not File.Exists(sMIF) Then Return False

        Dim srMID As StreamReader = Nothing
        Dim srMIF As StreamReader = Nothing
        Dim swJFL As StreamWriter = Nothing
        Try

            srMID = New StreamReader(sMID)
            srMIF = New StreamReader(sMIF)

            swJFL = New StreamWriter(sJFL)
            Dim sClass As String = _sDefaultClass
            Dim sheader As String = ExportHelper.mkJobHeader(Path.GetFileNameWithoutExtension(sJFL), sUser, "")
            swJFL.WriteLine(sheader)

            Dim sLineMIF As String
            Dim sFOID As String = ""

            Dim bInColSection As Boolean = False
            Dim bInDataSection As Boolean = False
            Dim myATP As New List(Of ExportHelper.FieldDefEntry)

            Do
                sLineMIF = srMIF.ReadLine
                If sLineMIF Is Nothing Then Exit Do
                ' Section names are matched case-sensitively at the start of the line. Only the
                ' first word of each column line is kept; the type and size are ignored, so fields
                ' carry an empty type.
                If sLineMIF.StartsWith("Columns") Then
                    bInColSection = True
                ElseIf sLineMIF.StartsWith("Data") Then
                    bInColSection = False
                    bInDataSection = True
                ElseIf bInColSection Then
                    Dim sFieldName As String = getCSVField(0, Trim(sLineMIF), " ")
                    myATP.Add(New ExportHelper.FieldDefEntry(sFieldName, "", 0, 0))
                ElseIf bInDataSection Then
                    Dim sKMLGeom As String = ""
                    Dim vMIFGeom As Object = ReadMIFgeom(sLineMIF, srMIF)

                    ' An empty geometry means the line was not an object, such as a style line. No
                    ' MID row is read for it, which keeps the two files aligned.
                    If vMIFGeom <> "" Then
                        Dim sLine As String = ReadNextAttribLine(srMID)
                        If Not sLine Is Nothing Then
                            'need to iterate successfully using sLine attributes for each geom part
                            Dim icount As Integer = getCharCount(vMIFGeom, "|")
                            For i As Integer = 0 To icount

                                Dim sMIFGeomPart As String = getCSVField(i, vMIFGeom, "|")
                                ' Called once per part, so the FOID is re-read for each part. With
                                ' no FOID column, each part gets a different generated id.
                                Dim sCSV As String = ConvertSingleLineMIDtoJSON(myATP, sLine, sFOID)
                                'built json _geom field
                                Dim sStyle As String
                                Dim sClassname As String = sClass
                                sStyle = ExportHelper.FindAppropiateStyle(sClassname, "NA")
                                If sFOID = "" Then
                                    sFOID = iLastFoid.ToString
                                    iLastFoid += 1
                                End If
                                ' Each record starts with the _CLASS, _FOID, _GEOM and _STYLE
                                ' pairs, and every record line ends with a comma.
                                Dim sJSON As String = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & _
                                                            ExportHelper.mkJSONpair("_FOID", sFOID) & "," & _
                                                            ExportHelper.mkJSONpair("_GEOM", sMIFGeomPart) & "," & _
                                                            ExportHelper.mkJSONpair("_STYLE", sStyle) & "," & sCSV & "}" & ","
                                swJFL.WriteLine(sJSON)
                            Next
                            'all passed so write out converted file
                        End If
                    End If


                End If
            Loop
            srMIF.Close()
            srMID.Close()
            swJFL.Close()
            Return True
        Catch ex As Exception
            If Not srMIF Is Nothing Then srMIF.Close()
            If Not srMID Is Nothing Then srMID.Close()
            If Not swJFL Is Nothing Then swJFL.Close()
            AddProgress(sMID & " is Locked, unable to convert at this time")
            Return False
        End Try

    End Function


#End Region


#Region "pelrito v2 - KML export (2 way) services - GOOGLE"
    ''' <summary>
    ''' Converts an easting/northing to latitude/longitude and builds a viewer link. The company and
    ''' token come from configuration, the coordinates are given to six decimals, and the distance
    ''' is fixed at 100. When the GPS projection is "ITM", the GPS coordinate-system setting is
    ''' changed first, as a side effect that persists beyond this call.
    ''' </summary>
    Private Function BuildEXURL(sEasting As String, sNorthing As String) As String
        Dim myENZ As New dPT3d(0, 0, 0)
        Dim myGEOM As New dPT3d(ToDouble(sEasting), ToDouble(sNorthing), 0)

        If GetConfigSetting("GPSPROJECTION") = "ITM" Then SetConfigSetting("GPSCOORDSYS", "Integrated Ireland ITM")
        myENZ = quickENtoLatLng(myGEOM)
        Dim sEXURL As String = "https://portal.example/Dev/MXviewer.html?"
        sEXURL &= "company=" & GetConfigSetting("EXPORTCOMPANY")
        sEXURL &= "&token=" & GetConfigSetting("COMPANYTOKEN")
        sEXURL &= "&lat=" & myENZ.Y.ToString("0.000000")
        sEXURL &= "&lng=" & myENZ.X.ToString("0.000000")
        sEXURL &= "&dist=100"
        Return sEXURL
    End Function

    ''' <summary>
    ''' Builds one KML Placemark from a single JSON record. The name is class plus FOID. Every field
    ''' except _GEOM becomes a row in an HTML table inside CDATA, and _GEOM is converted through
    ''' myCoordSys into KML coordinates. A point with a negative northing makes the whole method
    ''' return an empty string, so callers append nothing for it.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoKMLplacemark(ByRef myCoordSys As DesktopCoordSysConverter, sJSON As String) As String
        '_STYLE:"green,star,arrow,cross,plus,diamond,house,school","red    +"
        'check joblogadd when converting multiline json
        Dim sKMLCoordinates As String = ""
        Dim myFields As List(Of String) = ExtractJSONFieldNames(sJSON)
        Dim sClass As String = ExtractJSONfield("_CLASS", sJSON)
        Dim sFOID As String = ExtractJSONfield("_FOID", sJSON)
        Dim sExtendedStyle As String = ExtractJSONfield("_STYLE", sJSON)
        'definitions for several geom types
        Dim sGeomType As String = ""
        Dim sOUTER As String = ""
        Dim sCLOSE As String = ""

        'prepare header stuf placemark,description,attribs,style,end attribs,end description
        Dim sKMLPlacemark As String = "<Placemark>" & Environment.NewLine &
            "<name>" & sClass & " " & sFOID & "</name>" & Environment.NewLine &
            "<description>" & Environment.NewLine & "<![CDATA[<table border=" & Chr(34) & "0" & Chr(34) & " width=480>" & Environment.NewLine

        ' ExUrl is not in the JSON, so its value starts empty. The branch below fills it from the
        ' geometry.
        If GetConfigSetting("ADDEXURLFIELD") = "1" Then myFields.Add("ExUrl")
        For Each sFieldName As String In myFields
            Dim sValue As String = ExtractJSONfield(sFieldName, sJSON).Trim
            Dim bHandledAsSpecialCase As Boolean = False
            'check if it has .jpg
            If sValue.ToUpper.IndexOf(".JPG") > 0 Then
                sValue = _myExportHelper.ExpandPathToJPG(sValue)
                If Not sValue.ToLower.StartsWith("http") Then
                    sValue = "images\" & sValue.ToLower
                End If
                sValue = "<img src = " & Chr(34) & sValue & Chr(34) & " width=" & Chr(34) & "240" & Chr(34) & "></img>"
            ElseIf sFieldName = "ExUrl" Then
                Dim sEasting As String = CalulateGeometryField("CentralEasting", ExtractJSONfield("_GEOM", sJSON), sValue)
                Dim sNorthing As String = CalulateGeometryField("CentralNorthing", ExtractJSONfield("_GEOM", sJSON), sValue)
                sValue = BuildEXURL(sEasting, sNorthing)


            ElseIf sFieldName = "_GEOM" Then

                'add geom export option....handles point,line,pline,spline,polygon
                If sValue.StartsWith("POINT") Then
                    'pt loaded already from above extract attribute
                    Dim myPt As dPT3d = WKTtoPT(sValue)
                    'test for antartica
                    If myPt.Y < 0 Then
                        Return ""
                    End If
                    Dim dLat As Double = 0
                    Dim dLng As Double = 0
                    Dim dAlt As Double
                    myCoordSys.ENZtoLatLngAlt(myPt.X, myPt.Y, myPt.Z, dLat, dLng, dAlt)
                    ' KML expects longitude before latitude, and altitude is always written as 0.
                    sKMLCoordinates = dLng.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0"
                    sGeomType = "Point"
                ElseIf sValue.StartsWith("LINESTRING") Then
                    Dim myPts As New List(Of dPT3d)
                    WKTtoPTS(sValue, myPts)
                    sKMLCoordinates = ""
                    For Each myPt As dPT3d In myPts
                        Dim dLat As Double = 0
                        Dim dLng As Double = 0
                        Dim dAlt As Double
                        myCoordSys.ENZtoLatLngAlt(myPt.X, myPt.Y, myPt.Z, dLat, dLng, dAlt)
                        sKMLCoordinates &= dLng.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0 " & Environment.NewLine
                    Next
                    sGeomType = "LineString"
                ElseIf sValue.StartsWith("POLYGON") Then
                    ' All vertices go into one outer ring. Extra rings are not written.
                    Dim myPts As New List(Of dPT3d)
                    WKTtoPTS(sValue, myPts)
                    sOUTER = "<outerBoundaryIs>" & Environment.NewLine & "<LinearRing>" & Environment.NewLine
                    sCLOSE = "</LinearRing>" & Environment.NewLine & "</outerBoundaryIs>" & Environment.NewLine
                    sKMLCoordinates = ""
                    For Each myPt As dPT3d In myPts
                        Dim dLat As Double = 0
                        Dim dLng As Double = 0
                        Dim dAlt As Double
                        myCoordSys.ENZtoLatLngAlt(myPt.X, myPt.Y, myPt.Z, dLat, dLng, dAlt)
                        sKMLCoordinates &= dLng.ToString("0.000000") & "," & dLat.ToString("0.000000") & ",0 " & Environment.NewLine
                    Next
                    sGeomType = "Polygon"
                End If
                bHandledAsSpecialCase = True
            End If

            'add regular "<tr><td>" & sFieldName & "</td><tdbgcolor="ffcccc">" & sValue & "</td></tr>" & Environment.NewLine
            If Not bHandledAsSpecialCase Then
                sKMLPlacemark &= "<tr><td>" & sFieldName & "</td><td><b>" & sValue & "</td></tr>" & Environment.NewLine
            End If
        Next


        ' The pin colour is the first comma-separated part of _STYLE. For example, "red,star"
        ' gives "redPin", and an empty style gives "yellowPin". A class starting with "mx" always
        ' uses the "globe" style.
        Dim sColour As String = getCSVField(0, sExtendedStyle, ",").ToLower
        If sColour = "" Then sColour = "yellow"
        Dim sStyle As String = sColour & "Pin"
        If sClass.ToLower.StartsWith("mx") Then sStyle = "globe"

        sKMLPlacemark &= "</table>" & Environment.NewLine & "]]>" & Environment.NewLine & "</description>"
        sKMLPlacemark &= "<styleUrl>#" & sStyle & "</styleUrl>" & Environment.NewLine &
                    "<" & sGeomType & ">" & Environment.NewLine & sOUTER & "<coordinates>" & sKMLCoordinates & "</coordinates>" & Environment.NewLine & sCLOSE & "</" & sGeomType & ">" & Environment.NewLine &
                    "</Placemark>" & Environment.NewLine
        Return sKMLPlacemark
    End Function

    ''' <summary>
    ''' Unpacks a KMZ into a KMZ folder under the temp folder, overwriting earlier contents. Entries
    ''' whose full path would fall outside that folder are skipped. It returns the path
    ''' tmp\tmp_google.kml inside it, which is the layout mkKMZ writes. Any failure returns an empty
    ''' string.
    ''' </summary>
    Private Function UnpackKMZ(sKMZ As String) As String
        'get the data from the overlay file
        Dim sUnzipped As String = GetTempFolder() & "\" & "KMZ"
        Directory.CreateDirectory(sUnzipped)
        Try
            Using myFile As ZipFile = New ZipFile(sKMZ)
                Dim sBase As String = Path.GetFullPath(sUnzipped).TrimEnd("\"c, Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                For Each myEntry As ZipEntry In myFile
                    Dim sTarget As String = Path.GetFullPath(Path.Combine(sUnzipped, myEntry.FileName))
                    If Not sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Continue For
                    myEntry.Extract(sUnzipped, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
        Catch
            Return ""
        End Try
        Return sUnzipped & "\tmp\tmp_google.kml"
    End Function

    ''' <summary>
    ''' Replaces the KML file at sKMZ with a KMZ at the same path. The KML is copied to the temp
    ''' folder first, because the original path is deleted and reused for the archive. The archive
    ''' holds the KML under tmp and every file of the Icons folder beside sKMZ under Icons. That
    ''' folder must exist, or GetFiles throws and False is returned.
    ''' </summary>
    Private Function mkKMZ(sKMZ As String) As Boolean
        'assumes \Icons directory and icons already extracted
        Dim sIcons As String = Path.GetDirectoryName(sKMZ) & "\Icons"
        Dim sKML As String = GetTempFolder() & "\tmp_google.kml"
        CopyFile(sKMZ, sKML)
        Try
            DeleteFile(sKMZ)
            Dim myFile As ZipFile = New ZipFile(sKMZ)
            myFile.AddFile(sKML, "\tmp")
            myFile.AddFiles(Directory.GetFiles(sIcons), "\Icons")
            myFile.Save()
        Catch ex As Exception
            Console.Write(ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the KMZ named by REFLECTKML in the .info file beside the JFL and returns its KML
    ''' content. It keeps only the text from the first "&lt;Folder&gt;" through the last
    ''' "&lt;/Folder&gt;", ready to embed in another document. A missing file, setting or tags gives
    ''' an empty string.
    ''' </summary>
    Private Function GetReflectivitySurveySection(sJFL As String) As String
        Dim sInfoFile As String = Path.ChangeExtension(sJFL, "info")
        If Not File.Exists(sInfoFile) Then Return ""
        Dim sReflectivitySurveyKMZ As String = pelritoUtils.GetSetting("REFLECTKML",
                                                          sInfoFile, "")
        If sReflectivitySurveyKMZ = "" Then Return ""
        'unpack the kmz file
        Dim sReflectivityKML As String = UnpackKMZ(sReflectivitySurveyKMZ)
        'load the kml file
        Dim sReflectivitySection As String = ReadCompleteFile(sReflectivityKML)
        Dim iStart As Integer = sReflectivitySection.IndexOf("<Folder>")
        Dim iStop As Integer = sReflectivitySection.LastIndexOf("</Folder>")
        If iStart <= 0 Or iStop <= 0 Then Return ""
        ' Adding 9, the length of "</Folder>", keeps the closing tag. For example, with iStart 100
        ' and iStop 500, 409 characters are taken.
        sReflectivitySection = sReflectivitySection.Substring(iStart, iStop - iStart + 9)
        Return sReflectivitySection
    End Function

    ''' <summary>
    ''' Builds one GPStrack JSON record whose LINESTRING comes from the $GPGGA lines of a log. Each
    ''' vertex is taken from fields 1 and 2 of the text from "*" onward. The FOID is "GPS" plus
    ''' field 1 of the first such line.
    ''' </summary>
    Private Function LoadLOGasJSON(sLOG As String) As String
        If Not File.Exists(sLOG) Then Return ""

        Dim srLOG As StreamReader = New StreamReader(sLOG)
        Dim sLine As String = ""
        Dim sFOID As String = ""
        Dim sWKT As String = ""
        Dim sJSON As String = ""
        sWKT = "LINESTRING("
        Do
            sLine = srLOG.ReadLine
            If sLine Is Nothing Then Exit Do
            If sLine.StartsWith("$GPGGA") Then
                Dim iNMEAStart As Integer = sLine.IndexOf("*")
                If iNMEAStart > 0 Then
                    Dim sNMEAPart As String = sLine.Substring(iNMEAStart)
                    Dim dE As Double = getCSVFieldN(1, sNMEAPart, ",")
                    Dim dN As Double = getCSVFieldN(2, sNMEAPart, ",")
                    sWKT &= dE.ToString("0.000") & " " & dN.ToString("0.000") & ","
                    If sFOID = "" Then sFOID = "GPS" & getCSVFieldN(1, sLine, ",")
                End If
            End If
        Loop
        srLOG.Close()
        'bail out if there is no track data
        If sWKT.Length < 20 Then Return ""
        ' Swaps the last comma for the closing bracket.
        sWKT = sWKT.Substring(0, sWKT.Length - 1) & ")"
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", "GPStrack") & "," &
                        ExportHelper.mkJSONpair("_FOID", sFOID) & "," &
                        ExportHelper.mkJSONpair("_GEOM", sWKT) & "},"
        Return sJSON
    End Function

    ''' <summary>
    ''' Wraps the track from the log file beside the JFL in a GPSTracks KML Folder, using the same
    ''' placemark builder as the features. A missing log or an empty track returns an empty string
    ''' rather than an empty folder.
    ''' </summary>
    Private Function GetGPSVideoTrack(sJFL As String, myCoordSys As DesktopCoordSysConverter) As String
        Dim sLogFile As String = Path.ChangeExtension(sJFL, "log")
        If Not File.Exists(sLogFile) Then Return ""
        Dim sGPSTrackSection As String = ""
        sGPSTrackSection &= "<Folder>" & Environment.NewLine &
            "  <name>GPSTracks</name>" & Environment.NewLine &
            "<open>0</open>" & Environment.NewLine &
            "  <visibility>1</visibility>" & Environment.NewLine

        'parse trk file to extract geom
        Dim sJSON As String = LoadLOGasJSON(sLogFile)
        If sJSON = "" Then Return ""
        Dim sKMLPlacemark As String = ConvertSingleLineJSONtoKMLplacemark(myCoordSys, sJSON)
        sGPSTrackSection &= sKMLPlacemark

        'build kml placemark

        sGPSTrackSection &= "</Folder>" & Environment.NewLine
        Return sGPSTrackSection
    End Function

#End Region


End Class
