' Converts a CSV file into a JFL file: a job header line, then one JSON object per line, each
' carrying _CLASS, _FOID, _GEOM and _STYLE pairs followed by the remaining columns.
' ConvertCSVtoJFL reads the file line by line, tracks section banners and header rows, and passes
' each data row with the current header to ConvertSingleLineCSVtoJSON. That function maps known
' column names to identity, class, style and geometry, converting latitude/longitude to
' eastings/northings. Fields shared between the two carry per-run state: the ConnectPlus flag, the
' current section name and a null-coordinate count that GetAnyConversionWarning reports. HAPMS
' section rows are skipped in the main pass; after the writer is closed, AppendHAPMSSections
' rereads both files and appends start and end tick lines for matching routes.
Imports System.Data.SqlClient
Imports System.IO
Imports Ionic.Zip
Imports pelrito.MXD
Imports pelrito.pelritoPostGIS
Imports pelritoDesktopCoordSys.DesktopCoordSysConverter
Imports pelritoUtils
Imports pelritoMaths
Imports tcl
Imports svg

Partial Public Class JFLtoASCII
    Public Event eProgress As eProgressEventHandler

    ''' <summary>
    ''' Instance helper, used here only for GetFormGeomType; the style and JSON helpers are called
    ''' on the ExportHelper type itself.
    ''' </summary>
    Private _myExportHelper As New ExportHelper

    Private _bExportHyperLinks As Boolean = False
    Private _sDelimiter As String = ","

    Private _dDXFTextHeight As Double

    Private _sConversionWarning As String = ""
    ''' <summary>
    ''' Count of rows in the current conversion whose geometry stayed at the POINT(0 0) default;
    ''' ConvertCSVtoJFL resets it and turns it into the warning text.
    ''' </summary>
    Private _iNullCoordPointsEncountered As Integer = 0
    Private _gLineWalking As Boolean = False
    Private _gRoadRating As Boolean = False

    Private _dDXFRotation As Double = 0
    Private _bCommitLookups As Boolean = True
    Private _bISESB As Boolean = False
    Private _bIncludeFieldNames As Boolean = False
    Private _bIncludeNodeLayer As Boolean = True
    Private _iDXFPointAnnoStyle As Integer = 2
    Private _bIgnoreDXFText As Boolean = False
    Private _bAPPENDDXFGEOMTYPE As Boolean = False

    ''' <summary>
    ''' Set from the section banner line seen most recently (Condition, Defect, HAPMS, MarkerPost or
    ''' empty); it drives the SubAsset class suffix, the MarkerPost handling and the skipping of
    ''' HAPMS rows.
    ''' </summary>
    Private _sCSVImportSectionName As String = ""

    ''' <summary>
    ''' Reset at the start of each conversion and set by the first row that has a MULTIPOINT EMPTY
    ''' column, so the ConnectPlus post-processing then applies to every later row of the same file.
    ''' </summary>
    Private _bIsConnectPlus As Boolean = False
    Private _bExportToFormSpec As Boolean = False
    Private _bUseSingleCADLayer As Boolean = False
    Private _bRemoveCSVFieldNameSpaces As Boolean = False
    Private _bRemove2DLayerPrefix As Boolean = False


    Private _bIgnoreDXFFill As Boolean = False

    ''' <summary>
    ''' When True, a column matching the configured FOID field is also kept as an ordinary
    ''' attribute, in addition to supplying _FOID.
    ''' </summary>
    Private _bDuplicateFOIDonImport As Boolean = True
    Private _sFoidCompanyPrefix As String = ""
    Private _sDXFTextDelim As String = " "
    Private _gColourByEntity As Boolean = False

    ''' <summary>
    ''' Raises eProgress for listeners; ConvertCSVtoJFL uses it only to report an input file it
    ''' could not open.
    ''' </summary>
    Private Sub AddProgress(ByVal sMsg As String)
        RaiseEvent eProgress(sMsg)
    End Sub

    ''' <summary>
    ''' Strips double quotes and turns commas inside quoted runs into semicolons, so a later split
    ''' on comma keeps quoted values whole; for example a,"b,c",d becomes a,b;c,d. Only commas are
    ''' protected in this way.
    ''' </summary>
    Private Function RemoveQuotes(ByVal sCSV As String) As String
        Dim bInQuotes As Boolean = False
        ' Unquoted lines are returned unchanged without rebuilding the string.
        If sCSV.Contains(Chr(34)) = False Then Return sCSV

        Dim sLen As Integer = sCSV.Length
        Dim sOut As String = ""
        For i = 0 To sLen - 1
            Dim sC As String = sCSV.Substring(i, 1)
            If sC = Chr(34) Then
                ' A doubled quote toggles twice, so it produces no output and leaves the quote
                ' state as it was.
                bInQuotes = Not (bInQuotes)
            Else
                If bInQuotes And sC = "," Then sC = ";"
                sOut = sOut & sC
            End If
        Next
        Return sOut
    End Function

    ''' <summary>
    ''' Converts LINESTRING or POINT WKT whose coordinates look like degrees into eastings/northings
    ''' through quickLatLngtoEN; any other geometry type is returned untouched.
    ''' </summary>
    Private Function ProcessLatLngGeom(ByVal sGEOM As String) As String
        If sGEOM.StartsWith("LINESTRING") Then
            Dim pts As New List(Of dPT3d)
            WKTtoPTS(sGEOM, pts)
            Dim ptsOut As New List(Of dPT3d)
            For Each pt As dPT3d In pts
                Dim dx As Double = 0
                Dim dy As Double = 0

                ' Vertices are treated as degrees only when both |X| and |Y| are below 360;
                ' vertices outside that range are left out of the converted line.
                If Math.Abs(pt.X) < 360 And Math.Abs(pt.Y) < 360 Then
                    Dim ptLL As New dPT3d(ToDouble(pt.X), ToDouble(pt.Y), pt.Z)
                    Dim ptEN As dPT3d
                    ptEN = quickLatLngtoEN(ptLL)
                    ptsOut.Add(ptEN)
                End If
            Next
            ' If no vertex qualified, the original WKT string is returned as it came in.
            If (ptsOut.Count > 0) Then
                sGEOM = PolyLinetoWKT(ptsOut, False)
            End If
        ElseIf sGEOM.StartsWith("POINT") Then
            ' The point is parsed from the WKT text; a point outside the degree range keeps its
            ' original WKT.
            Dim pt As New dPT3d(sGEOM)
            If Math.Abs(pt.X) < 360 And Math.Abs(pt.Y) < 360 Then
                Dim ptLL As New dPT3d(ToDouble(pt.X), ToDouble(pt.Y), pt.Z)
                Dim ptEN As dPT3d
                ptEN = quickLatLngtoEN(ptLL)

                sGEOM = ptEN.asWKT
            End If
        End If
        Return sGEOM

    End Function

    Private Function mkFOIDPrefix(ByVal sCompany As String, ByVal sClass As String) As String
        Return sCompany & "-" & sClass
    End Function

    ''' <summary>
    ''' Builds one JFL JSON line (ending in "},") from a CSV row. It uses the header for column
    ''' names, the counter value as the default FOID, POINT(0 0) as the default geometry and
    ''' _sDefaultClass as the default class. It returns an empty string for ConnectPlus rows that
    ''' have no geometry.
    ''' </summary>
    Private Function ConvertSingleLineCSVtoJSON(ByVal sHeader As String(), ByVal iNextFOID As Long, ByVal sCSV As String, ByVal sDelimiter As String) As Object
        Dim bCSVisQuoted As Boolean = False

        Dim sFoid As String = iNextFOID.ToString
        Dim sGEOM As String = "POINT(0 0)"
        Dim sFeature As String = _sDefaultClass

        If _sFoidCompanyPrefix <> "" Then
            sFoid = mkFOIDPrefix(_sFoidCompanyPrefix, _sDefaultClass) & "-" & sFoid
        End If

        Dim sJSON As String = ""

        ' A row that still contains Unicode after replacement is reported to the user, but it is
        ' still converted.
        sCSV = ReplaceExtendedChars(sCSV)
        If ContainsUnicodeCharacter(sCSV) Then
            ShowError("Problem CSV Line:" & sCSV)
        End If
        ' After this, commas that were inside quotes are semicolons; only the _GEOM, _STYLE and
        ' ConnectPlus geometry columns turn them back into commas.
        If sCSV.Contains(Chr(34)) Then
            sCSV = RemoveQuotes(sCSV)
            bCSVisQuoted = True
        End If
        ' CChar uses only the first character of the delimiter, which suits the single-character
        ' comma or tab chosen by ConvertCSVtoJFL.
        Dim sValues As String() = sCSV.Split(CChar(sDelimiter))


        Dim sEasting As String = ""
        Dim sNorthing As String = ""
        Dim sElev As String = ""
        Dim sX1 As String = ""
        Dim sY1 As String
        Dim sX2 As String = ""
        Dim sY2 As String = ""
        Dim sLatitude As String = ""
        Dim sLongitude As String = ""
        Dim sAltitude As String
        Dim sStyle As String = ""

        For i = 0 To sHeader.Count - 1
            Dim sFldName As String = sHeader(i)
            Dim sFldValue As String = ""
            ' A row shorter than the header gives empty values for the missing trailing columns;
            ' values beyond the header are ignored.
            If i < sValues.Length Then sFldValue = sValues(i)
            If sFldName = "" Then Continue For
            Dim sFldNameUPPER As String = sFldName.ToUpper
            ' An FOID column replaces the generated value outright, including any company prefix
            ' applied above.
            If sFldName = "_FOID" Or sFldName = _FoidField Or sFldName = "gid" Or sFldName = "FOID" Then
                sFoid = sFldValue
                If sFldName = _FoidField And _bDuplicateFOIDonImport Then
                    sJSON = sJSON & mkJSONpair(sFldName, sFldValue) & ","
                End If
            ElseIf sFldName = "_GEOM" Or sFldName = "GEOM" Then
                sGEOM = sFldValue
                sGEOM = sGEOM.Replace(";", ",")
            ElseIf sFldName = "MULTIPOINT EMPTY" Or sFldName = "MULTIPOINT_EMPTY" Then
                ' it's a connectPlus(2.0) file use that field as geometry source..
                _bIsConnectPlus = True
                ' The default POINT(0 0) is 10 characters, so this column is used only while no
                ' longer geometry has already been set by an earlier column.
                If sGEOM.Length > 16 Then
                    Continue For
                Else
                    sGEOM = sFldValue
                    sGEOM = sGEOM.Replace(";", ",")
                    If sGEOM.StartsWith("MULTILINESTRING ZM ") Then sGEOM = sGEOM.Replace("MULTILINESTRING ZM ", "LINESTRING")
                    If sGEOM.StartsWith("MULTILINESTRING") Then sGEOM = sGEOM.Replace("MULTILINESTRING", "LINESTRING")
                    If sGEOM.StartsWith("MULTIPOINT ZM") Then sGEOM = sGEOM.Replace("MULTIPOINT ZM ", "POINT")
                    If sGEOM.StartsWith("POINTSTRING") Then sGEOM = sGEOM.Replace("POINTSTRING", "POINT")
                    If sGEOM.StartsWith("MULTIPOINT EMPTY") Then sGEOM = ""
                    sGEOM = sGEOM.Replace(", ", ",")
                    sGEOM = sGEOM.Replace("((", "(")
                    sGEOM = ProcessLatLngGeom(sGEOM)
                End If
            ElseIf sFldName = "GEOM" Or sFldName = "MULTIPOINT EMPTY" Then
                'a Join of Connect + GSD...
                sGEOM = sFldValue
                sGEOM = sGEOM.Replace(";", ",")
                Dim bIsConnectPlus As Boolean = True
                If sGEOM.StartsWith("MULTILINESTRING ZM ") Then sGEOM = sGEOM.Replace("MULTILINESTRING ZM ", "LINESTRING")
                If sGEOM.StartsWith("MULTILINESTRING") Then sGEOM = sGEOM.Replace("MULTILINESTRING", "LINESTRING")
                If sGEOM.StartsWith("POINTSTRING") Then sGEOM = sGEOM.Replace("POINTSTRING", "POINT")
                sGEOM = sGEOM.Replace("((", "(")
                sGEOM = ProcessLatLngGeom(sGEOM)
            ElseIf sFldName = "_CLASS" Or sFldName = "Feature" Then
                sFeature = sFldValue
            ElseIf sFldName = "SubAsset" Then
                ' The class is the trimmed text before the first hyphen, with the section name
                ' appended; for example a SubAsset value of Gully - Kerb in the Defect section
                ' gives Gully_Defect.
                sFeature = sFldValue
                If sFldValue.Contains("-") Then
                    sFeature = getCSVField(0, sFldValue, "-").Trim
                End If
                If _sCSVImportSectionName <> "" Then
                    sFeature = sFeature & "_" & _sCSVImportSectionName
                End If


            ElseIf sFldName = "_STYLE" Then
                sStyle = sFldValue.Replace(";", ",")

            ElseIf sFldNameUPPER = "EASTING" Or sFldNameUPPER = "X" Or sFldNameUPPER = "XPOS" Or sFldNameUPPER = "ITM E" Then
                sEasting = sFldValue
            ElseIf sFldNameUPPER = "NORTHING" Or sFldNameUPPER = "Y" Or sFldNameUPPER = "YPOS" Or sFldNameUPPER = "ITM N" Then
                sNorthing = sFldValue
            ElseIf sFldNameUPPER = "LAT" Then
                sLatitude = sFldValue
            ElseIf sFldNameUPPER = "LONG" Then
                sLongitude = sFldValue
            ElseIf sFldNameUPPER = "LATITUDE" Then
                sLatitude = sFldValue
            ElseIf sFldNameUPPER = "LONGITUDE" Then
                sLongitude = sFldValue
            ElseIf sFldNameUPPER = "ALTITUDE" Then
                sAltitude = sFldValue


            ElseIf sFldNameUPPER = "LEVEL" Or sFldNameUPPER = "Z" Then
                sElev = sFldValue
            ElseIf sFldNameUPPER = "X1" Or sFldNameUPPER = "EASTING START" Or sFldNameUPPER = "EASTING_START" Then
                sX1 = sFldValue
            ElseIf sFldNameUPPER = "Y1" Or sFldNameUPPER = "NORTHING START" Or sFldNameUPPER = "NORTHING_START" Then
                sY1 = sFldValue
            ElseIf sFldNameUPPER = "X2" Or sFldNameUPPER = "EASTING END" Or sFldNameUPPER = "EASTING_END" Then
                sX2 = sFldValue
            ElseIf sFldNameUPPER = "Y2" Or sFldNameUPPER = "NORTHING END" Or sFldNameUPPER = "NORTHING_END" Then
                ' The line geometry is built when the Y2 column is reached, so X1, Y1 and X2 must
                ' come earlier in the header; for example 100, 200, 150, 260 give LINESTRING(100
                ' 200,150 260). Easting and northing are cleared so that the point logic below
                ' cannot override the line.
                sY2 = sFldValue
                If sX1 <> "" And sX2 <> "" Then
                    sGEOM = "LINESTRING(" & sX1 & " " & sY1 & "," & sX2 & " " & sY2 & ")"
                End If
                sEasting = ""
                sNorthing = ""
            ElseIf sFldName = "wkt_geom" Then
                ' Upper-casing and closing the gap turn Point (1 2) into POINT(1 2).
                sGEOM = sFldValue.ToUpper
                sGEOM = sGEOM.Replace(" (", "(")
            Else
                ' Photo paths are reduced to the bare file name.
                If sFldValue.ToUpper.EndsWith(".JPG") Then sFldValue = System.IO.Path.GetFileName(sFldValue)
                ' Unrecognised columns become attributes, with the key written bare as the header
                ' gives it and the value in quotes.
                sJSON = sJSON & sFldName & ":" & Chr(34) & sFldValue & Chr(34) & ","
            End If
        Next
        ' Latitude and longitude take precedence over any easting/northing columns; a missing
        ' altitude defaults to 50, and the results are formatted to three decimals.
        If sLatitude <> "" And sLongitude <> "" Then
            If sAltitude = "" Then sAltitude = "50"
            Dim ptEN As dPT3d = quickLatLngtoEN(New dPT3d(ToDouble(sLongitude), ToDouble(sLatitude), CDbl(sAltitude)))
            sEasting = ptEN.X.ToString("0.000")
            sNorthing = ptEN.Y.ToString("0.000")
            sElev = ptEN.Z.ToString("0.000")
        End If


        ' A point from easting/northing overrides any _GEOM or wkt_geom value; for example E
        ' 123.4, N 567.8 and level 9 give POINT(123.4 567.8) and then POINT(123.4 567.8 9).
        If sEasting <> "" And sNorthing <> "" Then
            sGEOM = "POINT(" & sEasting & " " & sNorthing & ")"
            If sElev <> "" Then
                sGEOM = sGEOM.Trim(")"c) & " " & sElev & ")"
            End If

        End If

        ' Removes the trailing comma left by the attribute loop.
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)
        Dim sClassFilename As String = ""
        Dim sClassStyle As String = ExportHelper.FindAppropiateStyle(sFeature, sClassFilename)
        ' An explicit _STYLE column wins over the style looked up for the class.
        If sStyle = "" Then sStyle = sClassStyle
        If _bIsConnectPlus Then
            sJSON = sJSON.Replace("ASSET_CONDITION_ID", "CONDITION_SCORE")
            sJSON = sJSON.Replace("SI_DEFECT_ID", "DEFECT_TYPE")
            Dim sCondScore As String = ExtractJSONfield("CONDITION_SCORE", sJSON)
            ' The condition score keeps only its first character; for example 3.5 becomes 3.
            If sCondScore.Length > 1 Then
                sJSON = UpdateJSONField("CONDITION_SCORE", sCondScore.Substring(0, 1), sJSON)
            End If
            If _sCSVImportSectionName = "MarkerPost" Then
                sFeature = "MarkerPost"
                ' MarkerPost rows take their identity from the ESRI_MARKERPOST attribute rather
                ' than from the counter or an FOID column.
                sFoid = "CP-MP-" & ExtractJSONfield("ESRI_MARKERPOST", sJSON)
                sStyle = ExportHelper.FindAppropiateStyle(sFeature, sClassFilename)
            End If
            ' A point geometry for a class whose form is Linear gets its type word changed to
            ' LINESTRING, with the coordinates left as they are.
            If _myExportHelper.GetFormGeomType(sFeature) = "Linear" And sGEOM.StartsWith("POINT") Then
                sGEOM = sGEOM.Replace("POINT", "LINESTRING")
            End If

        End If
        ' The four reserved pairs always come first; the trailing comma after sJSON is empty-safe
        ' only when attributes exist, and each line ends in "},".
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sFeature) & "," & ExportHelper.mkJSONpair("_FOID", sFoid) & "," & ExportHelper.mkJSONpair("_GEOM", sGEOM) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "," & sJSON & "},"
        If sClassFilename <> "" Then
            ExportHelper.RestyleOnAttribute(sJSON, sClassFilename, sFeature)
        End If
        If _bIsConnectPlus And sGEOM = "" Then Return ""
        ' Counts only rows that kept the untouched default geometry.
        If sGEOM = "POINT(0 0)" Then _iNullCoordPointsEncountered += 1
        Return sJSON
    End Function

    ''' <summary>
    ''' Writes two 100-unit tick lines perpendicular to the route segment: a yellow one through the
    ''' start point with FOID CP-ST-name and a red one through the end point with FOID CP-ED-name.
    ''' Both are appended directly to the JFL file.
    ''' </summary>
    Private Sub AppendSingleHAPMSSectionToJFL(ByVal sSectionName As String, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal sJFL As String)

        Dim pt1 As New dPT(x1, y1)
        Dim pt2 As New dPT(x2, y2)

        Dim dBrg As Double = pelritoMaths.GetBearing(pt1.X, pt1.Y, pt2.X, pt2.Y)
        Dim dBrg1 As Double = dBrg

        Dim pt1b As New dPT3d
        Dim pt1c As New dPT3d


        ' Offsets of +50 and -50 along the bearing plus a quarter turn give the two ends of the
        ' perpendicular tick.
        BrgDistCalc2D(pt1.X, pt1.Y, dBrg + Math.PI / 2, 50, pt1b.X, pt1b.Y)
        BrgDistCalc2D(pt1.X, pt1.Y, dBrg + Math.PI / 2, -50, pt1c.X, pt1c.Y)

        Dim line1 As New List(Of dPT3d)
        line1.Add(pt1b)
        line1.Add(pt1c)
        Dim sGeom As String = PolyLinetoWKT(line1, False)

        Dim sJSON As String = "{" & ExportHelper.mkJSONpair("_CLASS", "HAPMS_ROUTE") & "," & ExportHelper.mkJSONpair("_FOID", "CP-ST-" & sSectionName) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", "Yellow,1") & "},"
        File.AppendAllText(sJFL, sJSON & System.Environment.NewLine)

        dBrg = dBrg1

        'now do end of line segment
        BrgDistCalc2D(pt2.X, pt2.Y, dBrg + Math.PI / 2, 50, pt1b.X, pt1b.Y)
        BrgDistCalc2D(pt2.X, pt2.Y, dBrg + Math.PI / 2, -50, pt1c.X, pt1c.Y)
        ' The point objects and list are reused; this does not change the first tick, because its
        ' WKT string was already produced.
        line1.Clear()
        line1.Add(pt1b)
        line1.Add(pt1c)
        sGeom = PolyLinetoWKT(line1, False)

        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", "HAPMS_ROUTE") & "," & ExportHelper.mkJSONpair("_FOID", "CP-ED-" & sSectionName) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", "Red,1") & "},"
        File.AppendAllText(sJFL, sJSON & System.Environment.NewLine)

    End Sub

    ''' <summary>
    ''' Post-pass for HAPMS sections. Each row between the HAPMS banner and the next ",,," line
    ''' supplies a route ID in column 0 and start/end coordinates in columns 1 to 4. Tick lines are
    ''' appended only when some JFL line has a matching HAPMS_ROUTE_ID.
    ''' </summary>
    Private Function AppendHAPMSSections(ByVal sCSV As String, ByVal sJFL As String)


        ' The JFL is read once before any appends, so tick lines added during this pass are never
        ' searched.
        Dim sJFLlines As String() = System.IO.File.ReadAllLines(sJFL)

        Dim sLines As String() = System.IO.File.ReadAllLines(sCSV)
        Dim bInHAPMS As Boolean = False

        For Each sLine As String In sLines
            If sLine.StartsWith("HAPMS E_N DATA") Then
                bInHAPMS = True
            ElseIf bInHAPMS And sLine.StartsWith(",,,") Then
                bInHAPMS = False
            ElseIf bInHAPMS Then

                Dim sRouteID As String = getCSVField(0, sLine, ",")
                Dim x1 As Double = getCSVFieldN(1, sLine, ",")
                Dim y1 As Double = getCSVFieldN(2, sLine, ",")
                Dim x2 As Double = getCSVFieldN(3, sLine, ",")
                Dim y2 As Double = getCSVFieldN(4, sLine, ",")

                Dim bIsMatch As Boolean = False
                ' Every JFL line is scanned for every HAPMS row, so the cost grows with rows times
                ' features.
                For Each sJFLline As String In sJFLlines
                    Dim sRouteIDfromJFL As String = ExtractJSONfield("HAPMS_ROUTE_ID", sJFLline)
                    If sRouteIDfromJFL = sRouteID Then
                        bIsMatch = True
                    End If
                Next
                If bIsMatch Then
                    AppendSingleHAPMSSectionToJFL(sRouteID, x1, y1, x2, y2, sJFL)
                End If
            End If

        Next

    End Function


    ''' <summary>
    ''' Comma wins if present, tab is used otherwise, and comma is also the fallback when neither
    ''' appears.
    ''' </summary>
    Private Function GuessDelimiter(ByVal sLine As String)
        Dim sDelim As String = ","
        If sLine.Contains(",") Then
            sDelim = ","
        ElseIf sLine.Contains(vbTab) Then
            sDelim = vbTab
        End If
        Return sDelim
    End Function

    ''' <summary>
    ''' Runs a whole conversion and returns True on success. On any exception it closes the open
    ''' streams and returns the default False, reporting progress only when the input could not be
    ''' opened. A configured class or FOID field of ? prompts the user, and an empty class falls
    ''' back to the CSV file name.
    ''' </summary>
    Public Function ConvertCSVtoJFL(ByVal sCSV As String, ByVal sJFL As String, ByVal sUser As String) As Boolean

        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        _bIsConnectPlus = False
        _sCSVImportSectionName = ""
        _sDefaultClass = GetConfigSetting("IMPORTCSVFEATURE")
        _FoidField = GetConfigSetting("IMPORTCSVFOIDFIELD")
        Dim iNextFOID As Long = GenerateStartingFOID()
        Dim bIsHAPMS As Boolean = False
        If GetConfigSetting("REMOVECSVSPACES") = "1" Then _bRemoveCSVFieldNameSpaces = True
        If _sDefaultClass = "?" Then
            _sDefaultClass = InputBox("Enter Feature type to import as", "Console", System.IO.Path.GetFileNameWithoutExtension(sCSV))
        End If

        If _FoidField = "?" Then
            _FoidField = InputBox("Enter ID Field", "Console")
        End If
        If _sDefaultClass = "" Then
            _sDefaultClass = System.IO.Path.GetFileNameWithoutExtension(sCSV)
        End If
        Dim iStep As Integer = 0
        Dim objReader As StreamReader = Nothing
        Dim objWriter As StreamWriter = Nothing
        Try
            iStep = 1


            ' Reading as ASCII turns any non-ASCII byte into a question mark before the row
            ' reaches the JSON builder.
            objReader = New StreamReader(sCSV, System.Text.Encoding.ASCII)


            iStep = 2
            objWriter = New StreamWriter(sJFL)

            objWriter.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), sUser, ""))


            Dim sLine As String
            Dim sCSVheader As String() = Nothing
            Dim sDelimiter As String = ","
            Do
                sLine = objReader.ReadLine()
                If sLine Is Nothing Then Exit Do

                ' A line starting _CLASS clears the header, so the branch below takes this same
                ' line as the new header.
                If sLine.StartsWith("_CLASS") Then
                    sCSVheader = Nothing
                End If

                If sLine = "" Then
                    Continue Do
                Else
                    ' A section banner selects the section name and clears the header, so the next
                    ' non-empty line is read as that section's header.
                    If sLine.StartsWith("INVENTORY DATA,,,") Or sLine.StartsWith("CONDITION DATA,,,") Or sLine.StartsWith("DEFECTS DATA,,,") Or sLine.StartsWith("HAPMS E_N DATA,,,,,,") Or sLine.StartsWith("MARKERPOST E_N DATA,,,") Then

                        _sCSVImportSectionName = ""
                        If sLine.StartsWith("CONDITION DATA") Then
                            _sCSVImportSectionName = "Condition"
                        End If
                        If sLine.StartsWith("DEFECTS DATA") Then
                            _sCSVImportSectionName = "Defect"
                        End If
                        If sLine.StartsWith("HAPMS E_N DATA") Then
                            _sCSVImportSectionName = "HAPMS"
                        End If
                        If sLine.StartsWith("MARKERPOST E_N DATA") Then
                            _sCSVImportSectionName = "MarkerPost"
                        End If

                        sCSVheader = Nothing
                    ElseIf sCSVheader Is Nothing Then
                        ' This is the beginning of the file Hopefully the header row..
                        If sLine.Contains(sDelimiter) = False Then
                            sDelimiter = CStr(GuessDelimiter(sLine))
                        End If

                        sLine = RemoveQuotes(sLine)
                        ' With this setting a header such as ITM E becomes ITM_E, which no longer
                        ' matches the spaced coordinate aliases.
                        If _bRemoveCSVFieldNameSpaces Then
                            sLine = sLine.Replace(" ", "_")
                        End If

                        sCSVheader = sLine.Split(CChar(sDelimiter))

                    ElseIf sLine.StartsWith(",,,,") Then
                        sCSVheader = Nothing
                    Else
                        If _sCSVImportSectionName = "HAPMS" Then
                            '  Skipping HAPMS section
                            bIsHAPMS = True
                        Else
                            Dim sJSON As String = CStr(ConvertSingleLineCSVtoJSON(sCSVheader, iNextFOID, sLine, sDelimiter))
                            If sJSON <> "" Then objWriter.WriteLine(sJSON)
                        End If

                    End If
                    ' The counter advances on every non-empty line, banners and headers included;
                    ' for example starting at 1000, the header uses 1000 and the first data row
                    ' gets 1001.
                    iNextFOID += 1
                End If
            Loop
            ' Both streams are closed before the HAPMS pass, because that pass rereads and appends
            ' to the same JFL file.
            objReader.Close()
            objWriter.Close()

            If bIsHAPMS Then
                '  Add lines to JFL
                AppendHAPMSSections(sCSV, sJFL)
            End If


            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If

            Return True
        Catch
            If Not objReader Is Nothing Then objReader.Close()
            If Not objWriter Is Nothing Then objWriter.Close()
            If iStep = 1 Then
                AddProgress(sCSV & " is Locked, unable to convert at this time")
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns the warning from the most recent ConvertCSVtoJFL call, or an empty string when every
    ''' row had coordinates.
    ''' </summary>
    Public Function GetAnyConversionWarning() As String
        Return _sConversionWarning
    End Function

    ''' <summary>
    ''' Builds a CSV header line from the JSON field names, joined with _sDelimiter and leaving out
    ''' _STYLE; for example _CLASS, _FOID, _GEOM, _STYLE, Name gives _CLASS,_FOID,_GEOM,Name.
    ''' </summary>
    Private Function OutputCSVheaderFromJSON(ByVal sJSON As String)

        Dim sFieldNames As List(Of String) = ExtractJSONFieldNames(sJSON)
        Dim sCSVln As String = ""
        For Each entry As String In sFieldNames
            If entry = "_STYLE" Then Continue For
            sCSVln = sCSVln & entry & _sDelimiter
        Next
        If sCSVln.Length > 0 Then sCSVln = sCSVln.Substring(0, sCSVln.Length - 1)
        Return sCSVln

    End Function
End Class
