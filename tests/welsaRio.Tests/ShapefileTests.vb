Imports System.Globalization
Imports System.Text

' Jobs 30, 31 and 33: welsaRio.JFLtoSHP. Classes are named Kshp*.
Public Class ShapefileTests

    ''' <summary>
    ''' Holds each key's value from before its first change in this test. xUnit makes a new instance
    ''' for each test, so the saved values never cross tests.
    ''' </summary>
    Private ReadOnly _saved As New Dictionary(Of String, String)

    ' Sets a setting, remembering its old value for RestoreSettings (called in Finally).
    Private Sub UseSetting(ByVal sKey As String, ByVal sValue As String)
        ' Only the first change of a key saves the old value. Setting a key twice still restores
        ' what it held before the test.
        If Not _saved.ContainsKey(sKey) Then _saved(sKey) = pelritoUtils.GetConfigSetting(sKey)
        pelritoUtils.SetConfigSetting(sKey, sValue)
    End Sub

    Private Sub RestoreSettings()
        For Each kv In _saved
            pelritoUtils.SetConfigSetting(kv.Key, kv.Value)
        Next
    End Sub

    Private Shared Sub WriteForm(ByVal sClass As String, ByVal sStyle As String, ByVal ParamArray fields As String())
        ' Every form written here declares Point, whatever the class's geometry; only the style
        ' differs.
        Dim lines As New List(Of String) From {"{FeatureType:""Point"",FeatureStyling:""" & sStyle & """},", "["}
        ' Each field is wrapped in braces and given a trailing comma, as form field lines are.
        lines.AddRange(fields.Select(Function(f) "{" & f & "},"))
        lines.Add("]")
        Directory.CreateDirectory(pelritoUtils.GetMyDaldarixFormsFolder())
        File.WriteAllLines(pelritoUtils.GetFormFilePath(sClass), lines)
    End Sub

    ' Writes in.JFL (a job header and the records) into the folder and exports it there.
    Private Shared Function Export(ByVal sFolder As String, ByVal bAuto As Boolean, ByVal ParamArray records As String()) As Integer
        ' The job header line goes first, and the records follow one per line.
        Dim sJFL As String = WriteInput(sFolder, "in.JFL", {"{Name:""job""},"}.Concat(records).ToArray)
        ' The tests compare this result with the number of records exported, for example 4 for
        ' Pole1, Pole2, Kerb and Area.
        Return New welsaRio.JFLtoSHP().ConvertJFLtoSHP(sJFL, sFolder, bAuto)
    End Function

    ' Imports the shapefile and returns the JFL's records (the job header dropped).
    Private Shared Function Import(ByVal oConverter As welsaRio.JFLtoSHP, ByVal sSHP As String) As String()
        ' For example, KshpPole.SHP imports to KshpPole.imported.JFL in the same folder.
        Dim sJFL As String = Path.ChangeExtension(sSHP, ".imported.JFL")
        Assert.True(oConverter.ConvertSHPtoJFL(sSHP, sJFL, "tester"))
        Return File.ReadAllLines(sJFL).Skip(1).ToArray
    End Function

    Private Shared Function BigEndian(ByVal b As Byte(), ByVal i As Integer) As Integer
        ' The shapefile header's file code, file length and record headers are big-endian. For
        ' example, bytes 00 00 27 0A give 9994.
        Return (CInt(b(i)) << 24) Or (CInt(b(i + 1)) << 16) Or (CInt(b(i + 2)) << 8) Or b(i + 3)
    End Function

    ' name:typeLength of each DBF field descriptor
    Private Shared Function DbfFields(ByVal sDBF As String) As String()
        Dim b As Byte() = File.ReadAllBytes(sDBF)
        Dim fields As New List(Of String)
        ' Descriptors start at 32 and end one byte before the header length, which is read at
        ' offset 8. For a 3-field header of 129 bytes, i runs 32, 64, 96, and 128 passes the limit
        ' of 127.
        For i As Integer = 32 To BitConverter.ToInt16(b, 8) - 2 Step 32
            ' The name is the first 11 bytes up to the first zero, followed by the type letter and
            ' the length byte, for example "Condition:C20".
            fields.Add(Encoding.ASCII.GetString(b, i, 11).Split(ChrW(0))(0) & ":" & ChrW(b(i + 11)) & b(i + 16))
        Next
        Return fields.ToArray
    End Function

    Private Shared ReadOnly PoleForm As String() = {"FieldName:""Condition"",FieldType:""Text"",FieldLength:""20""",
                                                    "FieldName:""Survey Date"",FieldType:""Date/Time""",
                                                    "FieldName:""Height"",FieldType:""Numeric"",FieldLength:""8"""}
    Private Const Pole1 As String = "{_CLASS:""KshpPole"",_FOID:""P1"",_GEOM:""POINT(500000 600000 12)"",Condition:""Good"",Survey Date:""03/02/2021"",Height:""4.5""},"
    Private Const Pole2 As String = "{_CLASS:""KshpPole"",_FOID:""P2"",_GEOM:""POINT(500010 600020 13)"",Condition:""Bad"",Survey Date:""04/02/2021"",Height:""6""},"
    Private Const Kerb As String = "{_CLASS:""KshpKerb"",_FOID:""L1"",_GEOM:""LINESTRING(500000 600000 1,500100 600050 2,500200 600000 3)""},"
    Private Const Area As String = "{_CLASS:""KshpArea"",_FOID:""A1"",_GEOM:""POLYGON(500000 600000 5,500100 600000 6,500100 600100 7,500000 600000 5)"",Surface:""Grass""},"

    <Fact>
    Public Sub ConvertJFLtoSHP_WritesWellFormedShpShxDbfAndPrjPerClass()
        Try
            UseSetting("EXPORT3DSHP", "")
            UseSetting("GPSPROJECTION", "ITM")
            WriteForm("KshpPole", "Yellow,1", PoleForm)
            WriteForm("KshpArea", "Green,1", "FieldName:""Surface"",FieldType:""Text"",FieldLength:""10""")
            Dim sFolder As String = NewFolder()
            ' Three classes are exported, one SHP/SHX/DBF/PRJ set per class, and KshpKerb has no
            ' form.
            Assert.Equal(4, Export(sFolder, False, Pole1, Pole2, Kerb, Area))

            For Each sClass In {"KshpPole", "KshpKerb", "KshpArea"}
                Dim shp As Byte() = File.ReadAllBytes(Path.Combine(sFolder, sClass & ".SHP"))
                Dim shx As Byte() = File.ReadAllBytes(Path.Combine(sFolder, sClass & ".SHX"))
                Assert.Equal(9994, BigEndian(shp, 0))
                Assert.Equal(9994, BigEndian(shx, 0))
                ' The length at offset 24 counts 16-bit words, so doubled it must equal the file
                ' size.
                Assert.Equal(shp.Length, BigEndian(shp, 24) * 2)
                Assert.Equal(shx.Length, BigEndian(shx, 24) * 2)
                ' The version at 28 is little-endian, unlike the header fields before it.
                Assert.Equal(1000, BitConverter.ToInt32(shp, 28))
                ' each SHX entry points at a record of the length it gives; records are numbered from 1
                Dim iNext As Integer = 100
                For i As Integer = 100 To shx.Length - 8 Step 8
                    Assert.Equal(iNext, BigEndian(shx, i) * 2)
                    Assert.Equal((i - 100) \ 8 + 1, BigEndian(shp, iNext))
                    Assert.Equal(BigEndian(shx, i + 4), BigEndian(shp, iNext + 4))
                    ' The next record starts after this record's 8-byte header and its content
                    ' length in words times 2. Ending exactly at shp.Length means no gap or
                    ' leftover bytes.
                    iNext += 8 + BigEndian(shx, i + 4) * 2
                Next
                Assert.Equal(shp.Length, iNext)
                ' The PRJ follows GPSPROJECTION ITM.
                Assert.StartsWith("PROJCS[""IRENET95_Irish_Transverse_Mercator""", File.ReadAllText(Path.Combine(sFolder, sClass & ".PRJ")))
            Next
            Dim poleShp As Byte() = File.ReadAllBytes(Path.Combine(sFolder, "KshpPole.SHP"))
            Assert.Equal(1, BitConverter.ToInt32(poleShp, 32))
            ' A point record is 8 header bytes plus 20 content bytes (type and X, Y). The second
            ' record therefore starts at 128, and its X lies 12 bytes in: 500010.
            Assert.Equal(500010.0, BitConverter.ToDouble(poleShp, 128 + 12))
            Dim kerbShp As Byte() = File.ReadAllBytes(Path.Combine(sFolder, "KshpKerb.SHP"))
            ' Shape type 3 is a polyline. Its box begins at 36, so Xmax is at 52.
            Assert.Equal(3, BitConverter.ToInt32(kerbShp, 32))
            Assert.Equal(500200.0, BitConverter.ToDouble(kerbShp, 52))    ' the box holds the line's last point
            Assert.Equal(3, BitConverter.ToInt32(kerbShp, 148))           ' points in the record
            Dim areaShp As Byte() = File.ReadAllBytes(Path.Combine(sFolder, "KshpArea.SHP"))
            ' Type 5 is a polygon. Its 4 points include the closing repeat of the first.
            Assert.Equal(5, BitConverter.ToInt32(areaShp, 32))
            Assert.Equal(4, BitConverter.ToInt32(areaShp, 148))

            Dim dbf As Byte() = File.ReadAllBytes(Path.Combine(sFolder, "KshpPole.DBF"))
            Assert.Equal(3, dbf(0))
            Assert.Equal(2, BitConverter.ToInt32(dbf, 4))
            ' 32 header bytes, 3 descriptors of 32 bytes, and the terminator make 129.
            Assert.Equal(32 + 3 * 32 + 1, BitConverter.ToInt16(dbf, 8))
            ' The deletion flag, Condition 20, the date 8 and Height 8 make 37 bytes per record.
            Assert.Equal(1 + 20 + 8 + 8, BitConverter.ToInt16(dbf, 10))
            Assert.Equal({"Condition:C20", "SurveyDate:D8", "Height:N8"}, DbfFields(Path.Combine(sFolder, "KshpPole.DBF")))
            ' The last header byte, at 129 - 1, is the terminator 13.
            Assert.Equal(13, dbf(128))
            ' Each record starts with a space as its deletion flag. Text and numbers are
            ' left-justified and space-padded, and dates change from 03/02/2021 to 20210203. The
            ' file ends with 26.
            Assert.Equal(" " & "Good".PadRight(20) & "20210203" & "4.5".PadRight(8) & " " & "Bad".PadRight(20) & "20210204" & "6".PadRight(8) & ChrW(26),
                         Encoding.ASCII.GetString(dbf, 129, dbf.Length - 129))
            Assert.Equal({"Surface:C10"}, DbfFields(Path.Combine(sFolder, "KshpArea.DBF")))
        Finally
            RestoreSettings()
        End Try
    End Sub

    <Fact>
    Public Sub ConvertJFLtoSHP_WritesZShapesWhenExport3DSHPIs1()
        Try
            ' With "1", shapes are written as the Z types 11, 13 and 15, in place of 1, 3 and 5.
            UseSetting("EXPORT3DSHP", "1")
            Dim sFolder As String = NewFolder()
            Assert.Equal(3, Export(sFolder, False, Pole1, Kerb, Area))
            For Each c In {New With {.Name = "KshpPole", .Type = 11, .Z = {12.0}},
                           New With {.Name = "KshpKerb", .Type = 13, .Z = {1.0, 2.0, 3.0}},
                           New With {.Name = "KshpArea", .Type = 15, .Z = {5.0, 6.0, 7.0, 5.0}}}
                Dim shp As Byte() = File.ReadAllBytes(Path.Combine(sFolder, c.Name & ".SHP"))
                Dim shx As Byte() = File.ReadAllBytes(Path.Combine(sFolder, c.Name & ".SHX"))
                Assert.Equal(c.Type, BitConverter.ToInt32(shp, 32))
                ' There is one record, at 100; its shape type follows the 8-byte record header, at
                ' 108.
                Assert.Equal(c.Type, BitConverter.ToInt32(shp, 108))
                ' one record: its length (in the SHP and the SHX) covers the Z values that end it
                Assert.Equal(shp.Length, 108 + BigEndian(shp, 104) * 2)
                Assert.Equal(BigEndian(shp, 104), BigEndian(shx, 104))
                For i As Integer = 0 To c.Z.Length - 1
                    ' The Z values end the record in order. For the area's 4 values, the first is
                    ' 32 bytes from the end.
                    Assert.Equal(c.Z(i), BitConverter.ToDouble(shp, shp.Length - 8 * (c.Z.Length - i)))
                Next
            Next
        Finally
            RestoreSettings()
        End Try
    End Sub

    <Fact>
    Public Sub ConvertJFLtoSHP_AutoModeExportsClassesWithAFormAndCopiesTemplates()
        Dim sTemplates As String = pelritoUtils.GetMyDaldarixFormsFolder() & "\Templates"
        Try
            UseSetting("EXPORT3DSHP", "")
            WriteForm("KshpPole", "Yellow,1", PoleForm)
            Directory.CreateDirectory(sTemplates)
            File.WriteAllText(sTemplates & "\KshpPole.LYR", "layer")
            File.WriteAllText(sTemplates & "\KshpMap.mxd", "map")
            Dim sFolder As String = Path.Combine(NewFolder(), "Export1")
            Directory.CreateDirectory(sFolder)
            ' Auto mode exports only classes that have a form: KshpPole, and not KshpNoForm. The
            ' result counts that one record.
            Assert.Equal(1, Export(sFolder, True, Pole1, "{_CLASS:""KshpNoForm"",_FOID:""N1"",_GEOM:""POINT(1 2)""},"))
            Assert.True(File.Exists(Path.Combine(sFolder, "KshpPole.SHP")))
            Assert.False(File.Exists(Path.Combine(sFolder, "KshpNoForm.SHP")))
            ' The class's .LYR template is copied beside its shapefile as KshpPole.lyr.
            Assert.Equal("layer", File.ReadAllText(Path.Combine(sFolder, "KshpPole.lyr")))
            ' The .mxd template is copied under the export folder's name, Export1.mxd.
            Assert.Equal("map", File.ReadAllText(Path.Combine(sFolder, "Export1.mxd")))
        Finally
            File.Delete(sTemplates & "\KshpPole.LYR")
            File.Delete(sTemplates & "\KshpMap.mxd")
            RestoreSettings()
        End Try
    End Sub

    <Fact>
    Public Sub ConvertSHPtoJFL_GivesBackClassesCoordinatesAndAttributes()
        Try
            UseSetting("EXPORT3DSHP", "")
            WriteForm("KshpPole", "Yellow,1", PoleForm)
            WriteForm("KshpArea", "Green,1", "FieldName:""Surface"",FieldType:""Text"",FieldLength:""10""")
            Dim sFolder As String = NewFolder()
            Export(sFolder, False, Pole1, Pole2, Kerb, Area)
            Dim oConverter As New welsaRio.JFLtoSHP
            Dim progress As New List(Of Integer)
            ' Progress values are collected across the imports. For the two-record pole file, the
            ' expected values are 0 and 50.
            AddHandler oConverter.eProgress, Sub(i) progress.Add(i)

            Dim poles As String() = Import(oConverter, Path.Combine(sFolder, "KshpPole.SHP"))
            Assert.Equal(2, poles.Length)
            ' The FOID comes back as "ESRI-" and a number, and Z reads 0 in this 2D export. _STYLE
            ' comes from the class's form, the field is named as in the DBF (SurveyDate), and the
            ' date returns as dd/MM/yyyy.
            Assert.Matches("^\{_CLASS:""KshpPole"",_FOID:""ESRI-\d+"",_GEOM:""POINT\(500000 600000 0\)"",_STYLE:""Yellow,1"",Condition:""Good"",SurveyDate:""03/02/2021"",Height:""4.5""\},$", poles(0))
            Assert.Contains("_GEOM:""POINT(500010 600020 0)""", poles(1))
            Assert.Contains("Condition:""Bad"",SurveyDate:""04/02/2021"",Height:""6""", poles(1))
            Assert.NotEqual(pelritoUtils.ExtractJSONfield("_FOID", poles(0)), pelritoUtils.ExtractJSONfield("_FOID", poles(1)))
            Assert.Equal({0, 50}, progress.ToArray)
            ' The same files with lower-case extensions give the same records (the FOIDs aside).
            Dim sLower As String = Directory.CreateDirectory(Path.Combine(sFolder, "lower")).FullName
            For Each sExt In {"SHP", "SHX", "DBF"}
                File.Copy(Path.Combine(sFolder, "KshpPole." & sExt), Path.Combine(sLower, "KshpPole." & sExt.ToLower))
            Next
            ' Cutting each record at ",_GEOM" drops the class and the FOID, which differs between
            ' imports.
            Assert.Equal(poles.Select(Function(s) s.Substring(s.IndexOf(",_GEOM"))),
                         Import(oConverter, Path.Combine(sLower, "KshpPole.shp")).Select(Function(s) s.Substring(s.IndexOf(",_GEOM"))))

            Dim kerbs As String() = Import(oConverter, Path.Combine(sFolder, "KshpKerb.SHP"))
            Assert.Single(kerbs)
            Assert.Contains("_CLASS:""KshpKerb""", kerbs(0))
            ' Line and polygon coordinates come back with seven decimals and Z with three, unlike
            ' the plain numbers of points.
            Assert.Contains("_GEOM:""LINESTRING(500000.0000000 600000.0000000 0.000,500100.0000000 600050.0000000 0.000,500200.0000000 600000.0000000 0.000)""", kerbs(0))

            Dim areas As String() = Import(oConverter, Path.Combine(sFolder, "KshpArea.SHP"))
            Assert.Contains("_CLASS:""KshpArea""", areas(0))
            Assert.Contains("_GEOM:""POLYGON(500000.0000000 600000.0000000 0.000,500100.0000000 600000.0000000 0.000,500100.0000000 600100.0000000 0.000,500000.0000000 600000.0000000 0.000)""", areas(0))
            Assert.Contains("Surface:""Grass""", areas(0))

            ' A missing shapefile gives False rather than an exception.
            Assert.False(oConverter.ConvertSHPtoJFL(Path.Combine(sFolder, "missing.SHP"), Path.Combine(sFolder, "missing.JFL"), "tester"))
        Finally
            RestoreSettings()
        End Try
    End Sub

    ' An import that fails (a DBF whose records are shorter than its fields) closes its files and
    ' its JFL, so the next import opens them again.
    <Fact>
    Public Sub ConvertSHPtoJFL_ReleasesItsFilesWhenAnImportFails()
        Try
            UseSetting("EXPORT3DSHP", "")
            WriteForm("KshpPole", "Yellow,1", PoleForm)
            Dim sFolder As String = NewFolder()
            Export(sFolder, False, Pole1, Pole2)
            Dim sBad As String = Directory.CreateDirectory(Path.Combine(sFolder, "bad")).FullName
            For Each sExt In {"SHP", "SHX", "DBF"}
                File.Copy(Path.Combine(sFolder, "KshpPole." & sExt), Path.Combine(sBad, "KshpPole." & sExt))
            Next
            Dim dbf As Byte() = File.ReadAllBytes(Path.Combine(sBad, "KshpPole.DBF"))
            ' Byte 10 is the low byte of the record length, 37 here. Setting it to 10 makes each
            ' record shorter than its fields.
            dbf(10) = 10    ' the record length
            File.WriteAllBytes(Path.Combine(sBad, "KshpPole.DBF"), dbf)
            Dim oConverter As New welsaRio.JFLtoSHP
            Assert.False(oConverter.ConvertSHPtoJFL(Path.Combine(sBad, "KshpPole.SHP"), Path.Combine(sBad, "bad.JFL"), "tester"))
            ' The failed import leaves its JFL with only the job header.
            Assert.Single(File.ReadAllLines(Path.Combine(sBad, "bad.JFL")))     ' the job header
            ' The same converter still imports the good copy, with both records.
            Assert.Equal(2, Import(oConverter, Path.Combine(sFolder, "KshpPole.SHP")).Length)
        Finally
            RestoreSettings()
        End Try
    End Sub

    ' Lat/long shapes, single or in parts, go to grid through GPSCOORDSYS unless MAINTAINSHPLATLNG
    ' is 1 or GPSCOORDSYS is empty.
    <Theory>
    <InlineData("Integrated ITM", "", 715825.83, 734698.02, 0.05)>
    <InlineData("Integrated ITM", "1", -6.26031, 53.349804, 0.0000001)>
    <InlineData("", "", -6.26031, 53.349804, 0.0000001)>
    Public Sub ConvertSHPtoJFL_ConvertsLatLngToGridUnlessMaintained(ByVal sCoordSys As String, ByVal sMaintain As String, ByVal dX As Double, ByVal dY As Double, ByVal dTolerance As Double)
        Try
            UseSetting("GPSCOORDSYS", sCoordSys)
            UseSetting("EXPORT3DSHP", "")
            UseSetting("MAINTAINSHPLATLNG", sMaintain)
            Dim sFolder As String = NewFolder()
            ' The line's third point repeats the first, so a second part starting there also
            ' begins at that lat/long point.
            Export(sFolder, False, "{_CLASS:""KshpLL"",_FOID:""x"",_GEOM:""POINT(-6.260310 53.349804)""},",
                   "{_CLASS:""KshpLLLine"",_FOID:""y"",_GEOM:""LINESTRING(-6.260310 53.349804,-6.25 53.35,-6.260310 53.349804,-6.24 53.36)""},")
            ' the line made two parts, each starting at the point
            Dim sLine As String = Path.Combine(sFolder, "KshpLLLine.SHP")
            Dim shp As List(Of Byte) = File.ReadAllBytes(sLine).ToList
            ' The line record starts at 100. After its 8-byte header, 4-byte type and 32-byte box,
            ' NumParts sits at 144 and becomes 2.
            shp(144) = 2
            ' The parts array starts at 152 with index 0. Inserting index 2 after it makes the
            ' second part start at the third point.
            shp.InsertRange(156, BitConverter.GetBytes(2))
            File.WriteAllBytes(sLine, shp.ToArray)
            ' The point file gives one geometry and the two-part line gives the other two, making
            ' three.
            Dim geoms As String() = Import(New welsaRio.JFLtoSHP, Path.Combine(sFolder, "KshpLL.SHP")).Concat(Import(New welsaRio.JFLtoSHP, sLine)).
                Select(Function(s) pelritoUtils.ExtractJSONfield("_GEOM", s)).ToArray
            Assert.Equal(3, geoms.Length)
            For Each sGeom In geoms
                ' The text after "(" is split on spaces and commas, so parts(0) and parts(1) are
                ' the first point's X and Y.
                Dim parts As String() = sGeom.Substring(sGeom.IndexOf("(") + 1).Split(" "c, ","c)
                ' Each geometry starts at the same lat/long point, so all three must meet the one
                ' expected pair: grid within 0.05, or degrees within 0.0000001.
                Assert.InRange(Double.Parse(parts(0), CultureInfo.InvariantCulture), dX - dTolerance, dX + dTolerance)
                Assert.InRange(Double.Parse(parts(1), CultureInfo.InvariantCulture), dY - dTolerance, dY + dTolerance)
            Next
        Finally
            RestoreSettings()
        End Try
    End Sub

    Private Shared ReadOnly SignPostForm As String() = {"FieldName:""Condition"",FieldType:""Text"",FieldLength:""20""",
                                                        "FieldName:""Ref"",FieldType:""Text"",FieldLength:""6""",
                                                        "FieldName:""ITEM_TY_CO"",FieldType:""Text"",FieldLength:""4"""}

    Private Function ExportSignPosts(ByVal sSecondType As String) As String
        UseSetting("EXPORT3DSHP", "")
        WriteForm("KshpSignPost", "Yellow,1", SignPostForm)
        Dim sFolder As String = NewFolder()
        ' Only S2 carries ITEM_TY_CO, with the value passed in. S1 and S3 lack the field.
        Export(sFolder, False, "{_CLASS:""KshpSignPost"",_FOID:""S1"",_GEOM:""POINT(500000 600000)"",Condition:""Good"",Ref:""R7""},",
               "{_CLASS:""KshpSignPost"",_FOID:""S2"",_GEOM:""POINT(500001 600001)"",Condition:""Bad"",Ref:""R8"",ITEM_TY_CO:""" & sSecondType & """},",
               "{_CLASS:""KshpSignPost"",_FOID:""S3"",_GEOM:""POINT(500002 600002)"",Condition:""Fair"",Ref:""R9""},")
        Return Path.Combine(sFolder, "KshpSignPost.SHP")
    End Function

    ' SetSetting: DUPLICATEFOIDONIMOPRT and COMPANYNAME, with the FOID field IMPORTCSVFOIDFIELD names.
    <Fact>
    Public Sub SetSetting_ChangesTheFOIDsOfAnImport()
        Try
            Dim sSHP As String = ExportSignPosts("")
            ' The FOID is taken from the Ref field, and Ref then leaves the attributes.
            UseSetting("IMPORTCSVFOIDFIELD", "Ref")
            Dim sLine As String = Import(New welsaRio.JFLtoSHP, sSHP)(0)
            Assert.Equal("R7", pelritoUtils.ExtractJSONfield("_FOID", sLine))
            Assert.DoesNotContain("Ref:", sLine)

            Dim oDuplicate As New welsaRio.JFLtoSHP
            ' The setting applies to this converter only. With IMPORTCSVFOIDFIELD still Ref, the
            ' FOID becomes "KshpSign-" and the Ref value, and Ref stays as a field.
            oDuplicate.SetSetting("DUPLICATEFOIDONIMOPRT", "True")
            sLine = Import(oDuplicate, sSHP)(0)
            Assert.Equal("KshpSign-R7", pelritoUtils.ExtractJSONfield("_FOID", sLine))
            Assert.Contains("Ref:""R7""", sLine)

            UseSetting("IMPORTCSVFOIDFIELD", "")
            Dim oCompany As New welsaRio.JFLtoSHP
            ' With no FOID field, the company name set on this converter adds two letters after
            ' "ESRI-".
            oCompany.SetSetting("COMPANYNAME", "Acme Roads")
            Assert.Matches("^ESRI-AR-\d+$", pelritoUtils.ExtractJSONfield("_FOID", Import(oCompany, sSHP)(0)))
        Finally
            RestoreSettings()
        End Try
    End Sub

    ' K-AttributeMapping.TXT: "Class>NewClass" then "field:newfield" lines; a short ITEM_TY_CO
    ' value is looked up there too; a record without one keeps the file's class.
    <Fact>
    Public Sub ConvertSHPtoJFL_MapsClassesAndFieldsThroughTheAttributeMapping()
        Dim sMapping As String = pelritoUtils.GetMyDaldarixDesktopDataFolder() & "\K-AttributeMapping.TXT"
        Try
            Dim sSHP As String = ExportSignPosts("SP")
            ' KshpPost's form has no fields; it supplies the style Red,2 for the mapped class.
            WriteForm("KshpPost", "Red,2")
            Directory.CreateDirectory(pelritoUtils.GetMyDaldarixDesktopDataFolder())
            ' The lines map the class KshpSignPost to KshpPost and rename Condition to State. The
            ' ITEM_TY_CO value SP maps to KshpLamp.
            File.WriteAllLines(sMapping, {"KshpSignPost>KshpPost", "Condition:State", "SP>KshpLamp"})
            Dim lines As String() = Import(New welsaRio.JFLtoSHP, sSHP)
            Assert.StartsWith("{_CLASS:""KshpPost"",", lines(0))
            Assert.Contains("_STYLE:""Red,2"",State:""Good"",Ref:""R7""", lines(0))
            ' S2's ITEM_TY_CO of SP sends it to KshpLamp, and Condition still becomes State.
            Assert.StartsWith("{_CLASS:""KshpLamp"",", lines(1))
            Assert.Contains("State:""Bad""", lines(1))
            ' S3 has no ITEM_TY_CO, so it takes the file's mapped class.
            Assert.StartsWith("{_CLASS:""KshpPost"",", lines(2))
            Assert.Contains("_STYLE:""Red,2"",State:""Fair""", lines(2))
        Finally
            File.Delete(sMapping)
            RestoreSettings()
        End Try
    End Sub

    ' DBF field names: spaces to _, a leading _ dropped, an 11-character name loses its _s,
    ' "a//b" keeps b, longer names are cut to 10 and numbered to stay unique.
    <Fact>
    Public Sub ConvertJFLtoSHP_CutsFieldNamesToTenUniqueCharacters()
        Try
            UseSetting("EXPORT3DSHP", "")
            WriteForm("KshpNames", "Yellow,1", "FieldName:""Inspection Number"",FieldType:""Text"",FieldLength:""3""",
                      "FieldName:""Inspection Name"",FieldType:""Text"",FieldLength:""3""",
                      "FieldName:""Inspection Notes"",FieldType:""Text"",FieldLength:""3""",
                      "FieldName:""Survey Date"",FieldType:""Date/Time""",
                      "FieldName:""_Hidden"",FieldType:""Text"",FieldLength:""3""",
                      "FieldName:""Group//Colour"",FieldType:""Text"",FieldLength:""3""")
            Dim sFolder As String = NewFolder()
            Export(sFolder, False, "{_CLASS:""KshpNames"",_FOID:""N1"",_GEOM:""POINT(1 2)""},")
            ' "Inspection Number" becomes Inspection_Number and is cut to Inspection. The next two
            ' names cut to the same text, so they are numbered Inspectio2 and Inspectio3. "Survey
            ' Date" becomes Survey_Date, 11 characters, and loses its underscore. "_Hidden" loses
            ' its leading underscore, and "Group//Colour" keeps Colour.
            Assert.Equal({"Inspection:C3", "Inspectio2:C3", "Inspectio3:C3", "SurveyDate:D8", "Hidden:C3", "Colour:C3"},
                         DbfFields(Path.Combine(sFolder, "KshpNames.DBF")))
        Finally
            RestoreSettings()
        End Try
    End Sub

    ' Dates go to the DBF as YYYYMMDD (a time dropped) and come back as dd/MM/yyyy; text and short numbers are kept.
    <Theory>
    <InlineData("4/2/2021 10:00:00", "20210204", "04/02/2021")>
    <InlineData("n/a", "n/a     ", "n/a")>
    <InlineData("0", "0       ", "0")>
    Public Sub DatesGoToYYYYMMDDAndBack(ByVal sDate As String, ByVal sInDBF As String, ByVal sBack As String)
        Try
            UseSetting("EXPORT3DSHP", "")
            WriteForm("KshpDated", "Yellow,1", "FieldName:""Survey Date"",FieldType:""Date/Time""")
            Dim sFolder As String = NewFolder()
            ' The date is read day first, so 4/2/2021 10:00:00 gives 20210204, with the time
            ' dropped.
            Export(sFolder, False, "{_CLASS:""KshpDated"",_FOID:""D1"",_GEOM:""POINT(500000 600000)"",Survey Date:""" & sDate & """},")
            Dim dbf As Byte() = File.ReadAllBytes(Path.Combine(sFolder, "KshpDated.DBF"))
            ' The one record begins after the 32-byte header, the one descriptor and the
            ' terminator. Its deletion flag is skipped, so these 8 bytes are the field. Values
            ' that are not dates are kept as text, padded to 8.
            Assert.Equal(sInDBF, Encoding.ASCII.GetString(dbf, 32 + 32 + 1 + 1, 8))
            Assert.Equal(sBack, pelritoUtils.ExtractJSONfield("SurveyDate", Import(New welsaRio.JFLtoSHP, Path.Combine(sFolder, "KshpDated.SHP"))(0)))
        Finally
            RestoreSettings()
        End Try
    End Sub

End Class
