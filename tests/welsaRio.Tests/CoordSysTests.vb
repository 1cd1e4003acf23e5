Imports pelritoDesktopCoordSys
Imports pelritoMaths

' pelrito.UKCoordSys through pelritoDesktopCoordSys (DesktopCoordSysConverter, the quick
' conversions of modCoordSys). Grid figures are checked against the projections' definitions.
Public Class CoordSysTests

    ' GRS80 meridian arc (a = 6378137, e2 = 0.0066943800229) in metres between two latitudes in
    ' degrees, by Simpson's rule over its definition: a(1-e2)/(1-e2 sin2 lat)^1.5 dlat. It gives
    ' 4984944.378 m from the equator to 45 N, the published figure.
    Private Shared Function MeridianArc(ByVal dLat1 As Double, ByVal dLat2 As Double) As Double
        Dim dH As Double = (dLat2 - dLat1) * Math.PI / 180 / 200, dSum As Double = 0
        For i As Integer = 0 To 200
            Dim dS As Double = Math.Sin(dLat1 * Math.PI / 180 + i * dH)
            dSum += If(i = 0 Or i = 200, 1, If(i Mod 2 = 1, 4, 2)) * 6378137 * (1 - 0.0066943800229) / Math.Pow(1 - 0.0066943800229 * dS * dS, 1.5)
        Next
        Return dSum * dH / 3
    End Function

    ' Converts the point (altitude 70) to grid, asserts that both conversions report success and
    ' that the grid point comes back to it within 3 cm (3E-7 degrees) and 1 cm of altitude, and
    ' returns the grid E, N, Z.
    Private Shared Function ToGridAndBack(ByVal oConv As DesktopCoordSysConverter, ByVal dLat As Double, ByVal dLng As Double) As Double()
        Dim dE, dN, dZ, dLat2, dLng2, dAlt As Double
        Assert.True(oConv.LatLngAlttoENZ(dLat, dLng, 70, dE, dN, dZ))
        Assert.True(oConv.ENZtoLatLngAlt(dE, dN, dZ, dLat2, dLng2, dAlt))
        Assert.Equal(dLat, dLat2, 0.0000003)
        Assert.Equal(dLng, dLng2, 0.0000003)
        Assert.Equal(70.0, dAlt, 0.01)
        Return {dE, dN, dZ}
    End Function

    ' The .DAT file's name chooses the system. The first point's grid figures come from the
    ' definitions: ITM and Irish Grid have their false origin at 53.5 N 8 W (ITM E 600000 N 750000;
    ' Irish Grid E 200000 N 250000 plus the code's fixed shift +49.209 -23.481); UTM on zone 30's
    ' central meridian (3 W, a zone other than the code's default 34N) at 45 N is E 500000,
    ' N 0.9996 x 4984944.378 (WGS84 meridian arc to 45 N); system 4 is degrees x 100000. The other
    ' two points lie south-west and north-east of it (52.0 N 8.5 W and 54.6 N 5.93 W for Ireland).
    <Theory>
    <InlineData("Integrated Ireland ITM", 53.5, -8.0, 600000.0, 750000.0)>
    <InlineData("Integrated Irish Grid", 53.5, -8.0, 200049.209, 249976.519)>
    <InlineData("Integrated UTM 30N", 45.0, -3.0, 500000.0, 4982950.4)>
    <InlineData("Integrated Degrees", 51.5, -0.12, -12000.0, 5150000.0)>
    Public Sub TheDatNameChoosesTheSystemToGridAndBack(ByVal sName As String, ByVal dLat As Double, ByVal dLng As Double, ByVal dE As Double, ByVal dN As Double)
        Dim oConv As New DesktopCoordSysConverter(Path.Combine(NewFolder(), sName & ".DAT"))
        Dim dENZ As Double() = ToGridAndBack(oConv, dLat, dLng)
        Assert.Equal(dE, dENZ(0), 0.01)
        Assert.Equal(dN, dENZ(1), 0.01)
        Assert.Equal(70.0, dENZ(2), 0.01)
        ToGridAndBack(oConv, dLat - 1.5, dLng - 0.5)
        ToGridAndBack(oConv, dLat + 1.1, dLng + 2.07)
    End Sub

    ' An OSTN shift grid of 3 rows: record (column c, row r) at byte 6 x (c + r x iRowLen) holds the
    ' E, N, Z shifts as Int16 mm from 100, -60, 50 m. Here E and N shifts grow 1 cm a cell (10c and
    ' 10r mm) and Z is 51.5 m, so the shift at a point is known from where it lies.
    Private Shared Sub WriteGrid(ByVal sFile As String, ByVal iRowLen As Integer)
        Using bw As New BinaryWriter(File.Create(sFile))
            For i As Integer = 0 To 3 * iRowLen - 1
                bw.Write(CShort(10 * (i Mod iRowLen)))
                bw.Write(CShort(10 * (i \ iRowLen)))
                bw.Write(CShort(1500))
            Next
        End Using
    End Sub

    ' System 1: OSTN02 (5 km cells, 141 a row), or OSTN15 (1 km cells, 701 a row, Z shifted too) when
    ' a file named with 15 for 02 is beside it, in a folder whose own name holds 02. On the central
    ' meridian 2 W, E is 400000 + the shift; N is -100000 + F0 0.9996012717 x the arc from 49 N.
    <Fact>
    Public Sub OstnShiftGridIsAppliedAndOstn15BesideItIsPreferred()
        Dim sFolder As String = Path.Combine(NewFolder(), "Survey02")
        Directory.CreateDirectory(sFolder)
        Dim sDat As String = Path.Combine(sFolder, "Integrated OSTN02.DAT")
        Dim dE, dN, dZ As Double
        ' No grid file: SetCoordSystem says False and the converter gives 0, 0 (False) to its job.
        Assert.False(New DesktopCoordSysConverter(sDat).LatLngAlttoENZ(49.91, -2, 70, dE, dN, dZ))
        Assert.True(dE = 0 And dN = 0)

        Dim dNtm As Double = -100000 + 0.9996012717 * MeridianArc(49, 49.91)
        WriteGrid(sDat, 141)
        Dim oConv As New DesktopCoordSysConverter(sDat)
        Dim dENZ As Double() = ToGridAndBack(oConv, 49.91, -2)
        Assert.Equal(400000 + 100 + 0.01 * 80, dENZ(0), 0.01)
        Assert.Equal(dNtm - 60 + 0.01 * dNtm / 5000, dENZ(1), 0.01)
        Assert.Equal(70.0, dENZ(2), 0.01)
        ' South of the origin latitude 49 N (negative N): no record, no shift.
        dENZ = ToGridAndBack(oConv, 48.6, -2)
        Assert.Equal(400000.0, dENZ(0), 0.01)
        Assert.Equal(-100000 - 0.9996012717 * MeridianArc(48.6, 49), dENZ(1), 0.01)

        WriteGrid(Path.Combine(sFolder, "Integrated OSTN15.DAT"), 701)
        dENZ = ToGridAndBack(New DesktopCoordSysConverter(sDat), 49.91, -2)
        Assert.Equal(400000 + 100 + 0.01 * 400, dENZ(0), 0.01)
        Assert.Equal(dNtm - 60 + 0.01 * dNtm / 1000, dENZ(1), 0.01)
        Assert.Equal(70 - 51.5, dENZ(2), 0.01)
    End Sub

    ' X is longitude, Y latitude: ITM's false origin 53.5 N 8 W is E 600000 N 750000.
    <Fact>
    Public Sub QuickConversionsTakeXAsLongitude()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim pt As dPT3d = quickLatLngtoEN(New dPT3d(-8, 53.5, 70))
        Assert.Equal("600000.00 750000.00 70.00", pt.X.ToString("0.00") & " " & pt.Y.ToString("0.00") & " " & pt.Z.ToString("0.00"))
        pt = quickENtoLatLng(New dPT3d(600000, 750000, 70))
        Assert.Equal("-8.0000000 53.5000000 70.00", pt.X.ToString("0.0000000") & " " & pt.Y.ToString("0.0000000") & " " & pt.Z.ToString("0.00"))
    End Sub

    ' A GPSCOORDSYS naming WGS84 leaves the point as it is. The quick converters keep the first
    ' converter they make for the process, and the WGS84 check comes before it is made only, so this
    ' runs in a fresh AppDomain.
    <Fact>
    Public Sub QuickLatLngtoENLeavesAWgs84PointAsItIs()
        Dim oDomain As AppDomain = AppDomain.CreateDomain("CoordSysWGS84", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            oDomain.DoCallBack(AddressOf ConvertInWgs84)
            Assert.Equal("-8 53.5 70", oDomain.GetData("pt"))
        Finally
            AppDomain.Unload(oDomain)
            pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        End Try
    End Sub

    Private Shared Sub ConvertInWgs84()
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "WGS84")
        Dim pt As dPT3d = quickLatLngtoEN(New dPT3d(-8, 53.5, 70))
        AppDomain.CurrentDomain.SetData("pt", pt.X & " " & pt.Y & " " & pt.Z)
    End Sub

End Class
