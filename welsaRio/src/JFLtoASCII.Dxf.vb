' Converts a DXF text file into a JFL file: a job header line, then one JSON object per line for
' each supported entity in the ENTITIES section, giving class, FOID, WKT geometry, style and an
' optional CADLayer pair. ConvertDXFtoJFL reads the file line by line and, on an entity name,
' hands the same StreamReader to one of the ConvertSingleDXF readers. Each reader consumes that
' entity's group-code/value pairs and returns a JSON fragment, or "" to skip it. The class flags
' _bAPPENDDXFGEOMTYPE, _bIgnoreDXFText and _bUseSingleCADLayer are set from config before any
' reader runs, and the readers act on them. After the writer is closed, RemovePaperSpace rewrites
' the output to drop features that sit far from the rest.
Imports System.IO
Imports pelritoMaths.pelritoMaths
Imports pelritoUtils.pelritoUtils
Imports System.Math

Partial Public Class JFLtoASCII
    ''' <summary>
    ''' Reads one POINT, or the insertion point of an INSERT, the same way as a circle. Returns ""
    ''' when the Y coordinate is missing.
    ''' </summary>
    Private Function ConvertSingleDXFPoint(ByVal lFOID As Long, ByVal sr As StreamReader)
        ' Pairs are read as a code line and then a value line. The loop stops after reading only a
        ' "0" code line, so the next line (the following entity's name) is left for
        ' ConvertDXFtoJFL to dispatch on. Layer "0" keeps the default class "POINT".
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "POINT"
        Dim sFOID As String = lFOID.ToString
        Dim bFoundInpForDXF As Boolean = False
        While True
            Dim sDXF As String = sr.ReadLine.Trim
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = ModifyDXFClass(sVal, "_Point")
                End If
            End If
            If sDXF = "10" Then dX = ToDouble(sVal)
            If sDXF = "20" Then
                dY = ToDouble(sVal)
                bFoundInpForDXF = True
            End If
            If sDXF = "30" Then dZ = ToDouble(sVal)
        End While
        ' Only a missing 20 code drops the point; zero coordinates are kept, unlike the circle and
        ' arc readers.
        If bFoundInpForDXF = False Then
            Return ""
        End If
        Dim sAppendJSON As String = ""
        ' In single-layer mode the layer-derived class moves into a CADLayer pair and _CLASS
        ' becomes a fixed name. For example, layer "2D_Kerb" with APPENDDXFGEOMTYPE on gives
        ' "2D_Kerb_Point", then CADLayer "Kerb_Point" and _CLASS "CADLayer_Point". The "Z-" test
        ' runs after the "2D_" strip, so "2D_Z-10" also counts as a contour point.
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Point"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_ContourPoint"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        Dim sGeom As String = PTtoWKT(New dPT3d(dX, dY, dZ))
        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        ' Every reader ends its fragment with a trailing comma, and ConvertDXFtoJFL writes each
        ' fragment as its own line.
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function
    ''' <summary>
    ''' Reads one CIRCLE and returns either its centre as a POINT or, when a radius is present, an
    ''' eleven-point stroked outline. The layer suffix "_Circle" is always appended, whatever
    ''' APPENDDXFGEOMTYPE is set to.
    ''' </summary>
    Private Function ConvertSingleDXFCircle(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "CIRCLE"
        Dim sFOID As String = lFOID.ToString
        Dim bFoundInpForDXF As Boolean = False
        Dim dRad As Double = 0
        Dim bUseCircleStrokes As Boolean = True
        While True
            Dim sDXF As String = sr.ReadLine.Trim()
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = sVal & "_Circle"
                End If
            End If
            If sDXF = "10" Then dX = ToDouble(sVal)
            If sDXF = "20" Then
                dY = ToDouble(sVal)
                bFoundInpForDXF = True
            End If
            If sDXF = "30" Then dZ = ToDouble(sVal)
            If sDXF = "40" Then dRad = ToDouble(sVal)
            Dim bLookForAnother As Boolean = True
        End While
        ' Circles whose centre has a zero or negative X or Y are skipped. For example, a centre of
        ' (-5, 120) returns "".
        If dX <= 0 Or dY <= 0 Then
            Return ""
        End If
        Dim sGeom As String = "POINT(" & dX.ToString("0.000") & " " & dY.ToString("0.000") & " " & dZ.ToString("0.000") & ")"
        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        ' The style is looked up on the class as it was before the single-layer remap below, so
        ' the lookup uses the layer-derived name.
        If sStyle = "Blue,3" Then sStyle = "Yellow,4"
        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Point"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_ContourPoint"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        ' The stroked outline replaces the centre point. In single-layer mode the class becomes
        ' CADLayer_Line, while the style keeps its earlier point-based lookup.
        If bUseCircleStrokes And dRad > 0 Then
            sGeom = CreateCircleGeom(dX, dY, dRad)
            If _bUseSingleCADLayer Then
                sClass = "CADLayer_Line"
            End If
        End If

        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL

    End Function
    ''' <summary>
    ''' Builds a circle outline from a centre and radius. The centre's Z is not passed in, so every
    ''' vertex has Z = 0.
    ''' </summary>
    Private Function CreateCircleGeom(ByVal x As Double, ByVal y As Double, ByVal dRad As Double) As String
        Dim ptList As New List(Of dPT3d)
        Dim dB As Double = 0
        ' i runs from 0 to 10, giving 11 points at bearings 0, 36, …, 360. The last point lands on
        ' the first, which closes the ring, and PolyLinetoWKT is told it is not closed.
        For i As Integer = 0 To 10
            Dim dx2 As Double = 0
            Dim dy2 As Double = 0
            BrgDistCalc2D(x, y, asRads(dB), dRad, dx2, dy2)
            ptList.Add(New dPT3d(dx2, dy2, 0))
            dB += 36
        Next
        Return PolyLinetoWKT(ptList, False)
    End Function
    ''' <summary>
    ''' Reads one ARC and strokes it into a polyline at the arc's elevation, with a vertex every 5
    ''' degrees. The suffix "_Arc" is always appended to the layer name.
    ''' </summary>
    Private Function ConvertSingleDXFArc(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "ARC"
        Dim sFOID As String = lFOID.ToString
        Dim bFoundInpForDXF As Boolean = False
        Dim dRad As Double = 0
        Dim dStartBrg As Double = 0
        Dim dEndBrg As Double = 360
        While True
            Dim sDXF As String = sr.ReadLine.Trim()
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = sVal & "_Arc"
                End If
            End If
            If sDXF = "10" Then dX = ToDouble(sVal)
            If sDXF = "20" Then
                dY = ToDouble(sVal)
                bFoundInpForDXF = True
            End If
            If sDXF = "30" Then dZ = ToDouble(sVal)
            If sDXF = "40" Then dRad = ToDouble(sVal)
            ' DXF angles run counter-clockwise from east, and 90 minus the angle turns them into
            ' the clockwise-from-north bearings that BrgDistCalc2D takes here. For example, 0°
            ' becomes bearing 90 and 90° becomes bearing 0.
            If sDXF = "50" Then dStartBrg = 90 - ToDouble(sVal)
            If sDXF = "51" Then dEndBrg = 90 - ToDouble(sVal)
            Dim bLookForAnother As Boolean = True
        End While
        If dX <= 0 Or dY <= 0 Then
            Return ""
        End If
        Dim ptList As New List(Of dPT3d)
        Dim dB As Double = dStartBrg
        ' The walk below always goes downward, so the end bearing is moved below the start. For
        ' example, DXF angles 270 to 0 give bearings -180 and 90, so the end becomes -270 and the
        ' walk covers -180 down to -270, which is 19 points. DXF angles 0 to 90 give bearings 90
        ' and 0, so no change is needed.
        If dEndBrg > dStartBrg Then dEndBrg -= 360
        ' The bearing steps down by 5 and the loop stops once it passes the end. When the sweep is
        ' not a multiple of 5, the last vertex falls short of the exact end angle.
        While dB >= dEndBrg
            Dim dx2 As Double
            Dim dy2 As Double
            BrgDistCalc2D(dX, dY, asRads(dB), dRad, dx2, dy2)
            ptList.Add(New dPT3d(dx2, dy2, dZ))
            dB = dB - 5
        End While
        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Line"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_Contour"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        Dim sGeom As String = PolyLinetoWKT(ptList, False)
        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function
    ''' <summary>
    ''' Reads one LWPOLYLINE: each 20 code completes a vertex at the elevation (38), which DXF
    ''' writes before the vertices. Bit 1 of the 70 flag marks a closed polyline, a POLYGON.
    ''' </summary>
    Private Function ConvertSingleDXFLWPolyLine(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim ptList As New List(Of dPT3d)
        Dim bFoundCLOSEDpoly As Boolean = False
        While True
            Dim sDXF As String = sr.ReadLine.Trim
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = ModifyDXFClass(sVal, "_Polyline")
                End If
            End If
            If sDXF = "38" Then dZ = ToDouble(sVal)
            If sDXF = "10" Then dX = ToDouble(sVal)
            ' A vertex is completed on its 20 code, using the latest 10 and 38 values. A 20 code
            ' with no new 10 before it therefore reuses the previous X.
            If sDXF = "20" Then ptList.Add(New dPT3d(dX, ToDouble(sVal), dZ))
            If sDXF = "70" Then
                If ((ToInt(sVal) And 1) = 1) Then 'bit 1 is Closed poly
                    bFoundCLOSEDpoly = True
                End If
            End If
        End While
        ' A single vertex or none cannot form a line, so the entity is dropped.
        If ptList.Count < 2 Then Return ""
        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Line"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_Contour"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        ' The rename only matters when a "_Polyline" suffix exists, which needs APPENDDXFGEOMTYPE.
        ' In single-layer mode _CLASS is already "CADLayer_Line" and is left alone, so only the
        ' CADLayer value changes.
        If bFoundCLOSEDpoly Then
            sClass = sClass.Replace("_Polyline", "_Polygon")
            If _bUseSingleCADLayer Then
                sAppendJSON = sAppendJSON.Replace("_Polyline", "_Polygon")
            End If
        End If
        Dim sGeom As String = PolyLinetoWKT(ptList, bFoundCLOSEDpoly)
        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        ' The style test uses the class after the single-layer remap, so in that mode it checks
        ' the CADLayer class and not the layer.
        If sStyle = "Blue,3" Then 'don;t make attributed ma lines lunge
            sStyle = "Blue,1"
        End If
        ' In single-layer mode the class is CADLayer_Line or CADLayer_Contour at this point, so
        ' the hedge rule only catches layer-named classes.
        If sClass.ToLower.Contains("hedge") Then
            sClass = sClass & "_line"
            sStyle = sStyle.Replace("Blue", "Brown") 'color hedges to match LM
        End If
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function
    ''' <summary>
    ''' Reads an old-style POLYLINE with its following VERTEX entities up to SEQEND. Unlike the
    ''' other readers, it reads a code line and a value line together on each pass, so it sees the
    ''' entity name that follows each "0".
    ''' </summary>
    Private Function ConvertSingleDXFPolyLine(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim ptList As New List(Of dPT3d)
        Dim bFoundInpForDXF As Boolean = False
        Dim bFoundCLOSEDpoly As Boolean = False
        Dim bVertexFound As Boolean = False
        Dim uid As String = ""
        While True
            Dim sDXF As String = sr.ReadLine.Trim
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF.Trim = "0" Then
                ' Each "0" code flushes the pending vertex, but only when both X and Y are
                ' non-zero. The header's own 10/20 fields (normally 0,0) are therefore not added,
                ' and any real vertex on X = 0 or Y = 0 is dropped as well.
                If dX <> 0 And dY <> 0 Then
                    ptList.Add(New dPT3d(dX, dY, dZ))
                    dX = 0
                    dY = 0
                    dZ = 0
                End If
                ' SEQEND's value line is consumed here, so ConvertDXFtoJFL resumes scanning at
                ' SEQEND's own group codes.
                If sVal = "SEQEND" Then Exit While
                If sVal = "VERTEX" Then bVertexFound = True
            End If
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = ModifyDXFClass(sVal, "_Polyline")
                End If
            End If
            If sDXF = "10" Then
                dX = ToDouble(sVal)
            End If
            If sDXF = "20" Then dY = ToDouble(sVal)
            If sDXF = "30" Then dZ = ToDouble(sVal)
            ' Once the first VERTEX has been seen, 70 codes belong to vertices, so only the
            ' header's flag can mark the polyline as closed.
            If sDXF = "70" And (bVertexFound = False) Then
                If ((ToInt(sVal) And 1) = 1) Then
                    bFoundCLOSEDpoly = True
                End If
            End If
            If sDXF = "5" And uid = "" Then uid = sVal
            Dim bLookForAnother As Boolean = True
        End While
        If ptList.Count = 0 Then Return ""
        ' The shared field is set to True here and stays True for the rest of the run.
        _bIgnoreDXFFill = True
        If (_bIgnoreDXFFill) Then
            ' A two-point polyline whose length is under 3 units is discarded. For example,
            ' (100,100) to (101,102) measures about 2.24 and returns "".
            If ptList.Count = 2 Then
                Dim d As Double = pelritoMaths.CalcTotalLength(ptList, False)
                If d < 3 Then 'found a weird LINE
                    Return ""
                End If
            End If
        End If

        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Line"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_Contour"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        ' Closure is done by repeating the first vertex and clearing the flag, so PolyLinetoWKT
        ' receives an explicitly closed list with False.
        If bFoundCLOSEDpoly Then
            sClass = sClass.Replace("_Polyline", "_Polygon")
            If _bUseSingleCADLayer Then
                sAppendJSON = sAppendJSON.Replace("_Polyline", "_Polygon")
            End If
            ptList.Add(ptList.First)
            bFoundCLOSEDpoly = False
        End If


        Dim sGeom As String = PolyLinetoWKT(ptList, bFoundCLOSEDpoly)

        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        If sStyle = "Blue,3" Then 'don;t make attributed ma lines lunge
            sStyle = "Blue,1"
        End If
        If sClass.ToLower.Contains("hedge") Then
            sClass = sClass & "_line"
            sStyle = sStyle.Replace("Blue", "Brown") 'color hedges to match LM
        End If
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function

    ''' <summary>
    ''' Reads a SPLINE using its fit points (codes 11/21/31) and ignores its control points. Bit 1
    ''' of the 70 flag is passed on as the closed flag.
    ''' </summary>
    Private Function ConvertSingleDXFSpline(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim sClass As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim ptList As New List(Of dPT3d)
        Dim bFoundInpForDXF As Boolean = False
        Dim bFoundCLOSEDpoly As Boolean = False
        Dim uid As String = ""
        While True
            Dim sDXF As String = sr.ReadLine.Trim
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = ModifyDXFClass(sVal, "_Spline")
                End If
            End If
            If sDXF = "11" Then
                dX = ToDouble(sVal)
            End If
            If sDXF = "21" Then dY = ToDouble(sVal)
            ' A fit point is stored only when its 31 code arrives, using the latest 11 and 21. Fit
            ' points with no 31 code are not collected.
            If sDXF = "31" Then
                dZ = ToDouble(sVal)
                ptList.Add(New dPT3d(dX, dY, dZ))
            End If
            If sDXF = "70" Then
                If ((ToInt(sVal) And 1) = 1) Then 'bit 1 is Closed poly
                    bFoundCLOSEDpoly = True
                End If
            End If
            If sDXF = "5" And uid = "" Then uid = sVal
            Dim bLookForAnother As Boolean = True
        End While
        If ptList.Count < 2 Then Return ""
        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Line"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_Contour"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        Dim sGeom As String = PolyLinetoWKT(ptList, bFoundCLOSEDpoly)

        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        If sStyle = "Blue,3" Then 'don;t make attributed ma lines lunge
            sStyle = "Blue,1"
        End If
        If sClass.ToLower.Contains("hedge") Then
            sClass = sClass & "_line"
            sStyle = sStyle.Replace("Blue", "Brown") 'color hedges to match LM
        End If
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function


    ''' <summary>
    ''' Reads a two-point LINE: a start point from codes 10/20/30 and an end point from codes
    ''' 11/21/31.
    ''' </summary>
    Private Function ConvertSingleDXFLine(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        Dim dX2 As Double = 0
        Dim dY2 As Double = 0
        Dim dZ2 As Double = 0
        Dim sClass As String = "LINE"
        Dim sFOID As String = lFOID.ToString
        Dim ptList As New List(Of dPT3d)
        Dim bFoundInpForDXF As Boolean = False
        Dim bFoundSecondpoint As Boolean = False

        Dim uid As String = ""
        While True
            Dim sDXF As String = sr.ReadLine.Trim
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sClass = ModifyDXFClass(sVal, "_Line")
                End If
            End If
            If sDXF = "10" Then dX = ToDouble(sVal)
            If sDXF = "20" Then dY = ToDouble(sVal)
            If sDXF = "30" Then dZ = ToDouble(sVal)

            If sDXF = "11" Then dX2 = ToDouble(sVal)
            If sDXF = "21" Then
                dY2 = ToDouble(sVal)
                bFoundSecondpoint = True
            End If
            If sDXF = "31" Then
                dZ2 = ToDouble(sVal)
            End If
            If sDXF = "5" And uid = "" Then uid = sVal
            Dim bLookForAnother As Boolean = True
        End While
        ' Both points are added only if a 21 code was seen. Without an end Y the list stays empty
        ' and the line is skipped.
        If bFoundSecondpoint Then
            ptList.Add(New dPT3d(dX, dY, dZ))
            ptList.Add(New dPT3d(dX2, dY2, dZ2))
        End If
        If ptList.Count = 0 Then Return ""

        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            Dim sNewCLass = "CADLayer_Line"
            If _bRemove2DLayerPrefix And sClass.StartsWith("2D_") Then sClass = sClass.Substring(3)
            If _bRemove2DLayerPrefix And sClass.StartsWith("Z-") Then sNewCLass = "CADLayer_Contour"
            sAppendJSON = "," & mkJSONpair("CADLayer", sClass)
            sClass = sNewCLass
        End If
        ' bFoundInpForDXF is never set in this method, so every LINE is written as open.
        Dim sGeom As String = PolyLinetoWKT(ptList, bFoundInpForDXF)
        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        If sStyle = "Blue,3" Then 'don;t make attributed ma lines lunge
            sStyle = "Blue,1"
        End If
        If sClass.ToLower.Contains("hedge") Then
            sClass = sClass & "_line"
            sStyle = sStyle.Replace("Blue", "Brown") 'color hedges to match LM
        End If
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function

    ''' <summary>
    ''' Reads one TEXT entity into a POINT with TEXTSTR, TEXTHGT and TEXTROT fields. The height
    ''' defaults to 1 when no 40 code is present.
    ''' </summary>
    Private Function ConvertSingleDXFText(ByVal lFOID As Long, ByVal sr As StreamReader)
        Dim sRetJFL As String = ""
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dz As Double = 0
        Dim sClass As String = "TEXT"
        Dim sFOID As String = lFOID.ToString
        Dim bFoundInpForDXF As Boolean = False
        Dim uid As String = ""
        Dim str = ""
        Dim dHgt As Double = 1
        Dim dRot As Double = 0
        Dim sLayer As String = ""
        While True
            Dim sDXF As String = sr.ReadLine.Trim
            If sDXF.Trim = "0" Then
                Exit While
            End If
            Dim sVal As String = sr.ReadLine.Trim
            ' The layer is kept apart and used only in single-layer mode, so otherwise the class
            ' stays "TEXT" for every text entity.
            If sDXF = "8" Then
                If sVal <> "0" Then
                    sLayer = sVal
                End If
            End If
            If sDXF = "10" Then dX = ToDouble(sVal)
            If sDXF = "20" Then
                dY = ToDouble(sVal)
                bFoundInpForDXF = True
            End If
            If sDXF = "30" Then dz = ToDouble(sVal)
            If sDXF = "40" Then dHgt = ToDouble(sVal)
            If sDXF = "1" Then str = sVal
            If sDXF = "50" Then dRot = ToDouble(sVal)
            If sDXF = "5" And uid = "" Then uid = sVal
            Dim bLookForAnother As Boolean = True
        End While
        If (str = "") Or (bFoundInpForDXF = False) Then
            Return ""
        End If
        ' The ignore check comes after the loop so the entity's lines are still consumed and the
        ' reader stays aligned on the next "0".
        If _bIgnoreDXFText Then Return ""

        Dim sAppendJSON As String = ""
        If _bUseSingleCADLayer Then
            ' Only the "2D_" prefix is stripped for text; there is no "Z-" contour case here.
            If _bRemove2DLayerPrefix And sLayer.StartsWith("2D_") Then sLayer = sLayer.Substring(3)
            sAppendJSON = "," & mkJSONpair("CADLayer", sLayer)
            sClass = "CADLayer_Text"
        End If
        Dim sGeom As String = pelritoMaths.PTtoWKT(New dPT3d(dX, dY, dz))
        Dim sStyle As String = FindAppropiateStyle(sClass, "NA")
        If sStyle = "Blue,3" Then 'don;t make attributed ma lines lunge
            sStyle = "Gray,3"
        End If
        dRot = 0 ' kill all rotated text for the time being...
        ' Height and rotation are written with one decimal, so a height of 1.84 becomes "1.8".
        sRetJFL = "{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", "CAD-" & sFOID) & "," & mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "," & mkJSONpair("TEXTSTR", str) & "," & mkJSONpair("TEXTHGT", dHgt.ToString("0.0")) & "," & mkJSONpair("TEXTROT", dRot.ToString("0.0")) & "" & sAppendJSON & "},"
        Return sRetJFL
    End Function
    ''' <summary>
    ''' The class of a DXF layer: the layer name, with the geometry suffix (e.g. "_Polyline")
    ''' appended when APPENDDXFGEOMTYPE is on.
    ''' </summary>
    Private Function ModifyDXFClass(ByVal sLayer As String, ByVal sSuffix As String) As String
        If _bAPPENDDXFGEOMTYPE Then
            Return sLayer & sSuffix
        End If
        Return sLayer
    End Function
    ''' <summary>
    ''' Scans the written JFL file and, only if some features start below Y = 10000 and others start
    ''' above Y = 100000, rewrites it without the low-Y ones. Only the first vertex of a line or
    ''' polygon is tested.
    ''' </summary>
    Public Sub RemovePaperSpace(ByVal sJFL As String)
        Dim bModelData As Boolean = False
        Dim bPaperData As Boolean = False
        Dim bPaperDataBIG As Boolean = False
        If Not File.Exists(sJFL) Then Return
        Dim sJFLaryLines() = System.IO.File.ReadAllLines(sJFL)
        For Each sLine In sJFLaryLines
            Dim sGeom As String = ExtractJSONfield("_GEOM", sLine)
            If sGeom.StartsWith("POINT") Then
                Dim pt As New dPT3d(sGeom)
                If pt.Y < 10000 Then
                    bPaperData = True
                End If
                If pt.Y > 100000 Then
                    bPaperDataBIG = True
                End If
            ElseIf (sGeom.StartsWith("LINESTRING") Or sGeom.StartsWith("POLYGON")) Then
                Dim ptList As New List(Of dPT3d)
                WKTtoPTS(sGeom, ptList)
                If ptList.Count > 0 Then
                    If ptList.First.Y < 10000 Then
                        bPaperData = True
                    End If
                    If ptList.First.Y > 100000 Then
                        bPaperDataBIG = True
                    End If
                End If
            End If
        Next
        ' Both conditions must hold. With features at Y = 500 and Y = 250000, the Y = 500 lines
        ' are removed. If every feature is near Y = 500, or none are above 100000, the file is
        ' left untouched. Features between 10000 and 100000 set neither flag.
        If bPaperData = False Then
            Return
        End If
        If bPaperDataBIG = False Then
            Return
        End If

        ' The file is overwritten in place, which is possible because every line is already held
        ' in sJFLaryLines. Lines whose _GEOM is not a POINT, LINESTRING or POLYGON, such as the
        ' header, are always kept.
        Dim sw As New StreamWriter(sJFL)
        For Each sLine In sJFLaryLines
            Dim bPaperData2 As Boolean = False
            Dim sGeom As String = ExtractJSONfield("_GEOM", sLine)
            If sGeom.StartsWith("POINT") Then
                Dim pt As New dPT3d(sGeom)
                If pt.Y < 10000 Then
                    bPaperData2 = True
                End If
            ElseIf (sGeom.StartsWith("LINESTRING") Or sGeom.StartsWith("POLYGON")) Then
                Dim ptList As New List(Of dPT3d)
                WKTtoPTS(sGeom, ptList)
                If ptList.Count > 0 Then
                    WKTtoPTS(sGeom, ptList)
                    If ptList.First.Y < 10000 Then
                        bPaperData2 = True
                    End If
                Else
                    ' A LINESTRING or POLYGON that parses to no points is also dropped.
                    bPaperData2 = True
                End If
            End If
            If bPaperData2 = False Then
                sw.WriteLine(sLine)
            End If
        Next
        sw.Close()
    End Sub
    ''' <summary>
    ''' Runs the whole conversion and returns True only when the DXF has been read, the JFL written
    ''' and the paper-space pass finished. Any exception leaves the result False.
    ''' </summary>
    Public Function ConvertDXFtoJFL(ByVal sDXF As String, ByVal sJFL As String, ByVal sUser As String) As Boolean
        Dim bReturn As Boolean
        Dim lFOID As Long = GenerateStartingFOID()
        Dim iObjectCount As Integer = 0
        ' These settings only ever switch flags on. A flag set by an earlier call on the same
        ' instance stays on, and MASTERCONSOLESTYLE switches on all three at once.
        If GetConfigSetting("APPENDDXFGEOMTYPE") = "1" Then
            _bAPPENDDXFGEOMTYPE = True
        End If
        If GetConfigSetting("IGNOREDXFTEXT") = "1" Then
            _bIgnoreDXFText = True
        End If
        If GetConfigSetting("USESINGLECADLAYER") = "1" Then
            _bUseSingleCADLayer = True
        End If
        If GetConfigSetting("MASTERCONSOLESTYLE") = "1" Then
            _bAPPENDDXFGEOMTYPE = True
            _bIgnoreDXFText = True
            _bUseSingleCADLayer = True
        End If

        Dim srDXF As StreamReader = Nothing
        Dim swPT As StreamWriter = Nothing
        Try
            srDXF = New StreamReader(sDXF)
            swPT = New StreamWriter(sJFL)
            ' The job header is named after the output file's base name and is always the first
            ' line written.
            swPT.WriteLine(mkJobHeader(IO.Path.GetFileNameWithoutExtension(sJFL), sUser, ""))
            Dim sLine = ""
            Dim sLastEntityInFileFound As String = ""
            Dim bFoundEntities As Boolean = False
            While True
                sLine = srDXF.ReadLine
                If sLine Is Nothing Then
                    Exit While
                End If
                ' Lines before ENTITIES are skipped. Afterwards each line, values included, is
                ' compared against the entity names. Because every reader stops just after a "0"
                ' code, the next line read here is normally the following entity's type.
                If Not bFoundEntities Then
                    If sLine.Trim.ToUpper = "ENTITIES" Then
                        bFoundEntities = True
                    End If
                Else
                    Dim sJFL2 As String = ""
                    If sLine.Trim.ToUpper = "POINT" Then
                        sJFL2 = ConvertSingleDXFPoint(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "INSERT" Then
                        sJFL2 = ConvertSingleDXFPoint(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "CIRCLE" Then
                        sJFL2 = ConvertSingleDXFCircle(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "ARC" Then
                        sJFL2 = ConvertSingleDXFArc(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "LWPOLYLINE" Then
                        sJFL2 = ConvertSingleDXFLWPolyLine(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "POLYLINE" Then
                        sJFL2 = ConvertSingleDXFPolyLine(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "SPLINE" Then
                        sJFL2 = ConvertSingleDXFSpline(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "LINE" Then
                        sJFL2 = ConvertSingleDXFLine(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "TEXT" Then
                        sJFL2 = ConvertSingleDXFText(lFOID, srDXF)
                    ElseIf sLine.Trim.ToUpper = "ENDSEC" Then
                        ' ENDSEC returns to skipping until another ENTITIES line appears.
                        bFoundEntities = False
                    End If
                    ' The FOID advances only when a fragment is written, so skipped entities leave
                    ' no gaps in the CAD- numbers.
                    If Not sJFL2 = "" Then
                        swPT.WriteLine(sJFL2)
                        lFOID += 1
                    End If
                End If


            End While

            srDXF.Close()
            swPT.Close()
            ' This runs after the writer is closed because RemovePaperSpace reopens the same file.
            RemovePaperSpace(sJFL)
            bReturn = True
        Catch
            ' Whatever the exception, including end of file inside an entity where ReadLine
            ' returns Nothing, the progress message reports the file as locked.
            If Not srDXF Is Nothing Then srDXF.Close()
            If Not swPT Is Nothing Then swPT.Close()
            AddProgress(sDXF & " Is Locked, unable To convert at this time")
        End Try
        Return bReturn

    End Function

End Class
