' Splits a JFL line file (one brace-delimited record per line) into per-section outputs, with
' JFLtoHMDBundle as the entry point. It reads DVINetwork.JFL, collects section refs from inventory
' lines, and finds each section's network geometry. It then re-chains every record of that section
' along that geometry and writes a per-section JFL, a sorted start/end report and a TMP file with
' renamed fields. ConvertJFLtoHMV then reads that TMP file, groups its records by section and XSP,
' and writes ITEM and ATTR lines, keeping a running line count for the closing DEND and HMEND
' lines. The remaining private functions map raw field values to short codes.
Imports pelritoMaths
Partial Public Class JFLtoASCII
    Public Function ConvertJFLtoHMV(ByVal sJFL As String, ByVal sHVD As String, ByRef sErrorMsg As String) As Boolean
        Dim lAllLines As New List(Of String)
        lAllLines.AddRange(System.IO.File.ReadAllLines(sJFL))
        Dim lSections As New List(Of String)
        Dim sDbg As String = System.IO.Path.ChangeExtension(sHVD, ".txt")
        AppendToFile(sDbg, "*****Starting Inventory****")
        Dim sSectionNameLine As String = ""
        ' Each line is read once here. Only the last "{Name:" line survives, and it is passed to
        ' every section header. Lines from ConvertToHMDcompatibleJFL begin with "{SECTIONREF", so
        ' on that path it stays empty.
        For Each sLine As String In lAllLines
            If sLine.StartsWith("{Name:") Then
                sSectionNameLine = sLine
            End If
            Dim sSectionRef As String = ExtractJSONfield("SECTIONREF", sLine)
            Dim sCode As String = ExtractJSONfield("CODE", sLine)
            ' Records that carry a CODE field are defects in the TMP layout, so only inventory
            ' records can create a section; the same test drops them again further down.
            If sSectionRef = "" Or sCode <> "" Then Continue For
            If Not lSections.Contains(sSectionRef) Then
                lSections.Add(sSectionRef)
                AppendToFile(sDbg, "Adding Section:" & sSectionRef)
            End If
        Next
        ' The .txt debug log has already been started, but with no sections no .HMV file is
        ' created and the result is still True.
        If lSections.Count = 0 Then Return True
        Dim sw As New System.IO.StreamWriter(System.IO.Path.ChangeExtension(sHVD, ".HMV"))
        ' The count starts at 2 and grows by one for every line written after the header; its
        ' final value goes into the DEND line.
        Dim nLineCnt As Integer = 2
        sw.WriteLine(HMVHeader())
        ' Not reset per section: it numbers ITEM lines across the whole file and is written as the
        ' sixth field of each one.
        Dim nSectLocs As Integer = 0

        For Each sSection As String In lSections
            AppendToFile(sDbg, "Processing Section:" & sSection)
            Dim dSectLen As Double = 0.0
            ' The section header receives whatever length ExtractAndSort leaves in dSectLen.
            Dim sCompleteSections As List(Of String) = ExtractAndSort(lAllLines, sSection, dSectLen)
            sw.WriteLine(HMVSectionHeader(sSection, dSectLen, sSectionNameLine))
            nLineCnt += 1
            ' Distinct XSPs are kept in first-seen order, so output is grouped by XSP in that
            ' order while each group keeps the order ExtractAndSort returned; records without an
            ' XSP form one "" group.
            Dim XSPs As New List(Of String)
            For Each sCompLine As String In sCompleteSections
                Dim sXSP As String = ExtractJSONfield("XSP", sCompLine)
                If XSPs.Contains(sXSP) Then Continue For
                XSPs.Add(sXSP)
                AppendToFile(sDbg, "Adding XSP:" & sXSP)
            Next
            For Each sXSPstr As String In XSPs
                AppendToFile(sDbg, "Processing XSP:" & sXSPstr)
                For Each sCompLine As String In sCompleteSections
                    Dim sXSP As String = ExtractJSONfield("XSP", sCompLine)
                    If sXSPstr <> sXSP Then Continue For
                    Dim sFOID As String = ExtractJSONfield("_FOID", sCompLine)
                    Dim sClass As String = ExtractJSONfield("_CLASS", sCompLine)
                    Dim sStartChain As String = ExtractJSONfield("STAR_CHAIN", sCompLine)
                    Dim sEndChain As String = ExtractJSONfield("END_CHAIN", sCompLine)
                    Dim sCode As String = ExtractJSONfield("CODE", sCompLine)
                    Dim sInvCode As String = ExtractJSONfield("INV_CODE", sCompLine)
                    Dim sWidth As String = ExtractJSONfield("WIDTH", sCompLine)
                    Dim sSurfMtrl As String = ExtractJSONfield("SURF_MATER", sCompLine)
                    Dim sSurfCode As String = ExtractJSONfield("SURF_CODE", sCompLine)
                    Dim sConsCode As String = ExtractJSONfield("CONS_CODE", sCompLine)
                    If sCode <> "" Then Continue For 'Assume that no carriageway has any defects
                    Dim sItemCod As String = ""
                    ' ConvertToHMDcompatibleJFL labels every inventory record Carriageway_Polygon,
                    ' so on that path INV_CODE alone decides whether a record is written; the
                    ' class test ignores case.
                    If sClass.ToUpper.Contains("CARRIAGEWAY") Then sItemCod = sInvCode
                    If sItemCod = "" Then Continue For
                    ' CInt rounds half to even, so "12.5" becomes 12 and "13.5" becomes 14. An end
                    ' that rounds to 0, such as "0.4", makes the item a point at its start.
                    Dim nStart As Integer = CInt(ToDouble(sStartChain))
                    Dim nEnd As Integer = CInt(ToDouble(sEndChain))
                    If nEnd = 0 Then nEnd = nStart
                    AppendToFile(sDbg, "  Chn:" & nStart & " to " & nEnd & ",CODE:" & sInvCode & ",WIDTH:" & sWidth)
                    ' Width is reduced to one decimal, e.g. "5.71" to "5.7", and written twice in
                    ' the ITEM line.
                    sWidth = ToDouble(sWidth).ToString("0.0")
                    ' For CW from 0 to 558 on XSP SYNB as the first item with width 5.7 this gives
                    ' "ITEM\UKPMS,CW,0,558,SYNB,0,5.7,5.7,;".
                    Dim sLocnLine As String = "ITEM\UKPMS," & sItemCod & "," & nStart.ToString("0") & "," & nEnd.ToString("0") & "," _
                    & sXSPstr & "," & nSectLocs.ToString & "," & sWidth & "," & sWidth & ",;"
                    sw.WriteLine(sLocnLine)
                    nLineCnt += 1
                    If sItemCod = "CW" Or sItemCod = "KB" Or sItemCod = "CT" Or sItemCod = "FW" Or sItemCod = "VG" Then
                        ' A surface-code guess is made only when both codes are empty, so a record
                        ' that supplies either one keeps both as given.
                        If sSurfCode = "" And sConsCode = "" Then GuessHMVAttribs(sSurfMtrl, sSurfCode, sConsCode)
                        ' A kerb takes its construction code as its surface code unless that code
                        ' is "NA" or empty.
                        If sItemCod = "KB" And sConsCode <> "NA" And sConsCode <> "" Then sSurfCode = sConsCode
                        Dim sSUTY As String = "ATTR\SUTY," & sSurfCode & ",,;"
                        Dim sCONS As String = "ATTR\CONS," & sConsCode & ",,;"
                        ' Kerbs get no CONS line, and their SUTY line is renamed, e.g.
                        ' "ATTR\KEMA,<code>,,;".
                        If sItemCod = "KB" Then  'Kerb Specific Rules
                            sCONS = ""
                            sSUTY = sSUTY.Replace("SUTY", "KEMA")
                        End If
                        If sSUTY <> "" Then
                            sw.WriteLine(sSUTY) : nLineCnt += 1
                        End If
                        If sCONS <> "" Then
                            sw.WriteLine(sCONS) : nLineCnt += 1
                        End If

                    ElseIf sItemCod = "LJ" Then
                        ' ATTRIB2 is filled from NumJoint by ConvertToHMDcompatibleJFL and goes in
                        ' the second value slot, e.g. "ATTR\NOJO,,3,;".
                        sSurfCode = ExtractJSONfield("ATTRIB2", sCompLine)
                        Dim sJTYP As String = "ATTR\NOJO,," & sSurfCode & ",;"
                        sw.WriteLine(sJTYP) : nLineCnt += 1
                    ElseIf sItemCod = "TJ" Then
                        sSurfCode = ExtractJSONfield("ATTRIB2", sCompLine)
                        Dim sJTYP As String = "ATTR\LEXT,," & sSurfCode & ",;"
                        sw.WriteLine(sJTYP) : nLineCnt += 1
                    End If
                    ' Reached only after an ITEM line was written, because every skipped record
                    ' leaves the loop earlier.
                    nSectLocs += 1
                Next
            Next
        Next
        ' These closing lines are written after the last ITEM and ATTR lines, so nLineCnt here
        ' counts all of them.
        sw.WriteLine("DEND\" & nLineCnt.ToString & ";")
        sw.WriteLine("HMEND\" & (nLineCnt + 7).ToString & ";")
        sw.Close()
        AppendToFile(sDbg, "*****Inventory Complete****")
        Return True
    End Function
    ''' <summary>
    ''' Linear scan that returns the first network line whose section_rf equals the section; ""
    ''' means the caller reports the section as missing.
    ''' </summary>
    Private Function FindDVINetworkGeom(ByVal sNetworkLines As String(), ByVal sSection As String) As String

        For Each sNetLine As String In sNetworkLines
            Dim sSEctionRef As String = ExtractJSONfield("section_rf", sNetLine)
            If sSEctionRef = sSection Then Return sNetLine
        Next
        Return ""
    End Function
    ''' <summary>
    ''' A POINT string is parsed directly by dPT3d, while any other WKT goes through WKTtoPTS. Every
    ''' point is then converted with quickLatLngtoEN, so the returned list keeps the input order.
    ''' </summary>
    Private Function CoordinateLatLngWKT(ByVal sLAtLngGeom As String) As List(Of dPT3d)
        Dim dCoordsENZ As New List(Of dPT3d)
        If sLAtLngGeom.StartsWith("POINT") Then
            Dim dCoordLL As New dPT3d(sLAtLngGeom)
            Dim dCoordENZ As dPT3d = quickLatLngtoEN(dCoordLL)
            dCoordsENZ.Add(dCoordENZ)
        Else
            Dim dCoordsLL As New List(Of dPT3d)
            WKTtoPTS(sLAtLngGeom, dCoordsLL)
            For Each dCoordLL As dPT3d In dCoordsLL
                Dim dCoordENZ As dPT3d = quickLatLngtoEN(dCoordLL)
                dCoordsENZ.Add(dCoordENZ)
            Next
        End If
        Return dCoordsENZ
    End Function
    Public Sub JFLtoHMDBundle(ByVal sJFL As String, ByVal sExportFolder As String)
        ' The network file is looked for two folders above the export folder, in "source". If it
        ' or the input file is absent, the method returns without output or message.
        Dim sDVINetworkjfl As String = sExportFolder & "\..\..\source\DVINetwork.JFL"
        If Not System.IO.File.Exists(sDVINetworkjfl) Then Exit Sub
        If Not System.IO.File.Exists(sJFL) Then Exit Sub
        Dim NETWORKLines As String() = System.IO.File.ReadAllLines(sDVINetworkjfl)
        Dim LINES() As String = System.IO.File.ReadAllLines(sJFL)
        'First need to find unique sections:
        Dim uniqueSections As New List(Of String)
        Dim nGood As Integer = 0
        Dim nBad As Integer = 0
        ' First pass: only lines whose _CLASS contains "Inventry" can create a section. Defect
        ' lines are picked up later only if their section_rf matches a section found here.
        For Each sLine As String In LINES
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass.Contains("Inventry") Then
                Dim sSection As String = ExtractJSONfield("section_rf", sLine)
                If sSection <> "" Then
                    If Not uniqueSections.Contains(sSection) Then uniqueSections.Add(sSection)
                    nGood += 1
                Else
                    nBad += 1
                End If
            End If
        Next
        Console.Write("Total:" & CStr(LINES.Count))
        Console.Write("Good:" & CStr(nGood))
        Console.Write("Bad:" & CStr(nBad))
        Console.Write("Sections:" & CStr(uniqueSections.Count))
        'Main query - work section by section.
        System.IO.Directory.CreateDirectory(sExportFolder)
        ' Counts sections for which no network line was found.
        Dim n As Integer = 0
        For Each sSection As String In uniqueSections
            Dim nInventoryCnt As Integer = 0
            'Second level query - need to find the geometry of each inventory line.
            Dim sNetworkLine As String = FindDVINetworkGeom(NETWORKLines, sSection)
            If sNetworkLine <> "" Then
                Dim Coords As New List(Of dPT3d)
                WKTtoPTS(ExtractJSONfield("_GEOM", sNetworkLine), Coords)
                ' The network line's own length is preferred; a zero or missing value falls back
                ' to the length of its polyline.
                Dim dSectionLen As Double = ToDouble(ExtractJSONfield("length", sNetworkLine))
                If dSectionLen = 0 Then dSectionLen = CalcTotalLength(Coords, False)
                ' A "/" cannot appear in a file name, so "SYJ.SY179/STKR" is written as
                ' "SYJ.SY179!!STKR.JFL".
                Dim sOutJFL As String = sSection.Replace("/", "!!")
                sOutJFL = sExportFolder & "\" & sOutJFL & ".JFL"
                'OutputList
                Dim completeSectionData As New List(Of String)
                'First line in should be the section ref - carry over existing tags when using JFL merger.
                completeSectionData.Add(sNetworkLine)
                ' Second pass over every line regardless of class; any line with a matching
                ' section_rf is re-chained and kept.
                For Each sLine As String In LINES
                    Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
                    Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                    Dim sRelatedSection As String = ExtractJSONfield("section_rf", sLine)
                    If sRelatedSection <> "" Then
                        If sRelatedSection = sSection Then
                            '***Process geometry and check that all starts/stops before end of trunk
                            Dim sGeom As String = ExtractJSONfield("_GEOM", sLine)
                            Dim CoordsLocn As List(Of dPT3d) = CoordinateLatLngWKT(sGeom)
                            ' These are sentinels. If no point projects onto the section, the
                            ' start is capped to the section length below and the end stays -1.0.
                            Dim dChMin As Double = 99999
                            Dim dChMax As Double = -1
                            For Each dPt As dPT3d In CoordsLocn
                                Dim dCh, dOffset As Double
                                dCh = 0.0 : dOffset = 0.0
                                ' Only points for which CalcChainageDownLine returns True count;
                                ' the offset is not used.
                                If CalcChainageDownLine(Coords, dPt, dCh, dOffset) Then
                                    If dCh < dChMin Then dChMin = dCh
                                    If dCh > dChMax Then dChMax = dCh
                                End If
                            Next
                            ' Both ends are capped at the section length, but nothing raises them
                            ' above zero.
                            If dChMax > dSectionLen Then dChMax = dSectionLen
                            If dChMin > dSectionLen Then dChMin = dSectionLen
                            ' Chainages are stored with one decimal, e.g. 12.345 as "12.3".
                            sLine = ReplaceJSONfield("StartChain", dChMin.ToString("0.0"), sLine)
                            sLine = ReplaceJSONfield("EndChain", dChMax.ToString("0.0"), sLine)
                            Dim sWKT As String = PolyLinetoWKT(CoordsLocn, False)
                            ' The geometry is rewritten from the converted easting/northing
                            ' points, so the per-section JFL no longer holds the lat/long input.
                            sLine = ReplaceJSONfield("_GEOM", sWKT, sLine)
                            Console.Write("Feat Chain:" & dChMin & " " & dChMax)
                            completeSectionData.Add(sLine)
                        End If
                    Else
                        nInventoryCnt += 1
                    End If
                Next
                ' Order matters: the TMP file must exist before ConvertJFLtoHMV and
                ' ConvertJFLtoHMD read it.
                System.IO.File.WriteAllLines(sOutJFL, completeSectionData.ToArray)
                AnalysisHMD(sSection, completeSectionData, System.IO.Path.ChangeExtension(sOutJFL, ".TXT"))

                '****Convert this to the preprocessed format.
                Dim sTMP As String = System.IO.Path.ChangeExtension(sOutJFL, ".TMP")
                ConvertToHMDcompatibleJFL(sSection, completeSectionData, sTMP)
                Dim sErrorMsg As String = ""
                ' The .MHV extension is replaced in both calls below; the path only fixes the HMD
                ' subfolder and base name.
                Dim sHMV As String = System.IO.Path.GetDirectoryName(sOutJFL) & "\HMD\" & System.IO.Path.GetFileNameWithoutExtension(sOutJFL) & ".MHV"
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sHMV))
                ' Both return values and sErrorMsg are ignored here.
                ConvertJFLtoHMV(sTMP, System.IO.Path.ChangeExtension(sHMV, ".HMV"), sErrorMsg)
                ConvertJFLtoHMD(sTMP, System.IO.Path.ChangeExtension(sHMV, ".HMD"), sErrorMsg)

            Else
                ShowError("No Section Ref:" & sSection)
                n += 1
            End If
        Next
        Console.Write("BadSectionNameCnt:" & CStr(n))

    End Sub
    ''' <summary>
    ''' Each DVIInventry line gives two rows, a start (S) and an end (E), laid out as XSP|chainage|S
    ''' or E|inventory code|FOID|.
    ''' </summary>
    Private Sub AnalysisHMD(ByVal sSectionRef As String, ByVal sLines As List(Of String), ByVal sReport As String)
        'SYDP,SY021A,QJAIMS0524#210,1569,S||
        Dim lineData As New List(Of String)
        For Each sLine As String In sLines
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass.Contains("DVIInventry") Then
                Dim d1 As String = ""
                d1 &= ExtractJSONfield("XSP", sLine) & "|"
                ' Zero-padding makes the string sort numeric: 12.5 becomes "0012.50", which sorts
                ' before "0100.00", for chainages from 0 up to 9999.99.
                d1 &= ToDouble(ExtractJSONfield("StartChain", sLine)).ToString("0000.00") & "|"
                d1 &= "S|"
                d1 &= getCSVField(0, ExtractJSONfield("Inventry", sLine), "|") & "|"
                d1 &= ExtractJSONfield("_FOID", sLine) & "|"
                lineData.Add(d1)
                Dim d2 As String = ""
                d2 &= ExtractJSONfield("XSP", sLine) & "|"
                d2 &= ToDouble(ExtractJSONfield("EndChain", sLine)).ToString("0000.00") & "|"
                d2 &= "E|"
                d2 &= getCSVField(0, ExtractJSONfield("Inventry", sLine), "|") & "|"
                d2 &= ExtractJSONfield("_FOID", sLine) & "|"
                lineData.Add(d2)
            End If
        Next
        ' Sorting whole rows orders them by XSP first, then by chainage, then with S before E at
        ' equal chainage.
        lineData.Sort()
        System.IO.File.WriteAllLines(sReport, lineData.ToArray)
    End Sub
    ''' <summary>
    ''' Each If is tested in turn, and a code matching none of them yields "NA". For the count-based
    ''' codes, a count that ToInt reads as 0 becomes "1". Length values are formatted with one
    ''' decimal, e.g. "3.456" becomes "3.5".
    ''' </summary>
    Private Function CalcAttrib2(ByVal sLine As String, ByVal sDefectCode As String) As String
        Dim sOut As String = "NA"
        If sDefectCode = "BCRW" Then
            sOut = ExtractJSONfield("NumLanes", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If
        If sDefectCode = "BTC1" Then
            sOut = ExtractJSONfield("Count", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If
        If sDefectCode = "BTC2" Then
            sOut = ExtractJSONfield("Count", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If
        If sDefectCode = "BRUT" Then
            sOut = ToDouble(ExtractJSONfield("length", sLine)).ToString("0.0")
        End If
        If sDefectCode = "NECR" Then
            sOut = ExtractJSONfield("Direction", sLine)
        End If
        If sDefectCode = "NJCK" Then
            sOut = ToDouble(ExtractJSONfield("Length", sLine)).ToString("0.0")
        End If
        If sDefectCode = "NDES" Then
            sOut = ToDouble(ExtractJSONfield("Length", sLine)).ToString("0.0")
        End If
        If sDefectCode = "NJSJ" Then
            sOut = ToDouble(ExtractJSONfield("Length", sLine)).ToString("0.0")
        End If
        If sDefectCode = "NJSN" Then
            sOut = ToDouble(ExtractJSONfield("Length", sLine)).ToString("0.0")
        End If
        If sDefectCode = "NFAU" Then
            sOut = ToDouble(ExtractJSONfield("Length", sLine)).ToString("0.0")
        End If
        If sDefectCode = "NNCR" Then
            sOut = ExtractJSONfield("Direction", sLine)
        End If
        If sDefectCode.EndsWith("BSP") Then
            sOut = ExtractJSONfield("Count", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If
        If sDefectCode.EndsWith("KSP") Then
            sOut = ExtractJSONfield("Count", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If
        If sDefectCode.EndsWith("CSP") Then
            sOut = ExtractJSONfield("Count", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If
        If sDefectCode.EndsWith("FSP") Then
            sOut = ExtractJSONfield("Count", sLine)
            If ToInt(sOut) = 0 Then sOut = "1"
        End If

        Return sOut
    End Function
    ''' <summary>
    ''' A code matching none of the four gives "NA"; the Percent or Severity text is passed through
    ''' unformatted.
    ''' </summary>
    Private Function CalcAttrib3(ByVal sLine As String, ByVal sDefectCode As String) As String
        Dim sOut As String = "NA"
        If sDefectCode = "NECR" Then
            sOut = ExtractJSONfield("Percent", sLine)
        End If
        If sDefectCode = "NNCR" Then
            sOut = ExtractJSONfield("Percent", sLine)
        End If
        If sDefectCode = "NFAU" Then
            sOut = ExtractJSONfield("Severity", sLine)
        End If
        If sDefectCode = "NLFU" Then
            sOut = ExtractJSONfield("Severity", sLine)
        End If

        Return sOut
    End Function
    ''' <summary>
    ''' Rewrites each section record into the field names ConvertJFLtoHMV reads. Lines whose class
    ''' has neither DVIInventry nor DVIDefect are dropped, including the network line placed first.
    ''' </summary>
    Private Sub ConvertToHMDcompatibleJFL(ByVal sSectionRef As String, ByVal sLines As List(Of String), ByVal sTMP As String)
        'SYDP,SY021A,QJAIMS0524#210,1569,S||
        Dim lineData As New List(Of String)
        For Each sLine As String In sLines
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass.Contains("DVIInventry") Then
                '{SECTIONREF:"SYJ.SY179!!STKR",_CLASS:"Carriageway_Polygon",XSP:"SYNB",_STYLE:"0",WIDTH:"5.71",STAR_CHAIN:"0",END_CHAIN:"558.000", SURF_TYPE:"A",CODE:"CW"}
                Dim sRes As String = "{"
                sRes &= mkJSONpair("SECTIONREF", sSectionRef) & ","
                sRes &= mkJSONpair("_CLASS", "Carriageway_Polygon") & ","
                sRes &= mkJSONpair("XSP", ExtractJSONfield("XSP", sLine)) & ","
                sRes &= mkJSONpair("_STYLE", ExtractJSONfield("_STYLE", sLine)) & ","
                sRes &= mkJSONpair("WIDTH", ExtractJSONfield("Width", sLine)) & ","
                sRes &= mkJSONpair("STAR_CHAIN", ExtractJSONfield("StartChain", sLine)) & ","
                sRes &= mkJSONpair("END_CHAIN", ExtractJSONfield("EndChain", sLine)) & ","
                ' Only field 0 of the |-separated Inventry and Surface values is kept.
                sRes &= mkJSONpair("INV_CODE", getCSVField(0, ExtractJSONfield("Inventry", sLine), "|")) & ","
                sRes &= mkJSONpair("SURF_CODE", getCSVField(0, ExtractJSONfield("Surface", sLine), "|")) & ","
                sRes &= mkJSONpair("ATTRIB2", ExtractJSONfield("NumJoint", sLine))
                lineData.Add(sRes)
            End If
            If sClass.Contains("DVIDefect") Then
                Dim sDefectType As String = ExtractJSONfield("DefectType", sLine)
                ' The defect code is field 0 of DefectType, while DEFECT_TYP keeps the whole
                ' value.
                Dim sCode As String = getCSVField(0, sDefectType, "|")
                Dim sWidth As String = ExtractJSONfield("Width", sLine)
                Dim sAttrib2 As String = CalcAttrib2(sLine, sCode)
                Dim sAttrib3 As String = CalcAttrib3(sLine, sCode)
                Dim sXSP As String = ExtractJSONfield("XSP", sLine)
                Dim sRes As String = "{"
                sRes &= mkJSONpair("SECTIONREF", sSectionRef) & ","
                sRes &= mkJSONpair("_CLASS", "Defect_Polygon") & ","
                sRes &= mkJSONpair("XSP", sXSP) & ","
                sRes &= mkJSONpair("_STYLE", ExtractJSONfield("_STYLE", sLine)) & ","
                sRes &= mkJSONpair("DEFECT_TYP", sDefectType) & ","
                sRes &= mkJSONpair("CODE", sCode) & ","
                sRes &= mkJSONpair("WIDTH", sWidth) & ","
                sRes &= mkJSONpair("ATTRIB2", sAttrib2) & ","
                sRes &= mkJSONpair("ATTRIB3", sAttrib3) & ","
                sRes &= mkJSONpair("STAR_CHAIN", ExtractJSONfield("StartChain", sLine)) & ","
                sRes &= mkJSONpair("END_CHAIN", ExtractJSONfield("EndChain", sLine)) & ","
                lineData.Add(sRes)
            End If

        Next
        System.IO.File.WriteAllLines(sTMP, lineData.ToArray)
    End Sub

    ''' <summary>
    ''' The caller's incoming values count as well. Later non-empty fields overwrite earlier ones
    ''' until both are set, which returns True at once; reaching the end returns False.
    ''' </summary>
    Private Function GetFirstUser(ByVal sJFLLines As String(), ByRef sUser As String, ByRef sJobName As String) As Boolean
        Dim sFieldVal As String = ""
        For Each sLine As String In sJFLLines
            sFieldVal = ExtractJSONfield("fielduser", sLine)
            If sFieldVal <> "" Then sUser = sFieldVal
            sFieldVal = ExtractJSONfield("jobname", sLine)
            If sFieldVal <> "" Then sJobName = sFieldVal
            If sUser <> "" And sJobName <> "" Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the first line whose _FOID matches, or "" if none does.
    ''' </summary>
    Private Function FindCompletedLine(ByVal sFindFOID As String, ByVal sCompletedJFLLines As String()) As String
        For Each sLine As String In sCompletedJFLLines
            Dim sFoid As String = ExtractJSONfield("_FOID", sLine)
            If sFoid = sFindFOID Then Return sLine
        Next
        Return ""
    End Function
    ''' <summary>
    ''' The digits are checked in order, so "12" gives "C".
    ''' </summary>
    Private Function GetReactionCode(ByVal sVal As String) As String
        If sVal.Contains("1") Then Return "C"
        If sVal.Contains("2") Then Return "EO"
        If sVal.Contains("3") Then Return "DO"
        Return ""
    End Function
    ''' <summary>
    ''' Only field 0 of a |-separated value is mapped. Matches are exact and case-sensitive, and
    ''' codes with no mapping are returned unchanged.
    ''' </summary>
    Private Function GetClassResultCode(ByVal sVal As String) As String
        If sVal.Contains("|") Then
            sVal = getCSVField(0, sVal, "|")
        End If
        If sVal = "ST" Then sVal = "S"
        If sVal = "CO" Then sVal = "C"
        If sVal = "CA" Then sVal = "CLF"
        If sVal = "HE" Then sVal = "MH"
        If sVal = "BU" Then sVal = "B"
        Return sVal
    End Function
    ''' <summary>
    ''' Order matters: any text containing NEGATIVE gives "-" even if it also contains POSITIVE.
    ''' Text matching none of the words gives "".
    ''' </summary>
    Private Function GetPVPResultCode(ByVal sVal As String) As String
        sVal = sVal.ToUpper
        If sVal.Contains("NEGATIVE") Then Return "-"
        If sVal.Contains("REACTOR") Then Return "+"
        If sVal.Contains("POSITIVE") Then Return "+"
        If sVal.Contains("INCONCLUSIVE") Then Return "0"
        Return ""
    End Function
    ''' <summary>
    ''' The Static list lives for the whole instance, so a location keeps its character on every
    ''' call. New locations take the next one in first-seen order: the first is "A", the second "B"
    ''' and the 27th "1".
    ''' </summary>
    Private Function CalcGroupNumber(ByVal sLocation As String)
        Static lUsedLocns As New List(Of String)
        Dim nIndex As Integer = lUsedLocns.IndexOf(sLocation)
        If nIndex = -1 Then
            lUsedLocns.Add(sLocation)
            nIndex = lUsedLocns.Count - 1
        End If
        Dim sVals As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ123456789"

        Return sVals.Substring(nIndex, 1)
    End Function
    ''' <summary>
    ''' Field 0 is trimmed only when a "|" is present; otherwise the value comes back as given.
    ''' </summary>
    Private Function JustFieldVal(ByVal sVal As String) As String
        If sVal.Contains("|") Then
            sVal = getCSVField(0, sVal, "|").Trim
            Return sVal
        End If
        Return sVal
    End Function
    Private Function CalcDOB(ByVal sAgeY As String, ByVal sAgeM As String) As String
        Dim dt As Date = Date.Now
        ' The code steps back the years, then the months, then to the 1st of the month reached.
        ' For example, on the 15th an age of 2 years and 3 months goes back 2 years, then 3
        ' months, then 14 days; on 31 May an age of 1 month gives 1 April.
        Dim sDays As String = (dt.Day - 1).ToString
        If ToInt(sAgeY) > 0 Then
            dt = dt.AddYears(-ToInt(sAgeY))
        End If
        If ToInt(sAgeM) > 0 Then
            dt = dt.AddMonths(-ToInt(sAgeM))
        End If
        ' On the 1st of a month sDays is "0", so no step back to the 1st is made; the years and
        ' months are still subtracted.
        If ToInt(sDays) > 0 Then
            dt = dt.AddDays(1 - dt.Day)
        End If
        Return StandardDate(dt, False)

    End Function
    ''' <summary>
    ''' A |-separated value returns its trimmed field 0. Other text is matched by lowercase keyword
    ''' in order, so "Persistent Cough" gives "CO". Unmatched text comes back lowercased, not as
    ''' passed.
    ''' </summary>
    Private Function GetRemarkCodeType(ByVal sRemarkType As String) As String
        'RemarkType
        If sRemarkType.Contains("|") Then Return JustFieldVal(sRemarkType)
        sRemarkType = sRemarkType.ToLower()
        If sRemarkType.Contains("other") Then Return "!"
        If sRemarkType.Contains("cough") Then Return "CO"
        If sRemarkType.Contains("snoring") Then Return "SN"
        If sRemarkType.Contains("skin tb") Then Return "ST"
        If sRemarkType.Contains("emaciation") Then Return "EM"
        If sRemarkType.Contains("lymph glands") Then Return "GL"
        If sRemarkType.Contains("mastitis") Then Return "MA"
        Return sRemarkType
    End Function
End Class
