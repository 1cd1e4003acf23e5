Namespace Global.pelritoMaths

    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
            X = dX
            Y = dY
            Z = dZ
        End Sub

        ' The first point of the WKT, 0,0,0 when it holds none.
        Public Sub New(ByVal sWKT As String)
            Dim pts As New List(Of dPT3d)
            If pelritoMaths.WKTtoPTS(sWKT, pts) > 0 Then
                X = pts.First.X
                Y = pts.First.Y
                Z = pts.First.Z
            End If
        End Sub

        Public Sub New(ByVal pt As dPT3d)
            X = pt.X
            Y = pt.Y
            Z = pt.Z
        End Sub

        Public Function asWKT() As String
            Return "POINT(" & pelritoMaths.NumToWKT(X) & " " & pelritoMaths.NumToWKT(Y) & ")"
        End Function

        Public Function asWKT7dp() As String
            Dim c As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Return "POINT(" & X.ToString("0.#######", c) & " " & Y.ToString("0.#######", c) & ")"
        End Function

        Public Function asXYZ() As String
            Return pelritoMaths.NumToWKT(X) & "," & pelritoMaths.NumToWKT(Y) & "," & pelritoMaths.NumToWKT(Z)
        End Function
    End Class

    Public Class dPT
        Public X As Double
        Public Y As Double

        Public Sub New(ByVal dX As Double, ByVal dY As Double)
            X = dX
            Y = dY
        End Sub
    End Class

    Public Module pelritoMaths

        ' Plain invariant number for WKT: no exponent, at most 10 decimals, so 0 gives "0".
        Friend Function NumToWKT(ByVal d As Double) As String
            Return d.ToString("0.##########", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function CoordToWKT(ByVal pt As dPT3d, ByVal bWithZ As Boolean) As String
            Dim s As String = NumToWKT(pt.X) & " " & NumToWKT(pt.Y)
            If bWithZ Then s &= " " & NumToWKT(pt.Z)
            Return s
        End Function

        ' Adds the points of POINT/LINESTRING/POLYGON text (parts joined by "|") to ptList.
        Public Function WKTtoPTS(ByVal sWKT As String, ByVal ptList As List(Of dPT3d)) As Integer
            Dim iCount As Integer = 0
            For Each sPart As String In sWKT.Split("|"c)
                Dim iStart As Integer = sPart.IndexOf("(")
                Dim iEnd As Integer = sPart.LastIndexOf(")")
                If iStart < 0 Or iEnd <= iStart Then Continue For
                Dim sCoords As String = sPart.Substring(iStart + 1, iEnd - iStart - 1).Replace("(", "").Replace(")", "")
                For Each sVertex As String In sCoords.Split(","c)
                    Dim aNums() As String = sVertex.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    If aNums.Length < 2 Then Continue For
                    Dim d(2) As Double
                    For i As Integer = 0 To Math.Min(2, aNums.Length - 1)
                        Double.TryParse(aNums(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d(i))
                    Next
                    ptList.Add(New dPT3d(d(0), d(1), d(2)))
                    iCount += 1
                Next
            Next
            Return iCount
        End Function

        Public Function WKTtoPT(ByVal sWKT As String) As dPT3d
            Return New dPT3d(sWKT)
        End Function

        ' POINT(x y), with " z" when Z is not 0.
        Public Function PTtoWKT(ByVal pt As dPT3d) As String
            Return "POINT(" & CoordToWKT(pt, pt.Z <> 0) & ")"
        End Function

        ' bClosed gives a POLYGON whose ring is closed by repeating the first point when the
        ' last differs. Z is written for every vertex when any vertex has one.
        Public Function PolyLinetoWKT(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As String
            Dim bWithZ As Boolean = pts.Any(Function(p) p.Z <> 0)
            Dim sCoords As New List(Of String)
            For Each pt As dPT3d In pts
                sCoords.Add(CoordToWKT(pt, bWithZ))
            Next
            If bClosed Then
                If pts.Count > 0 Then
                    Dim ptFirst As dPT3d = pts.First
                    Dim ptLast As dPT3d = pts.Last
                    If ptFirst.X <> ptLast.X Or ptFirst.Y <> ptLast.Y Or ptFirst.Z <> ptLast.Z Then
                        sCoords.Add(CoordToWKT(ptFirst, bWithZ))
                    End If
                End If
                Return "POLYGON(" & String.Join(",", sCoords) & ")"
            End If
            Return "LINESTRING(" & String.Join(",", sCoords) & ")"
        End Function

        Public Function asRads(ByVal dDegrees As Double) As Double
            Return dDegrees * Math.PI / 180
        End Function

        Public Function GetDist(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
            Return Math.Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1))
        End Function

        ' Radians clockwise from north (+Y), 0 to 2*PI.
        Public Function GetBearing(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
            Dim dBrg As Double = Math.Atan2(x2 - x1, y2 - y1)
            If dBrg < 0 Then dBrg += 2 * Math.PI
            Return dBrg
        End Function

        Public Sub BrgDistCalc2D(ByVal x As Double, ByVal y As Double, ByVal dBrg As Double, ByVal dDist As Double, ByRef x2 As Double, ByRef y2 As Double)
            x2 = x + dDist * Math.Sin(dBrg)
            y2 = y + dDist * Math.Cos(dBrg)
        End Sub

        Public Function CalcTotalLength(ByVal pts As List(Of dPT3d), ByVal bClosed As Boolean) As Double
            Dim dLength As Double = 0
            For i As Integer = 0 To pts.Count - 2
                dLength += GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
            Next
            If bClosed And pts.Count > 1 Then
                dLength += GetDist(pts.Last.X, pts.Last.Y, pts.First.X, pts.First.Y)
            End If
            Return dLength
        End Function

        ' The segment (index of its start point) holding chainage dChain, and the chainage at
        ' its start. Zero-length segments are passed over; before the start the first segment
        ' is used and past the end the last. -1 when the line has no length.
        Private Function FindSegmentDownLine(ByVal pts As List(Of dPT3d), ByVal dChain As Double, ByRef dSegStartChain As Double) As Integer
            Dim iSeg As Integer = -1
            Dim dCum As Double = 0
            For i As Integer = 0 To pts.Count - 2
                Dim dLen As Double = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
                If dLen > 0 Then
                    iSeg = i
                    dSegStartChain = dCum
                    If dCum + dLen >= dChain Then Exit For
                    dCum += dLen
                End If
            Next
            Return iSeg
        End Function

        ' The point at chainage dChain along pts, dOffset to the right of the direction of travel
        ' (negative to the left). Z is interpolated along the segment.
        Public Function CalcXYDownLine(ByVal pts As List(Of dPT3d), ByVal dChain As Double, ByVal dOffset As Double) As dPT3d
            Dim dSegStart As Double = 0
            Dim iSeg As Integer = FindSegmentDownLine(pts, dChain, dSegStart)
            If iSeg < 0 Then
                If pts.Count = 0 Then Return New dPT3d(0, 0, 0)
                Return New dPT3d(pts.First)
            End If
            Dim ptA As dPT3d = pts(iSeg)
            Dim ptB As dPT3d = pts(iSeg + 1)
            Dim dLen As Double = GetDist(ptA.X, ptA.Y, ptB.X, ptB.Y)
            Dim dBrg As Double = GetBearing(ptA.X, ptA.Y, ptB.X, ptB.Y)
            Dim dAlong As Double = dChain - dSegStart
            Dim ptOut As New dPT3d(0, 0, ptA.Z + (ptB.Z - ptA.Z) * dAlong / dLen)
            BrgDistCalc2D(ptA.X, ptA.Y, dBrg, dAlong, ptOut.X, ptOut.Y)
            BrgDistCalc2D(ptOut.X, ptOut.Y, dBrg + Math.PI / 2, dOffset, ptOut.X, ptOut.Y)
            Return ptOut
        End Function

        ' The bearing of the segment holding chainage dChain.
        Public Function CalcBearingDownLine(ByVal pts As List(Of dPT3d), ByVal dChain As Double) As Double
            Dim dSegStart As Double = 0
            Dim iSeg As Integer = FindSegmentDownLine(pts, dChain, dSegStart)
            If iSeg < 0 Then Return 0
            Return GetBearing(pts(iSeg).X, pts(iSeg).Y, pts(iSeg + 1).X, pts(iSeg + 1).Y)
        End Function

        ' Chainage and offset (positive to the right of travel) of pt at the nearest place on the
        ' line: square onto a segment, or a vertex for a point outside a bend. False when that
        ' place is before the start or past the end of the line.
        Public Function CalcChainageDownLine(ByVal pts As List(Of dPT3d), ByVal pt As dPT3d, ByRef dChain As Double, ByRef dOffset As Double) As Boolean
            Dim bFound As Boolean = False
            Dim bOffEnd As Boolean = False
            Dim dBest As Double = 0
            Dim dCum As Double = 0
            For i As Integer = 0 To pts.Count - 2
                Dim dX As Double = pts(i + 1).X - pts(i).X
                Dim dY As Double = pts(i + 1).Y - pts(i).Y
                Dim dLen As Double = Math.Sqrt(dX * dX + dY * dY)
                If dLen > 0 Then
                    Dim dAlong As Double = ((pt.X - pts(i).X) * dX + (pt.Y - pts(i).Y) * dY) / dLen
                    Dim dAcross As Double = ((pt.X - pts(i).X) * dY - (pt.Y - pts(i).Y) * dX) / dLen
                    Dim dAt As Double = Math.Max(0, Math.Min(dLen, dAlong))
                    Dim dDist As Double = GetDist(pt.X, pt.Y, pts(i).X + dX * dAt / dLen, pts(i).Y + dY * dAt / dLen)
                    If Not bFound Or dDist < dBest Then
                        dChain = dCum + dAt
                        dOffset = If(dAcross < 0, -dDist, dDist)
                        dBest = dDist
                        bOffEnd = (i = 0 And dAlong < 0) Or (i = pts.Count - 2 And dAlong > dLen)
                        bFound = True
                    End If
                End If
                dCum += dLen
            Next
            Return bFound And Not bOffEnd
        End Function

        ' Easting/Northing fields worked out from the geometry: Point and Start take the first
        ' point, End the last, Central the middle of a line by length, the centroid of a polygon
        ' or the point itself. Other names, or no geometry, give sValue.
        Public Function CalulateGeometryField(ByVal sFieldName As String, ByVal sWKT As String, ByVal sValue As String) As String
            Dim pts As New List(Of dPT3d)
            If WKTtoPTS(sWKT, pts) = 0 Then Return sValue
            Select Case sFieldName
                Case "PointEasting", "StartEasting"
                    Return NumToWKT(pts.First.X)
                Case "PointNorthing", "StartNorthing"
                    Return NumToWKT(pts.First.Y)
                Case "EndEasting"
                    Return NumToWKT(pts.Last.X)
                Case "EndNorthing"
                    Return NumToWKT(pts.Last.Y)
                Case "CentralEasting"
                    Return NumToWKT(CentralPoint(sWKT, pts).X)
                Case "CentralNorthing"
                    Return NumToWKT(CentralPoint(sWKT, pts).Y)
            End Select
            Return sValue
        End Function

        Private Function CentralPoint(ByVal sWKT As String, ByVal pts As List(Of dPT3d)) As dPT3d
            If sWKT.StartsWith("POLYGON") Then
                ' Area centroid of the ring; a ring with no area gives the mean of its points.
                Dim dArea2 As Double = 0
                Dim dCX As Double = 0
                Dim dCY As Double = 0
                For i As Integer = 0 To pts.Count - 1
                    Dim ptA As dPT3d = pts(i)
                    Dim ptB As dPT3d = pts((i + 1) Mod pts.Count)
                    ' Relative to the first point, to keep grid coordinates precise.
                    Dim dAX As Double = ptA.X - pts(0).X
                    Dim dAY As Double = ptA.Y - pts(0).Y
                    Dim dBX As Double = ptB.X - pts(0).X
                    Dim dBY As Double = ptB.Y - pts(0).Y
                    Dim dCross As Double = dAX * dBY - dBX * dAY
                    dArea2 += dCross
                    dCX += (dAX + dBX) * dCross
                    dCY += (dAY + dBY) * dCross
                Next
                If dArea2 <> 0 Then
                    Return New dPT3d(pts(0).X + dCX / (3 * dArea2), pts(0).Y + dCY / (3 * dArea2), 0)
                End If
                Return New dPT3d(pts.Average(Function(p) p.X), pts.Average(Function(p) p.Y), 0)
            End If
            If sWKT.StartsWith("LINESTRING") Then
                Return CalcXYDownLine(pts, CalcTotalLength(pts, False) / 2, 0)
            End If
            Return pts.First
        End Function

    End Module

End Namespace
