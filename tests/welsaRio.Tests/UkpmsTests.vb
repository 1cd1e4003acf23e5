' UKPMS HMD/HMV, the DVI bundle, DeptAg returns and the 1D repair design (jobs 19-23).
Public Class UkpmsTests

    ''' <summary>
    ''' Builds one JFL defect record in the form the converters read, ending with the comma each
    ''' record line carries. Width and the two attribute fields default to empty, so a test passes
    ''' them only when the code under test reads them.
    ''' </summary>
    Private Shared Function Defect(ByVal sSection As String, ByVal sXSP As String, ByVal sCode As String, ByVal sStart As String, ByVal sEnd As String,
                                   Optional ByVal sWidth As String = "", Optional ByVal sAtt2 As String = "", Optional ByVal sAtt3 As String = "") As String
        Return "{SECTIONREF:""" & sSection & """,_CLASS:""Defect_Polygon"",XSP:""" & sXSP & """,CODE:""" & sCode & """,WIDTH:""" & sWidth &
               """,STAR_CHAIN:""" & sStart & """,END_CHAIN:""" & sEnd & """,ATTRIB2:""" & sAtt2 & """,ATTRIB3:""" & sAtt3 & """},"
    End Function

    ''' <summary>
    ''' Builds a CL1 carriageway record 3.0 wide from chain 0 to sEnd. In the HMD tests the section
    ''' then runs at least to sEnd and is split into 20 m segments.
    ''' </summary>
    Private Shared Function Carriageway(ByVal sSection As String, ByVal sEnd As String) As String
        Return "{SECTIONREF:""" & sSection & """,_CLASS:""Carriageway_Polygon"",XSP:""CL1"",WIDTH:""3.0"",STAR_CHAIN:""0"",END_CHAIN:""" & sEnd & """},"
    End Function

    ' The HMD lines after the SECTION line and before DEND, joined by "|".
    Private Shared Function HmdBody(ByVal ParamArray lines As String()) As String
        Dim sFolder As String = NewFolder()
        Dim sErr As String = ""
        Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoHMD(WriteInput(sFolder, "in.JFL", lines), Path.Combine(sFolder, "out.HMD"), sErr))
        Dim sOut As List(Of String) = File.ReadAllLines(Path.Combine(sFolder, "out.HMD")).ToList
        ' If no SECTION\UKPMS line is found, FindIndex gives -1, so iFrom becomes 0 and the body
        ' starts at the top of the file. Either way, everything up to the first DEND line is
        ' joined.
        Dim iFrom As Integer = sOut.FindIndex(Function(s) s.StartsWith("SECTION\UKPMS")) + 1
        Return String.Join("|", sOut.Skip(iFrom).TakeWhile(Function(s) Not s.StartsWith("DEND")))
    End Function

    <Fact>
    Public Sub HmdWritesObservationsPer20mSegment()
        ' HMVDATE lives in the shared Settings.txt, so it is saved here and put back in Finally.
        ' The fixed value 240115 then appears as both dates on each SECTION line.
        Dim sOld As String = pelritoUtils.GetConfigSetting("HMVDATE")
        Try
            pelritoUtils.SetConfigSetting("HMVDATE", "240115")
            Dim sFolder As String = NewFolder()
            Dim sJFL As String = WriteInput(sFolder, "job.JFL", "{_CLASS:""JOBCARD"",_FOID:""J1""},", Carriageway("S1", "40"),
                                            Defect("S1", "CL1", "BFRN", "12", "24", "0.5"), Defect("S1", "CL1", "BCRW", "15.4", "47", "", "2"),
                                            Defect("S2", "CL1", "BUTS", "0", "10"))
            Dim sErr As String = ""
            ' The target is given as job.xyz, yet the outputs are read as job.HMD and job.txt, so
            ' the converter names its files from the target path with its own extensions.
            Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoHMD(sJFL, Path.Combine(sFolder, "job.xyz"), sErr))
            Dim sHMD As String() = File.ReadAllLines(Path.Combine(sFolder, "job.HMD"))
            Assert.Equal("HMSTART ukPMS 001 "" "" ; , \", sHMD(0))
            ' Only the first header line is checked; Skip(8) passes over the rest. Values are per
            ' 20 m segment. BFRN 12–24 at 0.5 wide gives 8×0.5=4 in 0–20 and 4×0.5=2 in 20–40.
            ' BCRW 15.4–47 gives lengths 4.6 (written as 5), then 20, then 7, each with its
            ' ATTRIB2 as OBVAL 22. S1 is 47 long, past the carriageway's 40, and S2 has no
            ' carriageway and ends at its defect's 10.
            Assert.Equal({"DSTART;",
                "SURVEY\DVI,,101,""DVI Survey "",20M,F,F;", "SECTION\UKPMS,,S1,F,F,M, 47,,240115,240115,,,""VALTAVIA"";",
                "OBSERV\1,BFRN,,CL1,0,20;", "OBVAL\1,,4,V;", "OBSERV\2,BCRW,,CL1,0,20;", "OBVAL\2,,5,V;", "OBVAL\22,2,,;",
                "OBSERV\3,BFRN,,CL1,20,40;", "OBVAL\1,,2,V;", "OBSERV\4,BCRW,,CL1,20,40;", "OBVAL\2,,20,V;", "OBVAL\22,2,,;",
                "OBSERV\5,BCRW,,CL1,40,47;", "OBVAL\2,,7,V;", "OBVAL\22,2,,;",
                "SURVEY\DVI,,101,""DVI Survey "",20M,F,F;", "SECTION\UKPMS,,S2,F,F,M, 10,,240115,240115,,,""VALTAVIA"";",
                "OBSERV\1,BUTS,,CL1,0,10;", "OBVAL\15,1,,;", "DEND\21;", "HMEND\30;"}, sHMD.Skip(8))
            ' The log beside the output records each section added and each segment processed.
            Dim sLog As String = File.ReadAllText(Path.Combine(sFolder, "job.txt"))
            Assert.Contains("Adding Section:S2", sLog)
            Assert.Contains("Processing Segment:40 to 47", sLog)
        Finally
            pelritoUtils.SetConfigSetting("HMVDATE", sOld)
        End Try
    End Sub

    ' One defect on a 20 m section whose CL1 carriageway is 3.0 wide: the class of its code
    ' picks the observation value.
    <Theory>
    <InlineData("BFRN", "0", "12", "0.5", "", "", "OBSERV\1,BFRN,,CL1,0,20;|OBVAL\1,,6,V;")>
    <InlineData("BLSS", "0", "5", "0.3", "", "", "OBSERV\1,BLSS,,CL1,0,20;|OBVAL\1,,1.5,V;")>
    <InlineData("KBMS", "0", "10", "", "", "", "OBSERV\1,KBMS,,CL1,0,20;|OBVAL\2,,10,V;")>
    <InlineData("KNNA", "0", "20", "", "", "", "OBSERV\1,KNNA,,CL1,0,20;|OBVAL\16,1,,;")>
    <InlineData("NECR", "2", "8", "", "Tran", "3", "OBSERV\1,NECR,,CL1,0,20;|OBVAL\19,2,,;|OBVAL\20,3,,;")>
    <InlineData("NNCR", "2", "8", "", "Tran", "3", "OBSERV\1,NNCR,,CL1,0,20;|OBVAL\19,2,,;|OBVAL\20,3,,;")>
    <InlineData("NFAU", "5", "0", "", "4", "2", "OBSERV\1,NFAU,,CL1,0,20;|OBVAL\2,,4,V;|OBVAL\21,2,,;")>
    <InlineData("BTC2", "5", "0", "", "6", "", "OBSERV\1,BTC2,,CL1,0,20;|OBVAL\4,,2,V;")>
    <InlineData("BTC2", "5", "0", "", "1", "", "")>
    <InlineData("ZZZZ", "0", "10", "", "", "", "OBSERV\1,ZZZZ,,CL1,0,20;|OBVAL\*******;")>
    Public Sub HmdClassifiesDefectCodes(ByVal sCode As String, ByVal sStart As String, ByVal sEnd As String, ByVal sWidth As String,
                                        ByVal sAtt2 As String, ByVal sAtt3 As String, ByVal sExpected As String)
        ' Traced cases: BFRN 0–12 at 0.5 gives area 6, and BLSS 0–5 at 0.3 gives 1.5. KBMS gives
        ' its length, 10. KNNA gives a flag of 1 rather than a size. NFAU with end 0 takes its
        ' value 4 from ATTRIB2 and writes ATTRIB3 as OBVAL 21. BTC2 with a count of 1 writes
        ' nothing at all. An unknown code keeps its OBSERV line but gets a starred OBVAL.
        Assert.Equal(sExpected, HmdBody(Carriageway("S1", "20"), Defect("S1", "CL1", sCode, sStart, sEnd, sWidth, sAtt2, sAtt3)))
    End Sub

    <Fact>
    Public Sub HmdGroupsRecordsBySegmentCodeAndLane()
        ' Records sharing segment, code and lane merge. The two BRUT records give 15, the mean of
        ' 10 and 20. The NLFU lengths 4 and 3 sum to 7. KNUS writes nothing, while BFRN 3–5 at
        ' width 1 gives 2. BTC1 at 40 with end 0 sits on a segment boundary, so it appears in both
        ' 20–40 and 40–60.
        Assert.Equal(String.Join("|", {
            "OBSERV\1,BRUT,,CL1,0,20;", "OBVAL\6,,15,V;",
            "OBSERV\2,NLFU,,CL2,0,20;", "OBVAL\2,,7,V;", "OBVAL\21,2,,;",
            "OBSERV\3,BFRN,,CL3,0,20;", "OBVAL\1,,2,V;",
            "OBSERV\4,BTC1,,CL1,20,40;", "OBVAL\4,,1,V;",
            "OBSERV\5,BTC1,,CL1,40,60;", "OBVAL\4,,1,V;"}),
            HmdBody(Carriageway("S1", "60"),
                    Defect("S1", "CL1", "BRUT", "0", "10", "", "10"), Defect("S1", "CL1", "BRUT", "10", "15", "", "20"),
                    Defect("S1", "CL2", "NLFU", "2", "6", "", "", "2"), Defect("S1", "CL2", "NLFU", "8", "11", "", "", "2"),
                    Defect("S1", "CL3", "KNUS", "0", "20"), Defect("S1", "CL3", "BFRN", "3", "5", "1"),
                    Defect("S1", "CL1", "BTC1", "40", "0", "", "3")))
    End Sub

    <Fact>
    Public Sub HmvWritesInventoryItemsAndAttributes()
        Dim sOld As String = pelritoUtils.GetConfigSetting("HMVDATE")
        Try
            ' HMVDATE is blanked for this run and restored afterwards, since every test shares the
            ' setting.
            pelritoUtils.SetConfigSetting("HMVDATE", "")
            Dim sFolder As String = NewFolder()
            Dim sJFL As String = WriteInput(sFolder, "inv.JFL",
                "{SECTIONREF:""S1"",_CLASS:""Carriageway_Polygon"",XSP:""CL1"",WIDTH:""3.6"",STAR_CHAIN:""0"",END_CHAIN:""120.4"",INV_CODE:""CW"",SURF_MATER:""Bituminous""},",
                "{SECTIONREF:""S1"",_CLASS:""carriageway_polygon"",XSP:""LK"",WIDTH:""0.2"",STAR_CHAIN:""10"",END_CHAIN:""60"",INV_CODE:""KB"",SURF_CODE:""PC"",CONS_CODE:""GR""},",
                "{SECTIONREF:""S1"",_CLASS:""Carriageway_Polygon"",XSP:""CL1"",STAR_CHAIN:""40"",END_CHAIN:""0"",INV_CODE:""LJ"",ATTRIB2:""3""},",
                "{SECTIONREF:""S1"",_CLASS:""Footway"",XSP:""FW"",WIDTH:""2"",STAR_CHAIN:""0"",END_CHAIN:""10"",INV_CODE:""FW""},",
                Defect("S1", "CL1", "BFRN", "12", "24"),
                "{SECTIONREF:""S2"",_CLASS:""Carriageway_Polygon"",XSP:""CL1"",WIDTH:""7.3"",STAR_CHAIN:""0"",END_CHAIN:""80"",INV_CODE:""CW"",SURF_CODE:""HRA"",CONS_CODE:""FLEX""},")
            Dim sErr As String = ""
            Assert.True(New welsaRio.JFLtoASCII().ConvertJFLtoHMV(sJFL, Path.Combine(sFolder, "inv.HMV"), sErr))
            Dim sHMV As String() = File.ReadAllLines(Path.Combine(sFolder, "inv.HMV"))
            Assert.Equal("ITEM\OWNER,FEATURE,SCHAIN,ECHAIN,CROSSXP,SEQNUM,WIDTH1,WIDTH2,FWHIER;", sHMV(3))
            ' The header is checked at the fourth line and the items from the seventh. END_CHAIN
            ' 120.4 becomes 120. The lower-case class still counts as carriageway, while the
            ' Footway record and the defect give no ITEM. LJ with end 0 is a point at 40 with
            ' widths 0.0 and its ATTRIB2 written as NOJO. KB's CONS_CODE goes to KEMA, and its
            ' SURF_CODE is not written. SEQNUM keeps counting into S2, and the CL1 items come
            ' before the LK item rather than in file order.
            Assert.Equal({"DSTART;", "SSEC\220318,UKPMS,,S1,F,120;",
                "ITEM\UKPMS,CW,0,120,CL1,0,3.6,3.6,;", "ATTR\SUTY,BITM,,;", "ATTR\CONS,BT,,;",
                "ITEM\UKPMS,LJ,40,40,CL1,1,0.0,0.0,;", "ATTR\NOJO,,3,;",
                "ITEM\UKPMS,KB,10,60,LK,2,0.2,0.2,;", "ATTR\KEMA,GR,,;",
                "SSEC\220318,UKPMS,,S2,F,80;", "ITEM\UKPMS,CW,0,80,CL1,3,7.3,7.3,;", "ATTR\SUTY,HRA,,;", "ATTR\CONS,FLEX,,;",
                "DEND\14;", "HMEND\21;"}, sHMV.Skip(6))
        Finally
            pelritoUtils.SetConfigSetting("HMVDATE", sOld)
        End Try
    End Sub

    ' The network (ITM grid) runs east 100 m then north 100 m; the features are in lat/long, at
    ' the ITM points named beside them.
    <Fact>
    Public Sub BundleWritesEachSectionsFiles()
        ' Sets the coordinate system used to bring the lat/long features onto the ITM network.
        pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated ITM")
        Dim sRoot As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(sRoot, "source"))
        ' The network must be in source\DVINetwork.JFL, two folders above the export folder
        ' exp\out.
        WriteInput(Path.Combine(sRoot, "source"), "DVINetwork.JFL",
            "{_CLASS:""Network"",section_rf:""A/1"",length:"""",_GEOM:""LINESTRING(600000 700000,600100 700000,600100 700100)""},")
        Dim sJFL As String = WriteInput(sRoot, "dvi.JFL",
            "{_CLASS:""DVIInventry"",_FOID:""I1"",section_rf:""A/1"",_GEOM:""LINESTRING(-7.9998508 53.0506303,-7.9986576 53.0506303)"",XSP:""CL1"",Width:""3.6"",StartChain:"""",EndChain:"""",Inventry:""CW|Carriageway"",Surface:""HRA|Hot rolled"",NumJoint:""""},",
            "{_CLASS:""DVIDefect"",_FOID:""D1"",section_rf:""A/1"",_GEOM:""LINESTRING(-7.9997017 53.0506393,-7.9995227 53.0506393)"",XSP:""CL1"",Width:""0.5"",StartChain:"""",EndChain:"""",DefectType:""BFRN|Fretting""},",
            "{_CLASS:""DVIDefect"",_FOID:""D2"",section_rf:""A/1"",_GEOM:""POINT(-7.9984638 53.0506213)"",XSP:""CL1"",StartChain:"""",EndChain:"""",DefectType:""BTC2|Transverse"",Count:""6""},",
            "{_CLASS:""DVIDefect"",_FOID:""D3"",section_rf:""A/1"",_GEOM:""POINT(-7.9985681 53.0510976)"",XSP:""CL1"",StartChain:"""",EndChain:"""",DefectType:""BTC2|Transverse"",Count:""6""},",
            "{_CLASS:""DVIInventry"",_FOID:""I3"",section_rf:""C3"",_GEOM:""POINT(-7.9995525 53.0524547)"",XSP:""CL1"",Inventry:""CW|x""},")
        ' I1: 600010,699998 to 600090,699998; D1: 600020 to 600032 at 699999; D2: 600103,699997
        ' (outside the bend); D3: 600096,700050.
        Dim sOut As String = Path.Combine(sRoot, "exp", "out")
        ' Per-section files go straight into sOut; the HMV and HMD files go into its HMD
        ' subfolder.
        Call New welsaRio.JFLtoASCII().JFLtoHMDBundle(sJFL, sOut)

        ' A/1's slash becomes "!!" in the file name. The first line is the network record, and the
        ' features follow with chains measured along the line.
        Dim sSection As String() = File.ReadAllLines(Path.Combine(sOut, "A!!1.JFL"))
        Assert.StartsWith("{_CLASS:""Network"",section_rf:""A/1""", sSection(0))
        Dim chains = sSection.Skip(1).Select(Function(s) pelritoUtils.ExtractJSONfield("_FOID", s) & " " & pelritoUtils.ExtractJSONfield("StartChain", s) & "-" & pelritoUtils.ExtractJSONfield("EndChain", s))
        ' The chains follow the ITM points in the comment above. I1 at x 600010–600090 lies 10–90
        ' along the first leg. D2, just past the bend, is nearest the corner at 100. D3 at y
        ' 700050 on the second leg is 100+50=150.
        Assert.Equal({"I1 10.0-90.0", "D1 20.0-32.0", "D2 100.0-100.0", "D3 150.0-150.0"}, chains)
        ' Feature geometry is rewritten in ITM rather than kept in lat/long.
        Assert.StartsWith("LINESTRING(600010.0", pelritoUtils.ExtractJSONfield("_GEOM", sSection(1)))
        ' The TXT file lists each inventory item's start (S) and end (E) chain with its lane, code
        ' and FOID.
        Assert.Equal({"CL1|0010.00|S|CW|I1|", "CL1|0090.00|E|CW|I1|"}, File.ReadAllLines(Path.Combine(sOut, "A!!1.TXT")))
        ' The DVI Count becomes ATTRIB2 in the TMP defect record, which is the field the HMD step
        ' reads for BTC2.
        Assert.Contains("CODE:""BTC2"",WIDTH:"""",ATTRIB2:""6""", File.ReadAllText(Path.Combine(sOut, "A!!1.TMP")))
        Assert.Contains("ITEM\UKPMS,CW,10,90,CL1,0,3.6,3.6,;", File.ReadAllLines(Path.Combine(sOut, "HMD", "A!!1.HMV")))
        Dim sHMD As String = File.ReadAllText(Path.Combine(sOut, "HMD", "A!!1.HMD"))
        ' BFRN 20–32 at 0.5 wide gives 12×0.5=6 in segment 20–40. D2 at chain 100 falls in 80–100,
        ' and the last segment stops at D3's 150, not at the network's 200.
        Assert.Contains("OBSERV\1,BFRN,,CL1,20,40;" & Environment.NewLine & "OBVAL\1,,6,V;", sHMD)
        Assert.Contains("OBSERV\2,BTC2,,CL1,80,100;" & Environment.NewLine & "OBVAL\4,,2,V;", sHMD)
        Assert.Contains("OBSERV\4,BTC2,,CL1,140,150;", sHMD)
        ' I3's section C3 is not in the network, so no file is written for it.
        Assert.False(File.Exists(Path.Combine(sOut, "C3.JFL")))
    End Sub

    <Fact>
    Public Sub DeptAgReturnsFillTheCompanyTemplates()
        Dim sFolder As String = NewFolder()
        ' The company folder holds the two XML templates; their {n} markers are filled once per
        ' animal and once for the header.
        Dim sCompany As String = Path.Combine(sFolder, "Acme Vets", "Root")
        Directory.CreateDirectory(Path.Combine(sCompany, "TransferQueue", "HTTPSent", "vet1"))
        File.WriteAllText(Path.Combine(sCompany, "Animal.XML"), "<a rec=""{1}"" tag=""{2}"" sex=""{5}"" breed=""{6}"" dob=""{9}"" class=""{11}"" seq=""{12}"" ra=""{14}"" rb=""{15}"" skin=""{16}/{18}"" pvp=""{20}"" rtag=""{21}"" rem=""{22}:{23}"" grp=""{26}"" loc=""{27}""/>")
        File.WriteAllText(Path.Combine(sCompany, "Header.XML"), "<h tested=""{1}"" herd=""{3}"" testnum=""{4}"" date=""{7}"" batch=""{8}/{9}"" pvp=""{10}"" testid=""{12}"" level=""{15}"" spec=""{16}""/>")
        ' The job file is put under TransferQueue\HTTPSent\vet1 as T100.JFL, matching the
        ' fielduser and jobname in the header record.
        WriteInput(Path.Combine(sCompany, "TransferQueue", "HTTPSent", "vet1"), "T100.JFL", "{Name:""T100""},")
        Dim sJFL As String = WriteInput(sFolder, "done.JFL",
            "{Name:""T100"",fielduser:""vet1"",jobname:""T100""},",
            "{_CLASS:""OnSiteDay1"",HerdNum:""H123"",BatchA:""BA"",BatchB:""BB"",PVP:""yes"",TestID:""NoTestID"",IntLevel:""S|Standard""},",
            "{_CLASS:""OnSiteDay2"",OnSite:""5/3/2024""},",
            "{_CLASS:""Animal"",_FOID:""A1"",rawtag:""IE 123"",sex:""F|Female"",breed:""FR|Friesian"",cross:""X"",date-of-birth:""01/02/2020"",animal-class-result:""CO|Cow"",ReactorDescriptionA:""12"",ReactorDescriptionB:""3"",InitialSkinA:""5"",72SkinA:""7"",NewReactor:""Negative"",ReactorTag:""NA"",CLRemarkType:""Cough"",CLRemark:""NA"",Group:""Shed""},",
            "{_CLASS:""Animal"",_FOID:""A2"",TagNo:""ie 4 56"",InitialSkinA:""0"",Group:""Field""},",
            "{_CLASS:""Animal"",_FOID:""A3"",TagNo:""ie 7 89"",sex:""M"",breed:""HE|Hereford"",date-of-birth:""03/04/2021"",InitialSkinA:""4"",NewReactor:""Positive"",CLRemarkType:""other"",CLRemark:""lame"",Group:""Field""},")
        Dim sXML As String = Path.Combine(sFolder, "<TESTID>-returns.xml")
        ' sXML is passed by reference and comes back with <TESTID> replaced by the job name.
        Call New welsaRio.JFLtoASCII().CompileDeptAgReturns(sJFL, sXML, sCompany)

        Assert.Equal(Path.Combine(sFolder, "T100-returns.xml"), sXML)
        ' A2 has InitialSkinA 0 and is left out, so seq runs 1, 2 and tested is 2. Codes keep the
        ' part before the pipe, and breed appends cross, giving FRX. TagNo is upper-cased with
        ' spaces removed, while rawtag is kept as it is. Negative and Positive become - and +. A
        ' CLRemark of NA is blanked, and a type of other becomes !. Groups get letters A and B in
        ' the order they are met. The date is zero-padded, and NoTestID becomes empty.
        Assert.Equal({"<?xml version=""1.0"" encoding=""UTF-8""?>", "<test>",
            "<a rec=""TD"" tag=""IE 123"" sex=""F"" breed=""FRX"" dob=""01/02/2020"" class=""C"" seq=""1"" ra=""C"" rb=""DO"" skin=""5/7"" pvp=""-"" rtag="""" rem=""CO:"" grp=""A"" loc=""location Shed""/>",
            "<a rec=""TD"" tag=""IE789"" sex=""M"" breed=""HE"" dob=""03/04/2021"" class=""C"" seq=""2"" ra="""" rb="""" skin=""4/"" pvp=""+"" rtag="""" rem=""!:lame"" grp=""B"" loc=""location Field""/>",
            "<h tested=""2"" herd=""H123"" testnum=""1"" date=""05/03/2024"" batch=""BA/BB"" pvp=""YES"" testid="""" level=""S"" spec=""K1.6.8""/>",
            "</test>"}, File.ReadAllLines(sXML))
    End Sub

    <Fact>
    Public Sub RepairDesignPlacesRepairsAlongTheNetwork()
        Dim sFolder As String = NewFolder()
        ' N1 runs east 100 then north 100, and N2 continues north 50, so the two sections together
        ' are 250 long.
        Dim sNet As String = WriteInput(sFolder, "net.JFL",
            "{_FOID:""N1"",sect_label:""A1/100"",_STYLE:""Blue,3"",_GEOM:""LINESTRING(0 0,100 0,100 100)""},",
            "{_FOID:""N2"",sect_label:""A1/200"",_STYLE:""Blue,3"",_GEOM:""LINESTRING(100 100,100 150)""},")
        Directory.CreateDirectory(Path.Combine(sFolder, "CSVs"))
        Dim T As String = vbTab
        ' Only the TXT files in a CSVs folder beside the workbook are read; the workbook itself is
        ' never created. NB in the file name becomes Direction. The rows above the column header
        ' give scheme and contractor, and "\n" here is the two literal characters placed between
        ' section names.
        WriteInput(Path.Combine(sFolder, "CSVs"), "M1 NB repairs.TXT",
            "Scheme Name" & T & "M1 J5&J6", "Contractor" & T & "Acme",
            "Network Section" & T & "Chainage" & T & "Lane" & T & "Position" & T & "Defect" & T & "Severity" & T & "Comments" & T & "Strategy" & T & "Length" & T & "Width" & T & "Depth",
            "A1/100" & T & "20-26" & T & "CL1" & T & "OSWP" & T & "Pothole" & T & "2" & T & "deep" & T & "Patch" & T & "6" & T & "2" & T & "0.1",
            "A1/100" & T & "90" & T & "CL2" & T & "" & T & "Crack (trans)" & T & "1" & T & "x\ny" & T & "Inlay" & T & "4" & T & "25" & T & "0.05",
            "A1/100\nA1/200" & T & "0" & T & "HS" & T & "NS Edge" & T & "Studs" & T & "1" & T & "" & T & "stud renew" & T & "250" & T & "0.3",
            "A1/999" & T & "10" & T & "CL1" & T & "" & T & "Pothole" & T & "1" & T & "" & T & "Patch" & T & "1" & T & "1")
        Dim sTarget As String = Path.Combine(sFolder, "out.JFL")
        Assert.True(New welsaRio.JFLtoASCII().Convert1DRepairDesignToJFL("Highways Co", Path.Combine(sFolder, "design.xlsx"), sTarget, sNet))

        ' sTarget comes back renamed to scheme, direction and today's date. It is built with
        ' backslashes, hence the Replace before comparing.
        Assert.Equal(Path.Combine(sFolder, "M1 J5&J6-NB-" & Now.ToString("ddMMMyyyy") & ".JFL"), sTarget.Replace("\", Path.DirectorySeparatorChar))
        Dim sOut As String() = File.ReadAllLines(sTarget)
        ' There is a header plus three repairs; the A1/999 row names no network section and is
        ' dropped.
        Assert.Equal(4, sOut.Length)
        ' The & in the scheme name is written as %26 in the job Name.
        Assert.StartsWith("{Name:""M1 J5%26J6-" & Now.ToString("ddMMMyyyy") & """,JobDesc:""Highways Co"",User:""1D Design""", sOut(0))
        ' Repair 20–26 on CL1 at OSWP is 6 long by 2 wide, so Area is 12.00. Its centre sits 1.15
        ' right of the eastward line, with y from -0.15 to -2.15.
        Assert.Equal("{_FOID:""HE-1D-A1-100-20-26-CL1"",_CLASS:""RepairDesign"",_GEOM:""POLYGON(20 -0.15,26 -0.15,26 -2.15,20 -2.15,20 -0.15)"",_STYLE:""Blue,1"",SectionID:""A1/100"",Direction:""NB"",start_chain:""20"",end_chain:""26.0"",Area:""12.00"",Depth:""0.1"",RepStrategy:""Patch"",LaneNum:""CL1"",Position:""OSWP"",DefectType:""Pothole"",Comments:""deep"",SubcontractorName:""Acme"",Severity:""2"",Length:""6"",Width:""2""},", sOut(1))
        ' Transverse: 25 long by 4 wide, round the bend, 3.5 right of the line.
        Assert.Equal("POLYGON(90 -5.5,100 -5.5,105.5 10,105.5 14.999,101.5 14.999,101.5 4.999,94.999 -1.5,90 -1.5,90 -5.5)", pelritoUtils.ExtractJSONfield("_GEOM", sOut(2)))
        ' The transverse crack swaps Length and Width, so it runs 25 along from chain 90 and ends
        ' at 115.0.
        Assert.Equal("115.0", pelritoUtils.ExtractJSONfield("end_chain", sOut(2)))
        ' Two sections joined as one line 5.3 left of them.
        Assert.StartsWith("{_FOID:""HE-1D-A1-100-A1-200-HS"",_CLASS:""RepairDesignLine""", sOut(3))
        ' Studs give a RepairDesignLine rather than a polygon, with style Blue,11.
        Assert.Equal("Blue,11", pelritoUtils.ExtractJSONfield("_STYLE", sOut(3)))
        ' The line covers both sections, starting 0.01 in from the first end and stopping 0.01
        ' short of the last.
        Assert.StartsWith("LINESTRING(0.01 5.3,10 5.3,", pelritoUtils.ExtractJSONfield("_GEOM", sOut(3)))
        Assert.EndsWith(",94.7 99.99,94.7 110,94.7 120,94.7 130,94.7 140,94.7 149.99)", pelritoUtils.ExtractJSONfield("_GEOM", sOut(3)))
    End Sub

    ' A 4 by 2 repair at chainage 50 of a northbound line: its centre sits at the lane's offset.
    <Theory>
    <InlineData("CL1", "", 0.0)>
    <InlineData("HS", "", -3.75)>
    <InlineData("HS/CL1", "NSWP", -2.9)>
    <InlineData("CL2", "OS Edge", 5.05)>
    <InlineData("CL2/CL3", "", 5.25)>
    <InlineData("CL 3", "NS Edge", 5.45)>
    <InlineData("XX", "OSWP", 1.15)>
    Public Sub RepairOffsetFollowsLaneAndPosition(ByVal sLane As String, ByVal sPosition As String, ByVal dOffset As Double)
        Dim sFolder As String = NewFolder()
        Dim sNet As String = WriteInput(sFolder, "net.JFL", "{sect_label:""B/1"",_GEOM:""LINESTRING(0 0,0 100)""},")
        Directory.CreateDirectory(Path.Combine(sFolder, "CSVs"))
        ' A single "Scheme:Test" row is enough to name the scheme; this repair row has no Depth
        ' column.
        WriteInput(Path.Combine(sFolder, "CSVs"), "Rep.TXT", "Scheme:Test", String.Join(vbTab, {"B/1", "50", sLane, sPosition, "Pothole", "1", "", "Patch", "4", "2"}))
        Dim sTarget As String = Path.Combine(sFolder, "out.JFL")
        Call New welsaRio.JFLtoASCII().Convert1DRepairDesignToJFL("Co", Path.Combine(sFolder, "d.xlsx"), sTarget, sNet)
        Dim pts As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(pelritoUtils.ExtractJSONfield("_GEOM", File.ReadAllLines(sTarget)(1)), pts)
        ' On a northbound line X is the cross offset. The first four corners sit 1 either side of
        ' it, centring the 2 width, and Y runs 50 to 54 for the 4 length. For example, XX at OSWP
        ' gives 1.15, matching CL1 at OSWP in the eastward test, while CL1 with no position gives
        ' 0.
        Assert.Equal({-1.0, -1.0, 1.0, 1.0}, pts.Take(4).Select(Function(p) Math.Round(p.X - dOffset, 6)))
        Assert.Equal({50.0, 54.0, 54.0, 50.0}, pts.Take(4).Select(Function(p) Math.Round(p.Y, 6)))
    End Sub

    ' Repair rows before the scheme row, or with no scheme row at all, have no output to go to.
    <Fact>
    Public Sub RepairRowsBeforeTheSchemeAreSkipped()
        Dim sFolder As String = NewFolder()
        Dim sNet As String = WriteInput(sFolder, "net.JFL", "{sect_label:""B/1"",_GEOM:""LINESTRING(0 0,0 100)""},")
        Directory.CreateDirectory(Path.Combine(sFolder, "CSVs"))
        Dim sRow As String = String.Join(vbTab, {"B/1", "50", "CL1", "", "Pothole", "1", "", "Patch", "4", "2"})
        ' The first row comes before the scheme row; the 60 copy comes after it.
        WriteInput(Path.Combine(sFolder, "CSVs"), "Rep.TXT", sRow, "Scheme:Test", sRow.Replace("50", "60"))
        Dim sTarget As String = Path.Combine(sFolder, "out.JFL")
        Assert.True(New welsaRio.JFLtoASCII().Convert1DRepairDesignToJFL("Co", Path.Combine(sFolder, "d.xlsx"), sTarget, sNet))
        Dim sOut As String() = File.ReadAllLines(sTarget)
        ' The output holds only the header and the repair at 60.
        Assert.Equal(2, sOut.Length)
        Assert.Equal("60", pelritoUtils.ExtractJSONfield("start_chain", sOut(1)))
        ' With no scheme row at all, nothing can be written, yet the call still returns True.
        File.WriteAllLines(Path.Combine(sFolder, "CSVs", "Rep.TXT"), {sRow})
        Assert.True(New welsaRio.JFLtoASCII().Convert1DRepairDesignToJFL("Co", Path.Combine(sFolder, "d.xlsx"), sTarget, sNet))
    End Sub

    <Fact>
    Public Sub JobsStopWithoutTheirInputs()
        Dim sFolder As String = NewFolder()
        Dim oConv As New welsaRio.JFLtoASCII()
        ' No source\DVINetwork.JFL two folders above the export folder.
        Dim sOut As String = Path.Combine(sFolder, "exp", "out")
        ' Without source\DVINetwork.JFL two folders up, the bundle stops before the export folder
        ' is created.
        oConv.JFLtoHMDBundle(WriteInput(sFolder, "dvi.JFL", "{_CLASS:""DVIInventry"",section_rf:""A""},"), sOut)
        Assert.False(Directory.Exists(sOut))
        ' No user or no job name: the XML path keeps its placeholder and nothing is written.
        For Each sHeader As String In {"{fielduser:""vet1""},", "{jobname:""T1""},"}
            Dim sXML As String = Path.Combine(sFolder, "<TESTID>.xml")
            oConv.CompileDeptAgReturns(WriteInput(sFolder, "t.JFL", sHeader, "{_CLASS:""Animal"",_FOID:""A1"",InitialSkinA:""3""},"), sXML, sFolder)
            Assert.Equal(Path.Combine(sFolder, "<TESTID>.xml"), sXML)
        Next
        Assert.Empty(Directory.GetFiles(sFolder, "*.xml"))
        ' No CSVs folder beside the workbook.
        Dim sTarget As String = Path.Combine(sFolder, "r.JFL")
        ' Without a CSVs folder beside the workbook, the call returns False and leaves sTarget
        ' unchanged.
        Assert.False(oConv.Convert1DRepairDesignToJFL("Co", Path.Combine(sFolder, "d.xlsx"), sTarget, WriteInput(sFolder, "n.JFL", "{}")))
        Assert.Equal(Path.Combine(sFolder, "r.JFL"), sTarget)
    End Sub

End Class
