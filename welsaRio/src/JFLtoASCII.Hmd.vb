' Turns a file of JSON-per-line survey records into an HMD observation file, one section at a
' time. ConvertJFLtoHMD gathers the distinct SECTIONREF values. For each section it walks the
' chainage in 20 long segments and groups the segment's defects by code and XSP. It totals length,
' area, depth, counts or quantities per group and writes one OBSERV record with its OBVAL records
' for each group that is kept. The is...DefectCode predicates choose which total is reported and
' are tested in a fixed order, so a code on several lists takes the first branch;
' CalcCarriagewayWidth and CountOnSection rescan record lists on demand, and a .txt log beside the
' output traces each step.
Imports pelritoDesktopCoordSys
Imports System.IO

Partial Public Class JFLtoASCII
    ''' <summary>
    ''' True for codes whose segment total is an area (clamped length times WIDTH). Exact codes are
    ''' tried first, then three-letter suffixes, so any code ending in a listed suffix counts
    ''' whatever its first letter. An empty code matches nothing and returns False.
    ''' </summary>
    Private Function isAreaDefectCode(ByVal sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BFRN" : Return True
            Case "BCRN" : Return True
            Case "BLSS" : Return True
            Case "BCRJ" : Return True
            Case "BCHN" : Return True
            Case "BCHJ" : Return True
            Case "BFRJ" : Return True
            Case "BFAJ" : Return True
            Case "BFAN" : Return True
            Case "BLMS" : Return True
            Case "KSBD" : Return True
            Case "KBMD" : Return True
            Case "KDMB" : Return True
            Case "KMIF" : Return True
            Case "NMUC" : Return True
            Case "NSFJ" : Return True
            Case "NSFN" : Return True
            Case "NGST" : Return True
            Case "NSET" : Return True
            Case "NCIK" : Return True
            Case "NTEX" : Return True
            Case "NDSD" : Return True
            Case "NPAT" : Return True
            ' KBMS must return False before the suffix tests, because it ends in BMS and would
            ' otherwise be taken as an area code.
            Case "KBMS" : Return False
        End Select


        If sDefectCode.EndsWith("FTS") Then Return True
        If sDefectCode.EndsWith("BCJ") Then Return True
        If sDefectCode.EndsWith("BCN") Then Return True
        If sDefectCode.EndsWith("BFJ") Then Return True
        If sDefectCode.EndsWith("BFN") Then Return True
        If sDefectCode.EndsWith("BSS") Then Return True
        If sDefectCode.EndsWith("BMS") Then Return True

        If sDefectCode.EndsWith("KMB") Then Return True
        If sDefectCode.EndsWith("KCB") Then Return True
        If sDefectCode.EndsWith("KDB") Then Return True
        If sDefectCode.EndsWith("KMF") Then Return True

        If sDefectCode.EndsWith("CCJ") Then Return True
        If sDefectCode.EndsWith("CCN") Then Return True
        If sDefectCode.EndsWith("CFJ") Then Return True
        If sDefectCode.EndsWith("CFN") Then Return True
        If sDefectCode.EndsWith("CDD") Then Return True
        If sDefectCode.EndsWith("CMS") Then Return True

        If sDefectCode.EndsWith("FCF") Then Return True
        If sDefectCode.EndsWith("FDF") Then Return True
        If sDefectCode.EndsWith("FLF") Then Return True
        Return False
    End Function


    ''' <summary>
    ''' True for codes reported per segment by length, plus BRUT (which can report mean depth), BCRW
    ''' (width code) and NECR/NNCR (fixing and critical level). Exact names are tried, then
    ''' suffixes, then a final list; anything else gives False.
    ''' </summary>
    Private Function isLinearDefectCode(ByVal sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BCRW" : Return True
            Case "BRUT" : Return True
            Case "BLE1" : Return True
            Case "BLE2" : Return True
            Case "BRE1" : Return True
            Case "BRE2" : Return True
            Case "BNAS" : Return True
            Case "KNNA" : Return True

            Case "NLFU" : Return True
            Case "NLJJ" : Return True
            Case "NLJN" : Return True
            Case "NLJK" : Return True
            Case "NLDS" : Return True

            Case "NECR" : Return True
            Case "NNCR" : Return True
        End Select

        If sDefectCode.EndsWith("BTR") Then Return True
        If sDefectCode.EndsWith("BTS") Then Return True
        If sDefectCode.EndsWith("BNA") Then Return True
        If sDefectCode.EndsWith("KTR") Then Return True
        If sDefectCode.EndsWith("KNA") Then Return True
        If sDefectCode.EndsWith("CTR") Then Return True
        If sDefectCode.EndsWith("CAN") Then Return True
        If sDefectCode.EndsWith("FTR") Then Return True
        If sDefectCode.EndsWith("FNA") Then Return True

        ' KBMS reaches True here; isAreaDefectCode rules it out explicitly, so ConvertJFLtoHMD,
        ' which tests area before linear, reports it as linear.
        Select Case sDefectCode
            Case "KBDN" : Return True
            Case "KBMS" : Return True
            Case "KBIU" : Return True
            Case "ANAS" : Return True

            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Codes totalled by the sum of their ATTRIB2 values rather than by length; ConvertJFLtoHMD
    ''' tests this list before the linear one.
    ''' </summary>
    Private Function isTraversePointDefectCode(ByVal sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "NDES" : Return True
            Case "NJSJ" : Return True
            Case "NJSN" : Return True
            Case "NFAU" : Return True
            Case "NJCK" : Return True

            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Codes totalled as a quantity. BTC1 and BTC2 are then scaled by carriageway width, and the
    ''' suffix codes report their raw total.
    ''' </summary>
    Private Function isPointDefectCode(ByVal sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BTC1" : Return True
            Case "BTC2" : Return True
        End Select


        If sDefectCode.EndsWith("BSP") Then Return True
        If sDefectCode.EndsWith("KSP") Then Return True
        If sDefectCode.EndsWith("CSP") Then Return True
        If sDefectCode.EndsWith("FSP") Then Return True


        Return False
    End Function

    ''' <summary>
    ''' Only BTC1 and BTC2 have their summed quantity divided by CalcCarriagewayWidth to give
    ''' full-width rows.
    ''' </summary>
    Private Function isFullWidthEquivNeeded(ByVal sDefectCode As String) As Boolean
        Select Case sDefectCode
            Case "BTC1" : Return True
            Case "BTC2" : Return True
            Case Else
                Return False
        End Select


    End Function


    ''' <summary>
    ''' Returns the Width of a Carriageway_Polygon on the given XSP for dRunChn, or 3.0 when none
    ''' qualifies. Every polygon line with a STAR_CHAIN at or before dRunChn overwrites the result,
    ''' so the last such line in list order wins. Example: polygons starting at 0 (width 3.5) then
    ''' 100 (width 7.0), in that order, give 3.5 at chainage 50 and 7.0 at 120. Lines missing either
    ''' field are skipped.
    ''' </summary>
    Private Function CalcCarriagewayWidth(ByVal dRunChn As Double, ByVal sDefectXSPToProcess As String, ByVal sLines As List(Of String)) As Double
        Dim dWidth As Double = 3.0
        Dim thisClass, thisXSP, thisStartCHain, newWidth As String
        For Each sLine In sLines

            thisClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            thisXSP = pelritoUtils.ExtractJSONfield("XSP", sLine)
            If thisClass <> "Carriageway_Polygon" Then Continue For
            If thisXSP <> sDefectXSPToProcess Then Continue For

            thisStartCHain = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sLine)
            newWidth = pelritoUtils.ExtractJSONfield("Width", sLine)
            If thisStartCHain = "" Or newWidth = "" Then Continue For
            If pelritoUtils.ToDouble(thisStartCHain) <= dRunChn Then dWidth = pelritoUtils.ToDouble(newWidth)
        Next
        Return dWidth

    End Function
    ''' <summary>
    ''' Counts records that have a CODE and whose XSP equals sXSP. The caller passes the segment's
    ''' own list, so the record being examined is part of the count.
    ''' </summary>
    Private Function CountOnSection(ByVal sXSP As String, ByVal sDefects As List(Of String)) As Integer
        Dim iCount As Integer = 0
        Dim sCode, sXSPFromDefect As String
        For Each sDefect In sDefects
            sCode = pelritoUtils.ExtractJSONfield("CODE", sDefect)
            If sCode = "" Then Continue For
            sXSPFromDefect = pelritoUtils.ExtractJSONfield("XSP", sDefect)
            If sXSPFromDefect = sXSP Then iCount = iCount + 1
        Next
        Return iCount

    End Function

    ''' <summary>
    ''' Converts JFL to HMD
    ''' Make sure you have dded any existing *NEW* lines first
    ''' </summary>
    ''' <param name="sJFL"></param>
    ''' <returns></returns>
    Public Function ConvertJFLtoHMD(ByVal sJFL As String, ByVal sHVD As String, ByRef sErrorMsg As String) As Boolean
        ' The whole input is held in memory because it is scanned several times: here for
        ' sections, by ExtractAndSort for each section and by CalcCarriagewayWidth for each
        ' full-width point defect.
        Dim lAllLines As List(Of String) = File.ReadAllLines(sJFL).ToList

        Dim lSections As New List(Of String)
        Dim sCode, sXSPFromDefect As String
        ' The log sits beside sHVD with a .txt extension. It is deleted first so each run starts a
        ' fresh log, even when no HMD ends up being written.
        Dim sTempLogFile As String = Path.ChangeExtension(sHVD, ".txt")
        pelritoUtils.DeleteFile(sTempLogFile)
        pelritoUtils.AppendToFile(sTempLogFile, "*****Starting Defects****")
        Dim sJobCardLine As String = ""

        For Each sLine In lAllLines
            If pelritoUtils.ExtractJSONfield("_CLASS", sLine) = "JOBCARD" Then
                ' Only the last JOBCARD line is kept, and it is passed to each section header.
                sJobCardLine = sLine
            End If

            sXSPFromDefect = pelritoUtils.ExtractJSONfield("SECTIONREF", sLine)
            sCode = pelritoUtils.ExtractJSONfield("CODE", sLine)
            ' Sections are collected in first-seen order from lines that carry both a SECTIONREF
            ' and a CODE, and that order becomes the order of sections in the output.
            If sXSPFromDefect = "" Or sCode = "" Then
            ElseIf (Not lSections.Contains(sXSPFromDefect)) Then
                lSections.Add(sXSPFromDefect)
                pelritoUtils.AppendToFile(sTempLogFile, "Adding Section:" & sXSPFromDefect)
            End If
        Next
        ' With no sections the method returns True without creating the .HMD file.
        If lSections.Count = 0 Then Return True

        'Reopen File
        Dim sw1 As StreamWriter = New StreamWriter(Path.ChangeExtension(sHVD, ".HMD"))
        ' iCounter tallies output records for the trailer. It starts at 2, adds 2 for each section
        ' header, and adds 1 for each OBSERV or OBVAL line.
        Dim iCounter As Integer = 2

        sw1.WriteLine(HMDHeader())
        For Each sXSP In lSections
            pelritoUtils.AppendToFile(sTempLogFile, "Processing Section:" & sXSP)
            Dim dSectionLength As Double = 0.0
            ' dSectionLength is handed to ExtractAndSort. The segment loop below runs only while
            ' the start chainage is below it, so a length of zero gives a section header with no
            ' observations.
            Dim lDefectsInSection As List(Of String) = ExtractAndSort(lAllLines, sXSP, dSectionLength)
            sw1.WriteLine(HMDSectionHeader(sXSP, dSectionLength, sJobCardLine))
            iCounter = iCounter + 2
            'Segment time
            Dim iResnum As Integer = 1
            ' Segments are 20 long, and the last one is cut at the section end. Example: a section
            ' of 45 gives 0-20, 20-40 and 40-45.
            Dim dStartChn As Double = 0, dSegmentLength As Double = 20.0
            While dStartChn < dSectionLength
                Dim dEndChn As Double = (dStartChn + dSegmentLength)
                If dEndChn > dSectionLength Then dEndChn = dSectionLength
                pelritoUtils.AppendToFile(sTempLogFile, "Processing Segment:" & dStartChn & " to " & dEndChn)
                ' Step 1 . isolate the 10m
                Dim lDefectsInThisSegment As List(Of String) = ExtractElementsInSegment(lDefectsInSection, dStartChn, dStartChn + dSegmentLength)
                ' Get Unique Defct codes
                Dim lDefectCodes As New List(Of String)
                ' Builds the distinct code,XSP keys in first-seen order. NLFU carries its Attrib3
                ' value in the key, so NLFU records with different Attrib3 values become separate
                ' observations.
                For Each sDefect In lDefectsInThisSegment
                    Dim sDefCode As String = pelritoUtils.ExtractJSONfield("CODE", sDefect)
                    If sDefCode = "NLFU" Then sDefCode = sDefCode & pelritoUtils.ExtractJSONfield("Attrib3", sDefect)
                    Dim sDefXSP As String = pelritoUtils.ExtractJSONfield("XSP", sDefect)
                    Dim sFullKey As String = sDefCode & "," & sDefXSP
                    pelritoUtils.AppendToFile(sTempLogFile, "  DefectFound:" & sFullKey)


                    ' Records with no CODE are logged above but never form a key.
                    If sDefCode = "" Then Continue For
                    If (Not lDefectCodes.Contains(sFullKey)) Then lDefectCodes.Add(sFullKey)
                Next

                'For each unique code, and unique xsp
                For Each sFullKey In lDefectCodes
                    pelritoUtils.AppendToFile(sTempLogFile, "    Procressing Defect:" & sFullKey)
                    Dim dTotalAreaOfDefect As Double = 0.0
                    Dim dTotalDepthOfDefect As Double = 0
                    Dim dTotalQuantity As Double = 0
                    Dim iNumberOfDefect As Integer = 0
                    Dim iNumberOfTraversePoints As Integer = 0
                    Dim iCalcWidth As Integer
                    ' Both fixing values start at 1 and only ever move to 2 within a key, so one
                    ' qualifying record is enough to set them.
                    Dim iTransectFixing As Integer = 1
                    Dim iCriticalLevel As Integer = 0
                    Dim iLongFixing As Integer = 1
                    Dim dCalcWidth As Double = 0.0
                    Dim sDefCodeToSearchFor As String = pelritoUtils.getCSVField(0, sFullKey, ",")
                    Dim sDefXSPToSearchFor As String = pelritoUtils.getCSVField(1, sFullKey, ",")

                    ' Set when a non-defect or non-assessed record shares its XSP with other coded
                    ' records; the whole key is then skipped after the record loop.
                    Dim bGoingToDrop As Boolean = False
                    For Each sDefect In lDefectsInThisSegment
                        Dim sDefCode As String = pelritoUtils.ExtractJSONfield("CODE", sDefect)
                        If sDefCode = "NLFU" Then sDefCode = sDefCode & pelritoUtils.ExtractJSONfield("Attrib3", sDefect)
                        Dim sDefType As String = pelritoUtils.ExtractJSONfield("DEFECT_TYP", sDefect)
                        Dim sDefXSP As String = pelritoUtils.ExtractJSONfield("XSP", sDefect)
                        ' Matched on the key, since NLFU records rewrite sDefCodeToSearchFor below.
                        If sDefCode <> pelritoUtils.getCSVField(0, sFullKey, ",") Or sDefXSP <> sDefXSPToSearchFor Then Continue For

                        'OK Now I have this defect
                        Dim sFoid As String = pelritoUtils.ExtractJSONfield("_FOID", sDefect)
                        Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sDefect)
                        Dim sStartCHain As String = pelritoUtils.ExtractJSONfield("STAR_CHAIN", sDefect)
                        Dim sEndCHain As String = pelritoUtils.ExtractJSONfield("END_CHAIN", sDefect)

                        Dim sWIDTH As String = pelritoUtils.ExtractJSONfield("WIDTH", sDefect)

                        Dim sDepth As String = ""

                        Dim sAtt2 As String = pelritoUtils.ExtractJSONfield("ATTRIB2", sDefect)
                        Dim sAtt3 As String = pelritoUtils.ExtractJSONfield("ATTRIB3", sDefect)

                        ' Strips the Attrib3 suffix so the classification functions see plain
                        ' NLFU, and makes the written code plain NLFU too.
                        If sDefCode.StartsWith("NLFU") Then
                            sDefCode = "NLFU"
                            sDefCodeToSearchFor = "NLFU" 'removed nasty anomoly
                        End If
                        ' An ATTRIB2 of Tran sets transect fixing 2. The critical level comes from
                        ' ATTRIB3, and the last matching record's value wins.
                        If sDefCode = "NECR" Or sDefCode = "NNCR" Then
                            If sAtt2 = "Tran" Then iTransectFixing = 2
                            iCriticalLevel = pelritoUtils.ToInt(sAtt3)
                        End If
                        If sDefCode = "NFAU" Or sDefCode = "NLFU" Then
                            ' Any ATTRIB3 containing the digit 2 sets long fixing 2 for the key.
                            If sAtt3.Contains("2") Then iLongFixing = 2
                        End If

                        ' Global Error trawl
                        If isTraversePointDefectCode(sDefCode) Then
                            ' Traverse point codes are totalled by their ATTRIB2 counts, not by
                            ' length.
                            iNumberOfTraversePoints = iNumberOfTraversePoints + pelritoUtils.ToInt(sAtt2)
                        End If
                        ' The last BCRW record's ATTRIB2 supplies the width code written as the 22
                        ' record.
                        If sDefCode = "BCRW" Then
                            ' cope with width diff
                            iCalcWidth = pelritoUtils.ToInt(sAtt2)
                        End If


                        ' Only BRUT gets a depth; for other linear codes sDepth stays empty.
                        If sDefCode = "BRUT" Then
                            sDepth = sAtt2
                        End If

                        ' The count includes this record, so more than one means at least one
                        ' other coded record on the same XSP in this segment. Example: a lone
                        ' non-defect on an XSP counts 1 and is kept; with one crack beside it the
                        ' count is 2 and the key is dropped. Records are still totalled until the
                        ' loop ends.
                        If isNonDefectCode(sDefCode) = True Or isNonAssessed(sDefCode) Then
                            Dim iExistingCount As Integer = CountOnSection(sDefXSP, lDefectsInThisSegment)
                            Debug.Print(dStartChn & " processing " & sDefCode & " on section " & sDefXSP & " other defects in this section " & iExistingCount)
                            If iExistingCount > 1 Then
                                pelritoUtils.ShowError("Drop " & sDefCode & " on " & sDefXSP & " at " & dStartChn)
                                bGoingToDrop = True
                            End If
                        End If

                        'Normal processing
                        Dim dEquivQuantity As Double = 0.0
                        ' Only BTC1 and BTC2 can reach this with an ATTRIB2 quantity; a zero or
                        ' unparsed value becomes 1 on the next line, so each record adds at least
                        ' one to dTotalQuantity.
                        If sDefCode = "BTC1" Or sDefCode = "BTC2" Or sDefCode = "?BSP" Or sDefCode = "?KSP" Or sDefCode = "?CSP" Or sDefCode = "?FSP" Then dEquivQuantity = pelritoUtils.ToDouble(sAtt2)
                        If dEquivQuantity = 0 Then dEquivQuantity = 1


                        ' Chainages become whole numbers through Convert.ToInt32, which rounds
                        ' halves to even (12.5 gives 12, 13.5 gives 14). An END_CHAIN that
                        ' converts to 0 makes the record a point at its start.
                        Dim iStartChn As Integer = Convert.ToInt32(pelritoUtils.ToDouble(sStartCHain))
                        Dim iEndChn As Integer = Convert.ToInt32(pelritoUtils.ToDouble(sEndCHain))
                        If iEndChn = 0 Then
                            iEndChn = iStartChn
                        End If
                        pelritoUtils.AppendToFile(sTempLogFile, "      Specific Defect:" & sDefCode & "(" & sDefType & "),CHN:" & iStartChn & " to " & iEndChn)
                        ' Clamps to the segment window, whose upper bound is start plus 20 even
                        ' when the last segment was cut short. Example: a defect from 15 to 47
                        ' counts 20 in segment 20-40; in the 40-45 segment of a section 45 long,
                        ' its end 47 is under the bound 60, so it counts 7.
                        If iStartChn < dStartChn Then iStartChn = Convert.ToInt32(dStartChn)
                        If iEndChn > (dStartChn + dSegmentLength) Then iEndChn = Convert.ToInt32(dStartChn + dSegmentLength)

                        Dim iDefectLengthInThisSegment As Integer = (iEndChn - iStartChn)
                        'calculate area etc....
                        dTotalQuantity = dTotalQuantity + dEquivQuantity
                        ' Sums clamped lengths, not records; linear observations report this total
                        ' rounded to a whole number.
                        iNumberOfDefect = iNumberOfDefect + iDefectLengthInThisSegment
                        pelritoUtils.AppendToFile(sTempLogFile, "        Length of Defect in Segment:" & iDefectLengthInThisSegment)
                        pelritoUtils.AppendToFile(sTempLogFile, "        Total Count of Defects in Segment:" & dTotalQuantity)
                        pelritoUtils.AppendToFile(sTempLogFile, "        Total Length of Defect in Segment:" & iNumberOfDefect)
                        ' Area is the clamped length times the record's WIDTH. Example: a length
                        ' of 8 at width 2.5 adds 20.
                        If isAreaDefectCode(sDefCode) Then
                            Dim dArea As Double = iDefectLengthInThisSegment * pelritoUtils.ToDouble(sWIDTH)
                            dTotalAreaOfDefect = dTotalAreaOfDefect + dArea
                            pelritoUtils.AppendToFile(sTempLogFile, "        Width of Defect in Segment:" & sWIDTH)
                            pelritoUtils.AppendToFile(sTempLogFile, "        Area of Defect in Segment:" & dArea)
                            pelritoUtils.AppendToFile(sTempLogFile, "        Total Area of Defect in Segment:" & dTotalAreaOfDefect)
                        ElseIf isLinearDefectCode(sDefCode) Then
                            ' Depths are summed here and divided by the record count when the
                            ' observation is written.
                            dTotalDepthOfDefect += pelritoUtils.ToDouble(sDepth)
                            pelritoUtils.AppendToFile(sTempLogFile, "        Total Depth Defect in Segment(For Averaging):" & dTotalDepthOfDefect)
                        End If
                    Next
                    ' A dropped key writes nothing and does not use up a result number.
                    If bGoingToDrop Then Continue For

                    ' Chainages print as whole numbers. The end is the segment end capped at the
                    ' section length, not the defect's own end.
                    Dim sOutputLine As String = "OBSERV\" & iResnum & "," & sDefCodeToSearchFor & ",," & sDefXSPToSearchFor & "," & dStartChn.ToString("0") & "," & dEndChn.ToString("0") & ";"
                    Dim sOBValLine As String = "*******"
                    Dim sExtraOBVAL As String = ""
                    Dim sExtraOBVAL2 As String = ""
                    ' The branch order decides the report for a code on several lists: non-defect,
                    ' non-assessed, area, traverse point, linear, then point.
                    If isNonDefectCode(sDefCodeToSearchFor) Then
                        sOBValLine = "15,1,,"
                    ElseIf isNonAssessed(sDefCodeToSearchFor) Then
                        sOBValLine = "16,1,,"
                    ElseIf isAreaDefectCode(sDefCodeToSearchFor) Then
                        ' Area is formatted to one decimal place.
                        sOBValLine = "1,," & dTotalAreaOfDefect.ToString("0.0") & ",V"
                    ElseIf isTraversePointDefectCode(sDefCodeToSearchFor) Then
                        iNumberOfDefect = iNumberOfTraversePoints
                        ' Writes the summed ATTRIB2 count; NFAU also writes its long fixing as a
                        ' 21 record.
                        sOBValLine = "2,," & iNumberOfTraversePoints.ToString("0") & ",V"
                        If sDefCodeToSearchFor = "NFAU" Then sExtraOBVAL = "21," & iLongFixing.ToString & ",,"
                    ElseIf isLinearDefectCode(sDefCodeToSearchFor) Then
                        sOBValLine = "2,," & iNumberOfDefect.ToString("0") & ",V"
                        If sDefCodeToSearchFor = "BRUT" Then
                            ' The mean depth: the summed BRUT depth over the record count (each
                            ' BRUT record adds 1 to dTotalQuantity). Example: depths 10 and 20 on
                            ' two records give 30 / 2 = 15, written as "6,,15,V". With no depth the
                            ' length record above stays.
                            If dTotalDepthOfDefect > 0 Then sOBValLine = "6,," & (dTotalDepthOfDefect / dTotalQuantity).ToString("0") & ",V"
                        End If
                        If sDefCodeToSearchFor = "BCRW" Then
                            ' A missing or zero width code is written as 1.
                            If iCalcWidth = 0 Then iCalcWidth = 1
                            sExtraOBVAL = "22," & iCalcWidth.ToString & ",,"
                        End If
                        If sDefCodeToSearchFor = "NECR" Or sDefCodeToSearchFor = "NNCR" Then
                            ' NECR and NNCR replace the length record with the transect fixing and
                            ' add the critical level.
                            sOBValLine = "19," & iTransectFixing.ToString & ",,"
                            sExtraOBVAL = "20," & iCriticalLevel.ToString & ",,"
                        End If

                        If sDefCodeToSearchFor = "NLFU" Then
                            sExtraOBVAL = "21," & iLongFixing.ToString & ",,"
                        End If

                    ElseIf isPointDefectCode(sDefCodeToSearchFor) Then
                        If isFullWidthEquivNeeded(sDefCodeToSearchFor) Then
                            ' The full-width equivalent is the summed quantity divided by the
                            ' carriageway width at the segment start, rounded by Math.Round's
                            ' default half-to-even. Example: quantities 5 and 4 on width 3.0 give
                            ' 3. A total of 1 on width 3.5 rounds to 0, which clears the OBSERV
                            ' line, so nothing is written.
                            Dim dCarriagewayWidth As Double = CalcCarriagewayWidth(dStartChn, sDefXSPToSearchFor, lAllLines)
                            Dim dEquivalentSurfaceRow1 As Double = Math.Round(dTotalQuantity / dCarriagewayWidth)
                            sOBValLine = "4,," & dEquivalentSurfaceRow1.ToString("0") & ",V"
                            If dEquivalentSurfaceRow1 = 0 Then sOutputLine = ""
                        Else
                            sOBValLine = "4,," & dTotalQuantity.ToString("0") & ",V"
                        End If
                    Else
                        ' An unclassified code is reported, and its OBSERV line is still written,
                        ' followed by the asterisk OBVAL text.
                        pelritoUtils.ShowError("UNKNOWN Defect Type:" & sDefCodeToSearchFor)
                    End If
                    pelritoUtils.AppendToFile(sTempLogFile, "      OUTPUTING OBS :" & sOBValLine & " AND " & sExtraOBVAL & Environment.NewLine)
                    If sOutputLine <> "" Then
                        ' The replacement runs over the whole OBVAL text, so a value ending in .0
                        ' and followed by a comma loses the .0: 12.0 prints as 12, while 12.5
                        ' stays 12.5.
                        sOBValLine = sOBValLine.Replace(".0,", ",")
                        sw1.WriteLine(sOutputLine)
                        ' Result numbers advance only for written observations. They stay
                        ' consecutive across dropped or emptied keys and restart at 1 for each
                        ' section.
                        iResnum = iResnum + 1
                        iCounter = iCounter + 1
                        sw1.WriteLine("OBVAL\" & sOBValLine & ";")
                        iCounter = iCounter + 1
                        If sExtraOBVAL <> "" Then
                            sw1.WriteLine("OBVAL\" & sExtraOBVAL & ";")
                            iCounter = iCounter + 1
                        End If
                        If sExtraOBVAL2 <> "" Then
                            sw1.WriteLine("OBVAL\" & sExtraOBVAL2 & ";")
                            iCounter = iCounter + 1
                        End If

                    End If


                Next

                dStartChn = dStartChn + dSegmentLength
            End While


        Next
        ' DEND carries the running tally, and HMEND carries that tally plus nine.
        sw1.WriteLine("DEND\" & iCounter.ToString & ";")
        sw1.WriteLine("HMEND\" & (iCounter + 9).ToString & ";")
        sw1.Close()
        Return True
    End Function

    Private Function HMVHeader() As String
        ' Fixed header template. The final DSTART has no trailing newline, so a caller's WriteLine
        ' ends it.
        Dim sReturn As String = "HMSTART ukPMS 001 "" "" ; , \" & Environment.NewLine
        sReturn = sReturn & "TSTART;" & Environment.NewLine
        sReturn = sReturn & "SSEC\SURVDTE,NETCODE,SECTNO,SECTLAB,DIRECT,MEASLEN;" & Environment.NewLine
        sReturn = sReturn & "ITEM\OWNER,FEATURE,SCHAIN,ECHAIN,CROSSXP,SEQNUM,WIDTH1,WIDTH2,FWHIER;" & Environment.NewLine
        sReturn = sReturn & "ATTR\ATTRIB,OPTION,NUMVAL,COMTEXT;" & Environment.NewLine
        sReturn = sReturn & "TEND\5;" & Environment.NewLine
        sReturn = sReturn & "DSTART;"
        Return sReturn
    End Function
    Private Function HMVSectionHeader(ByVal sSectionID As String, ByVal dSectionLength As Double, ByVal sJobCard As String) As String
        ' The length is rounded to a whole number, halves to even.
        Dim iSectionLength As Integer = Convert.ToInt32(dSectionLength)
        Dim sReturn As String = ""
        ' The survey date comes from the HMVDATE setting, with a built-in fallback when the
        ' setting is empty.
        Dim sDate As String = pelritoUtils.GetConfigSetting("HMVDATE")
        If sDate = "" Then sDate = "220318"
        ' Fields follow the SSEC layout in HMVHeader: date, network code UKPMS, an empty section
        ' number, the section id as label, direction F and the rounded length.
        sReturn = sReturn & "SSEC\" & sDate & ",UKPMS,," & sSectionID & ",F," & iSectionLength.ToString & ";"
        Return sReturn
    End Function

    ''' <summary>
    ''' Maps a material name to two attribute codes through the ByRef arguments. Any other material
    ''' leaves the caller's values unchanged.
    ''' </summary>
    Private Sub GuessHMVAttribs(ByVal sMATERIAL As String, ByRef sA1 As String, ByRef sA2 As String)
        Select Case sMATERIAL
            Case "Bituminous"
                sA1 = "BITM"
                sA2 = "BT"
                Return
            Case "Block Paved"
                sA1 = "BLCK"
                sA2 = "BL"

            Case Else
                Return
        End Select
    End Sub

End Class
