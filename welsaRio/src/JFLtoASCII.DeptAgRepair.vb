' Two unrelated conversions live here. The first fills numbered placeholders in the Animal.XML and
' Header.XML templates under the company root from a JFL job file (one JSON object per line):
' CompileDeptAgReturns resolves the job, ProduceReturnsXML writes one entry per accepted Animal
' line and then the header, and finally queues two status-update command files. The second,
' Convert1DRepairDesignToJFL, reads tab-delimited repair schedules and writes JFL records whose
' geometry is placed along network segments. For that geometry, FindNetworkSegment supplies the
' segment line, EstimateRepairOffset the sideways offset, and MkRepairPoly or
' AppendSegmentsAtOffset the points. The only state shared between rows is the cached last segment
' and the open output writer.
Imports Microsoft.VisualBasic.FileIO
Imports System.Text.RegularExpressions
Imports pelritoMaths
Imports System.IO
Imports System.Xml
Imports Ionic.Zip
Imports pelritoGeospatialOps
Imports System.Environment
Imports pelritoPostGIS
Imports Ionic.Zlib
Imports System.Math
Imports System.Data.SQLite

Partial Public Class JFLtoASCII

#Region "Specialist Utilities"

#Region "DeptAg"

    ''' <summary>
    ''' Re-reads the template on every call and substitutes tokens {1} to {27} with String.Replace.
    ''' "{1}" cannot match inside "{10}" to "{19}", so the order of replacements does not matter.
    ''' Tokens that are absent from the template are simply not filled.
    ''' </summary>
    Private Function CompileXMLEntry(ByVal sCompleteJSON As String, ByVal sCompanyRoot As String, ByVal icnt As Integer) As Object
        Dim sXMLFilePath As String = sCompanyRoot & "\Animal.XML"
        Dim sXML As String = File.ReadAllText(sXMLFilePath)

        Dim sOutRecType As String
        ' A missing outbound record type falls back to "TD".
        sOutRecType = ExtractJSONfield("outbound-rec-type", sCompleteJSON)
        Dim bHasPhantomData As Boolean = False

        If sOutRecType = "" Then
            sOutRecType = "TD"
        End If
        sXML = sXML.Replace("{1}", sOutRecType)

        Dim sTagNo As String
        ' A "rawtag" value is used exactly as given. Only the fallbacks TagNo and then Tag are
        ' normalised, with spaces removed and upper-cased, so "ab 123" becomes "AB123".
        sTagNo = ExtractJSONfield("rawtag", sCompleteJSON)

        If sTagNo = "" Then
            sTagNo = ExtractJSONfield("TagNo", sCompleteJSON).Replace(" ", "")
            If sTagNo = "" Then
                sTagNo = ExtractJSONfield("Tag", sCompleteJSON).Replace(" ", "")
            End If
            sTagNo = sTagNo.ToUpper
            bHasPhantomData = True
        End If

        sXML = sXML.Replace("{2}", sTagNo)
        sXML = sXML.Replace("{3}", ExtractJSONfield("animal-id", sCompleteJSON))
        ' Tokens {4}, {7}, {8}, {10} and {13} are always written empty.
        sXML = sXML.Replace("{4}", "")
        sXML = sXML.Replace("{5}", JustFieldVal(ExtractJSONfield("sex", sCompleteJSON)))
        Dim sBreed As String = JustFieldVal(ExtractJSONfield("breed", sCompleteJSON))
        ' A cross value starting with "X" appends an X to the breed code, so a breed "HE" becomes
        ' "HEX".
        If ExtractJSONfield("cross", sCompleteJSON).StartsWith("X") Then
            sBreed &= "X"
        End If

        sXML = sXML.Replace("{6}", sBreed)
        sXML = sXML.Replace("{7}", "")
        sXML = sXML.Replace("{8}", "")
        ' An explicit date of birth wins. Otherwise CalcDOB derives one from the AgeY and AgeM
        ' fields.
        Dim sDOB As String = ExtractJSONfield("date-of-birth", sCompleteJSON)
        If sDOB = "" Then
            sDOB = CalcDOB(ExtractJSONfield("AgeY", sCompleteJSON), ExtractJSONfield("AgeM", sCompleteJSON))
        End If

        sXML = sXML.Replace("{9}", sDOB)
        sXML = sXML.Replace("{10}", "")
        ' The class result is mapped to a code first and then passed through JustFieldVal. An
        ' empty outcome defaults to "C".
        Dim sClassRes As String = GetClassResultCode(ExtractJSONfield("animal-class-result", sCompleteJSON))
        sClassRes = JustFieldVal(sClassRes)

        If sClassRes = "" Then
            sClassRes = "C"
        End If
        sXML = sXML.Replace("{11}", sClassRes)
        ' icnt is the sequence number supplied by ProduceReturnsXML: 1, 2, 3 for accepted animals
        ' and -1 for rejected ones.
        sXML = sXML.Replace("{12}", CStr(icnt))
        sXML = sXML.Replace("{13}", "")
        Dim sReacA As String = ExtractJSONfield("ReactorDescriptionA", sCompleteJSON)
        Dim srra_Code As String = GetReactionCode(sReacA)
        sXML = sXML.Replace("{14}", srra_Code)
        Dim sReacB As String = ExtractJSONfield("ReactorDescriptionB", sCompleteJSON)
        Dim srrb_Code As String = GetReactionCode(sReacB)
        sXML = sXML.Replace("{15}", srrb_Code)
        sXML = sXML.Replace("{16}", ExtractJSONfield("InitialSkinA", sCompleteJSON))
        sXML = sXML.Replace("{17}", ExtractJSONfield("InitialSkinB", sCompleteJSON))
        sXML = sXML.Replace("{18}", ExtractJSONfield("72SkinA", sCompleteJSON))
        sXML = sXML.Replace("{19}", ExtractJSONfield("72SkinB", sCompleteJSON))
        Dim sPVPres As String = ExtractJSONfield("NewReactor", sCompleteJSON)
        Dim spvp_Code As String = GetPVPResultCode(sPVPres)
        sXML = sXML.Replace("{20}", spvp_Code)
        Dim sReacTag As String = ExtractJSONfield("ReactorTag", sCompleteJSON)

        ' "NA" in the reactor tag, and in the remark below, is treated as no value.
        If sReacTag = "NA" Then
            sReacTag = ""
        End If

        sXML = sXML.Replace("{21}", sReacTag)
        Dim sCLcode As String = GetRemarkCodeType(ExtractJSONfield("CLRemarkType", sCompleteJSON))
        Dim sRemark As String = ExtractJSONfield("CLRemark", sCompleteJSON)

        If sRemark = "NA" Then

            sRemark = ""
        End If
        sXML = sXML.Replace("{22}", sCLcode)
        sXML = sXML.Replace("{23}", sRemark)
        ' Tokens {24} and {25} are both filled from the same "UNK" field, so they always carry
        ' identical text.
        sXML = sXML.Replace("{24}", ExtractJSONfield("UNK", sCompleteJSON))
        sXML = sXML.Replace("{25}", ExtractJSONfield("UNK", sCompleteJSON))
        Dim sGroupNumber As String
        ' The Group field feeds two tokens: {26} gets the CalcGroupNumber result, and {27} gets
        ' the raw text with a prefix, so Group "3" gives "location 3".
        sGroupNumber = CalcGroupNumber(ExtractJSONfield("Group", sCompleteJSON))
        sXML = sXML.Replace("{26}", sGroupNumber)
        sXML = sXML.Replace("{27}", "location " & ExtractJSONfield("Group", sCompleteJSON))

        Return sXML

    End Function

    ''' <summary>
    ''' Counts the lines whose _CLASS is exactly "Animal"; lines of any other class are ignored.
    ''' </summary>
    Private Function CountAnimals(ByVal sCompleteJSON() As String) As Integer

        Dim iCount As Integer = 0
        For Each sLine As String In sCompleteJSON

            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)

            If sClass = "Animal" Then

                iCount = iCount + 1

            End If

        Next
        Return iCount

    End Function

    ''' <summary>
    ''' Returns the requested field from the first OnSiteDay1 line only. Later OnSiteDay1 lines are
    ''' never read, and the result is an empty string when no such line exists.
    ''' </summary>
    Private Function GetDay1Value(ByVal sCompleteJSON() As String, ByVal sField As String) As String

        Dim result As String = ""

        For Each sLine As String In sCompleteJSON

            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)

            If sClass = "OnSiteDay1" Then

                Return ExtractJSONfield(sField, sLine)

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Same lookup as GetDay1Value, but against the first OnSiteDay2 line.
    ''' </summary>
    Private Function GetDay2Value(ByVal sCompleteJSON() As String, ByVal sField As String) As String

        Dim result As String = ""

        For Each sLine As String In sCompleteJSON

            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)

            If sClass = "OnSiteDay2" Then

                Return ExtractJSONfield(sField, sLine)

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Fills tokens {1} to {16} of Header.XML. iTestedCount must be the number of entries actually
    ''' written, so the caller builds the header only after the body loop has finished.
    ''' </summary>
    Private Function CompileXMLHeader(ByVal sSourceJSON() As String, ByVal sCompleteJSON() As String, ByVal iTestedCount As Integer, ByVal sCompanyRoot As String) As Object
        Dim sXMLFilePath As String = sCompanyRoot & "\Header.XML"
        Dim sXML As String = File.ReadAllText(sXMLFilePath)

        Dim iTotalTested As Integer = iTestedCount
        ' The herd, batch and PVP values and the test ID all come from the day-1 record. The test
        ' date comes from the day-2 "OnSite" field.
        Dim sHerd As String = GetDay1Value(sCompleteJSON, "HerdNum")
        Dim iTestNum As String = ""

        ' Test type "00", record type "TH" and method "A" are fixed, and the test result and read
        ' date stay empty. Token {2} is always "0".
        Dim sTestType As String = "00"
        Dim sTestResult As String = ""
        Dim sBatchA As String
        Dim sBatchB As String
        Dim sPVP As String

        sBatchA = GetDay1Value(sCompleteJSON, "BatchA")
        sBatchB = GetDay1Value(sCompleteJSON, "BatchB")
        sPVP = GetDay1Value(sCompleteJSON, "PVP").ToUpper

        Dim sTestDate As String = GetDay2Value(sCompleteJSON, "OnSite")

        ' The date is reformatted only when present, so an absent day-2 record leaves {7} empty
        ' rather than failing in ToDate.
        If sTestDate <> "" Then
            sTestDate = ToDate(sTestDate).ToString("dd/MM/yyyy")
        End If

        Dim sReadDate As String = ""

        Dim sTestID As String = GetDay1Value(sCompleteJSON, "TestID")
        Dim sRecType As String = "TH"
        Dim sTestIDMethod As String = "A"
        Dim sInterpLevel As String = GetDay1Value(sCompleteJSON, "IntLevel")

        ' A multi-part level such as "2|Standard" keeps only its first field, "2".
        If sInterpLevel.Contains("|") Then

            sInterpLevel = getCSVField(0, sInterpLevel, "|")

        End If
        Dim sSpecVer As String = "K1.6.8"
        ' These two placeholder IDs count as no test ID. When the ID is empty, the test number {4}
        ' becomes "1"; otherwise {4} stays empty.
        If sTestID = "NoTestID" Or sTestID = "TestID-ABC" Then
            sTestID = ""
        End If

        If sTestID = "" Then
            iTestNum = "1"
        End If

        sXML = sXML.Replace("{1}", CStr(iTotalTested))
        sXML = sXML.Replace("{2}", "0")
        sXML = sXML.Replace("{3}", sHerd)
        sXML = sXML.Replace("{4}", iTestNum)
        sXML = sXML.Replace("{5}", sTestType)
        sXML = sXML.Replace("{6}", sTestResult)
        sXML = sXML.Replace("{7}", sTestDate)
        sXML = sXML.Replace("{8}", sBatchA)
        sXML = sXML.Replace("{9}", sBatchB)
        sXML = sXML.Replace("{10}", sPVP)
        sXML = sXML.Replace("{11}", sReadDate)
        sXML = sXML.Replace("{12}", sTestID)
        sXML = sXML.Replace("{13}", sRecType)
        sXML = sXML.Replace("{14}", sTestIDMethod)
        sXML = sXML.Replace("{15}", sInterpLevel)
        sXML = sXML.Replace("{16}", sSpecVer)
        Return sXML

    End Function

    ''' <summary>
    ''' Builds an AddJsonAttribute command that sets one attribute on the feature "TRS-" plus the
    ''' job name, and drops it into the queue folder as a .djc file.
    ''' </summary>
    Private Sub DropSingleAttribUpdateCommand(ByVal sCompany As String, ByVal sJobName As String, ByVal sField As String, ByVal sStatus As String)

        Dim sTSRID As String = "TRS-" & sJobName
        ' The <COMPANY>, <FOID>, <FIELD> and <STATUS> markers are replaced by plain text
        ' substitution.
        Dim sCOM As String = "{""Command"":""AddJsonAttribute"",""Parameters"":[{""Company"":""<COMPANY>"",""Foid"":""<FOID>"",""Attribute"":""<FIELD>"",""Value"":""<STATUS>""}]}"
        sCOM = sCOM.Replace("<COMPANY>", sCompany)
        sCOM = sCOM.Replace("<FOID>", sTSRID)
        sCOM = sCOM.Replace("<STATUS>", sStatus)
        sCOM = sCOM.Replace("<FIELD>", sField)

        Dim sQueuePath As String = "C:\DaldaRix\Digitiser\DigitiserQueue"

        ' If the queue folder does not exist, nothing is written and the caller receives no
        ' indication.
        If Directory.Exists(sQueuePath) = False Then

            Exit Sub

        End If

        ' The tick count in the name keeps successive commands ordered and distinct even when two
        ' are written in the same call sequence.
        Dim sCommandFile As String = sQueuePath & "\AddJsonAttribute-" & Now.Ticks.ToString & ".djc"
        sCommandFile = mkUnique(sCommandFile) ' which will guarantee uniqueness.
        WriteCompleteFile(sCommandFile, sCOM)

    End Sub

    ''' <summary>
    ''' sXML here is the output file path, not XML text. The document is written as the declaration
    ''' and &lt;test&gt; root, then the accepted animal entries, then the header block, then the
    ''' closing tag. The False result for a missing first user comes after the file has already been
    ''' written and closed.
    ''' </summary>
    Private Function ProduceReturnsXML(ByVal sSourceJFLLines() As String, ByVal sCompletedJFLLines() As String, ByVal sCompanyRoot As String, ByVal sXML As String) As Boolean

        Dim swXML As StreamWriter = New StreamWriter(sXML)

        Dim sLine As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & NewLine & "<test>"

        swXML.WriteLine(sLine)

        Dim iBodyLines As Integer = 0

        ' Only lines that have a _FOID and class "Animal" produce entries. FindCompletedLine looks
        ' the FOID up in the same completed array.
        For Each sJFLLine As String In sCompletedJFLLines

            Dim sTestFOID As String = ExtractJSONfield("_FOID", sJFLLine)
            Dim sRecordtype As String = ExtractJSONfield("_CLASS", sJFLLine)

            If sTestFOID <> "" And sRecordtype = "Animal" Then
                Dim bGood As Boolean = True
                Dim sCompleteLine As String = FindCompletedLine(sTestFOID, sCompletedJFLLines)
                If sCompleteLine = "" Then

                    bGood = False

                End If

                ' An animal is accepted only when InitialSkinA converts to a positive integer. A
                ' value of 0 or below, or a missing completed line, marks it as not good.
                Dim srra As Integer = ToInt(ExtractJSONfield("InitialSkinA", sCompleteLine))

                If srra <= 0 Then
                    bGood = False
                End If

                logtofile(sTestFOID & " " & bGood)
                ' Rejected animals are still compiled with sequence -1 but never written, so the
                ' written entries are numbered without gaps: 1, 2, 3.
                Dim sXMLEntry As String = CompileXMLEntry(sCompleteLine, sCompanyRoot, IIf(bGood, iBodyLines + 1, -1))
                If bGood Then

                    swXML.WriteLine(sXMLEntry)
                    If bGood = True Then
                        iBodyLines = iBodyLines + 1
                    End If

                End If
            End If

        Next

        logtofile("Body done")
        Dim sSummary As String

        ' The header is built after the body because it needs iBodyLines. It is therefore written
        ' after the entries inside <test>.
        sSummary = CompileXMLHeader(sSourceJFLLines, sCompletedJFLLines, iBodyLines, sCompanyRoot)
        logtofile("Summary Done")
        swXML.WriteLine(sSummary)
        swXML.WriteLine("</test>")
        swXML.Close()
        Dim sUser As String = ""
        Dim sJobName As String = ""

        If GetFirstUser(sCompletedJFLLines, sUser, sJobName) = False Then

            Return False
        End If

        ' The company name is the first space-delimited word of the folder level returned for the
        ' company root.
        Dim sCompany As String = GetFolderLevel(0, sCompanyRoot)

        sCompany = getCSVField(0, sCompany, " ")
        ' Two separate command files are queued: JobStatus set to "Exported", and ExportedDate set
        ' to the current time via StandardDate.
        DropSingleAttribUpdateCommand(sCompany, sJobName, "JobStatus", "Exported")
        DropSingleAttribUpdateCommand(sCompany, sJobName, "ExportedDate", StandardDate(Now, False))
        logtofile("XML Done")

        Return True

    End Function

    ''' <summary>
    ''' sXML is a path passed by reference. Its &lt;TESTID&gt; marker is replaced with the job name,
    ''' so the caller can see the final file name; for example, a job "J42" turns
    ''' "...\&lt;TESTID&gt;.xml" into "...\J42.xml". The method exits silently if the JFL is missing
    ''' or has no first user.
    ''' </summary>
    Public Sub CompileDeptAgReturns(ByVal sJFL As String, ByRef sXML As String, ByVal sCompanyRoot As String)

        ' Have downloaded the XML template now need to transfer in all the download information.

        ' Need to loop through the JFL file finding the animals...

        If File.Exists(sJFL) = False Then

            Exit Sub

        End If

        Dim sLines() As String = File.ReadAllLines(sJFL)
        logtofile("JFL Read:" & sLines.Length)
        Dim sUser As String = ""
        Dim sJobName As String = ""

        If GetFirstUser(sLines, sUser, sJobName) = False Then

            Exit Sub

        End If
        logtofile("JFL examine:" & sUser & " " & sJobName)
        sXML = sXML.Replace("<TESTID>", sJobName)
        ' The matching sent copy of the job is expected at TransferQueue\HTTPSent\<user>\<job>.JFL
        ' under the company root. When it is absent, sSourceLines stays Nothing and is passed on
        ' as is.
        Dim sSourceFile As String = sCompanyRoot & "\TransferQueue\HTTPSent\" & sUser & "\" & sJobName & ".JFL"
        logtofile("Compare:" & sSourceFile)
        Dim sSourceLines() As String = Nothing

        If File.Exists(sSourceFile) = True Then

            sSourceLines = File.ReadAllLines(sSourceFile)
            logtofile("Source Read:" & sSourceLines.Length)
        End If

        ' The Boolean result, including a False for a missing user, is not used here.
        ProduceReturnsXML(sSourceLines, sLines, sCompanyRoot, sXML)

    End Sub

    ''' <summary>
    ''' Matches on the "sect_label" field. The cached section is checked first, so runs of rows on
    ''' the same section avoid a linear scan of the network. Returns an empty string when no line
    ''' matches.
    ''' </summary>
    Private Function FindNetworkSegment(ByVal sSegmentID As String, ByVal sNetworkLines() As String, ByVal sCurrentSection As String) As String

        If sCurrentSection <> "" Then

            Dim sSegLabel As String = ExtractJSONfield("sect_label", sCurrentSection)

            If sSegLabel = sSegmentID Then

                Return sCurrentSection

            End If

        End If

        For Each sLine As String In sNetworkLines

            Dim sLocalSegLabel As String = ExtractJSONfield("sect_label", sLine)

            If sLocalSegLabel = sSegmentID Then

                Return sLine

            End If

        Next


        Return ""


    End Function

    ''' <summary>
    ''' Returns WKT for a repair footprint. Repairs shorter than 10 are drawn as a straight
    ''' rectangle on the bearing at ptStart. Longer ones follow the segment curve by sampling offset
    ''' points every 10 along chainage, first out along one side and then back along the other.
    ''' </summary>
    Private Function MkRepairPoly(ByVal ptStart As dPT3d, ByVal dBrg As Double, ByVal dLen As Double, ByVal dWid As Double, ByVal dChain As Double, ByVal dpts As List(Of dPT3d), ByVal dEstimatedOffset As Double) As String

        Dim ptsPoly As List(Of dPT3d) = New List(Of dPT3d)

        If dLen < 10 Then

            ' can form a rectangle

            Dim ptLH1 As dPT3d = New dPT3d(ptStart)
            Dim ptlh2 As dPT3d = New dPT3d(ptStart)
            Dim ptrh2 As dPT3d = New dPT3d(ptStart)
            Dim ptrh1 As dPT3d = New dPT3d(ptStart)

            ' The corners are built in order: half width to one side of the start, then forward
            ' dLen, then across the full width, then half width to the other side of the start.
            ' This yields a four-point ring in drawing order.
            BrgDistCalc2D(ptStart.X, ptStart.Y, dBrg - PI / 2, dWid / 2, ptLH1.X, ptLH1.Y)
            BrgDistCalc2D(ptLH1.X, ptLH1.Y, dBrg, dLen, ptlh2.X, ptlh2.Y)
            BrgDistCalc2D(ptlh2.X, ptlh2.Y, dBrg + PI / 2, dWid, ptrh2.X, ptrh2.Y)
            BrgDistCalc2D(ptStart.X, ptStart.Y, dBrg + PI / 2, dWid / 2, ptrh1.X, ptrh1.Y)

            ptsPoly.Add(ptLH1)
            ptsPoly.Add(ptlh2)
            ptsPoly.Add(ptrh2)
            ptsPoly.Add(ptrh1)

        Else

            ' polyline needed...
            Dim dcurrchain As Double = dChain
            Dim dMaxChain As Double = dChain + dLen
            ' The repair is clipped to the segment. For example, a start of 95 with length 20 on a
            ' 100-long segment stops at 100.
            Dim dTotalLength As Double = CalcTotalLength(dpts, False)
            ' The first side sits at half the width plus the lane offset, and the return side at
            ' minus half the width plus the offset. For example, a width of 3 with offset 0 gives
            ' +1.5 and -1.5.
            Dim doffset As Double = dWid / 2 + dEstimatedOffset

            If dMaxChain > dTotalLength Then

                dMaxChain = dTotalLength

            End If

            Dim dPtsLH As List(Of dPT3d) = New List(Of dPT3d)
            Dim ptMainline As dPT3d
            Dim ptFarSide As dPT3d

            dcurrchain = dChain

            ' For example, with dChain 100 and dLen 25 the first side is sampled at 100, 110 and
            ' 120, then at 124.999.
            While (dcurrchain < dMaxChain)

                ptFarSide = CalcXYDownLine(dpts, dcurrchain, doffset)
                dPtsLH.Add(ptFarSide)

                dcurrchain = dcurrchain + 10

            End While

            ' Backing off by 0.001 keeps the end chainage strictly inside the line so
            ' CalcXYDownLine can place it. The return pass then steps 124.999, 114.999 and 104.999
            ' and closes at exactly 100.
            dcurrchain = dMaxChain - 0.001

            ptMainline = CalcXYDownLine(dpts, dcurrchain, doffset)

            dPtsLH.Add(ptMainline)

            ptsPoly.AddRange(dPtsLH)

            dPtsLH.Clear()

            Dim doffset2 As Double = -(dWid / 2) + dEstimatedOffset

            While (dcurrchain > dChain)

                ptFarSide = CalcXYDownLine(dpts, dcurrchain, doffset2)
                dPtsLH.Add(ptFarSide)

                dcurrchain = dcurrchain - 10

            End While

            ptMainline = CalcXYDownLine(dpts, dChain, doffset2)

            dPtsLH.Add(ptMainline)
            ptsPoly.AddRange(dPtsLH)

        End If

        Dim sWKT As String = PolyLinetoWKT(ptsPoly, True)

        Return sWKT

    End Function

    ''' <summary>
    ''' Turns a lane code into a sideways offset measured in multiples of a 3.5 lane width, then
    ''' adjusts it for the position within the lane. Unknown lane codes give 0. Spaces are removed
    ''' from the lane but not from the position, which must match exactly.
    ''' </summary>
    Private Function EstimateRepairOffset(ByVal sLane As String, ByVal sLocation As String)

        Dim dOffset As Double = 0              ' for jobs that may not adhere to convention.
        Dim drw As Double = 3.5                ' road width
        Dim doffsetPerCalibration = 0          ' what is found from recent mark work in the immediate area.
        Dim dStripWidth As Double = 1.15       ' for the edge marking offset.
        Dim dOSHalfStrip = drw / 2 - 0.2       ' for the edge marking offset.

        sLane = sLane.Replace(" ", "")

        ' Lanes map to offsets as follows: the hard shoulder or layby sits at -3.75, a CL1
        ' boundary at -1.75, CL1 at 0, CL1/CL2 at 1.75, CL2 at 3.5, CL2/CL3 or OFFSIDE at 5.25,
        ' and CL3 at 7.
        If sLane = "Layby" Then
            dOffset = -(drw + 0.25)
        ElseIf sLane = "HS" Then
            dOffset = -(drw + 0.25)
        ElseIf sLane = "Layby/CL1" Then
            dOffset = -(drw / 2)
        ElseIf sLane = "HS/CL1" Then
            dOffset = -(drw / 2)
        ElseIf sLane = "CL1" Then
            dOffset = 0
        ElseIf sLane = "CL1/CL2" Then
            dOffset = drw / 2
        ElseIf sLane = "CL1&CL2" Then
            dOffset = drw / 2
        ElseIf sLane = "CL1&CL2&HS" Then
            dOffset = drw
        ElseIf sLane = "CL2" Then
            dOffset = drw
        ElseIf sLane = "CL2/CL3" Then
            dOffset = drw + (drw / 2)
        ElseIf sLane = "OFFSIDE" Then
            dOffset = drw + (drw / 2)
        ElseIf sLane = "CL3" Then
            dOffset = 2 * drw
        End If

        ' The edge positions move by 1.55 (half lane minus 0.2) and the wheel-path positions by
        ' 1.15. For example, "CL2" with "OS Edge" gives 3.5 + 1.55 = 5.05.
        If sLocation = "OS Edge" Then
            dOffset = dOffset + dOSHalfStrip
        End If

        If sLocation = "NS Edge" Then
            dOffset = dOffset - dOSHalfStrip
        End If

        If sLocation = "NSWP" Then
            dOffset = dOffset - dStripWidth
        End If

        If sLocation = "OSWP" Then
            dOffset = dOffset + dStripWidth
        End If

        ' The calibration term is fixed at 0 here, so it does not change the result.
        dOffset = dOffset + doffsetPerCalibration

        Return dOffset

    End Function

    ''' <summary>
    ''' Appends points offset from ptsSegment onto ptsTotal, which is modified in place. The
    ''' starting point at 0.01 is added only when ptsTotal is empty, so later segments continue the
    ''' line without repeating a start point. For example, a 25-long segment at interval 10 adds
    ''' 0.01, 10, 20 and 24.99.
    ''' </summary>
    Private Function AppendSegmentsAtOffset(ByVal ptsTotal As List(Of dPT3d), ByVal ptsSegment As List(Of dPT3d), ByVal dInterval As Double, ByVal dOffset As Double) As Integer

        Dim iRes As Integer
        Dim dLength As Double = CalcTotalLength(ptsSegment, False)
        Dim dSeek As Double

        If ptsTotal.Count = 0 Then

            Dim ptStart As dPT3d = CalcXYDownLine(ptsSegment, 0.01, dOffset)
            ptsTotal.Add(ptStart)

        End If

        dSeek = dInterval

        While (dSeek < dLength)

            Dim ptA As dPT3d = CalcXYDownLine(ptsSegment, dSeek, dOffset)
            ptsTotal.Add(ptA)
            dSeek = dSeek + dInterval

        End While

        Dim ptB As dPT3d = CalcXYDownLine(ptsSegment, dLength - 0.01, dOffset)
        ptsTotal.Add(ptB)

        Return iRes

    End Function

    ''' <summary>
    ''' Formats the date as day, abbreviated month name and four-digit year with no separators. The
    ''' month name follows the current culture.
    ''' </summary>
    Private Function ReadableDate(ByVal d As DateTime) As String

        Return d.ToString("ddMMMyyyy")

    End Function

    ''' <summary>
    ''' Reads every .TXT export in the CSVs folder beside sXLS. Header rows set the output file,
    ''' contractor and column layout, and each data row becomes one JFL record per listed lane.
    ''' sTargetJFL is rewritten to the path of the most recently opened output.
    ''' </summary>
    Public Function Convert1DRepairDesignToJFL(ByVal sCompany As String, ByVal sXLS As String, ByRef sTargetJFL As String, ByVal sNetworkJFL As String) As Boolean

        Dim sRepairCSVs As String = Path.GetDirectoryName(sXLS) & "\CSVs"

        If Not Directory.Exists(sRepairCSVs) Then

            ' Nothing converts to False for a Boolean return.
            Return Nothing

        End If

        Dim sRepairs() As String = Directory.GetFiles(sRepairCSVs, "*.TXT")

        Dim sNetworkLines() As String = File.ReadAllLines(sNetworkJFL)

        ' The cached segment line persists across all files, not just within one file.
        Dim slastSegmentFound As String = ""
        Dim sw As StreamWriter = Nothing
        Dim sSubcon As String = ""
        Dim bStartImported As Boolean = False
        Dim sDate As String = ""
        Dim sDir As String = ""
        Dim bNSTrans As Boolean = False

        For Each sRepairFile As String In sRepairs

            ' Files whose path contains " copy " are skipped.
            If sRepairFile.Contains(" copy ") Then

                Continue For

            End If
            ' These are the default zero-based tab column positions, reset for each file. A
            ' "Network Section" header row may shift or replace them before the data rows are
            ' read.
            Dim iColSCH As Integer = 1
            Dim iColSchLane As Integer = 2
            Dim icolJobNo As Integer = 3
            Dim iColDefectType As Integer = 4
            Dim icolSeverity As Integer = 5
            Dim iColComments As Integer = 6
            Dim iColStrategy As Integer = 7
            Dim iColLength As Integer = 8
            Dim iColW As Integer = 9
            Dim iColDepth As Integer = 10
            Dim bCJWFile As Boolean = False
            Dim sLines() As String = File.ReadAllLines(sRepairFile)
            Dim iRowCount As Integer = 1
            Dim bNetworkSectionFound As Boolean = False
            ' Direction is taken from the whole path, so folder names also count, and "NB" is
            ' tested before "SB". A path containing neither gives an empty direction.
            If sRepairFile.Contains("NB") Or sRepairFile.Contains("Northbound") Then
                sDir = "NB"
            ElseIf sRepairFile.Contains("SB") Or sRepairFile.Contains("Southbound") Then
                sDir = "SB"
            Else
                sDir = ""
            End If

            For Each sRowValue As String In sLines

                Dim sFirstCellValue As String = getCSVField(0, sRowValue, vbTab)

                If sFirstCellValue.Contains("Scheme Name") Or sFirstCellValue.StartsWith("Scheme:") Then

                    ' only set the first time through.
                    If sw IsNot Nothing Then

                        ' Any open writer is closed and the flag cleared, so every scheme row
                        ' starts a new output file.
                        sw.Close()
                        bStartImported = False

                    End If

                    If bStartImported = False Then

                        ' The scheme text, held in sDate, comes from the second tab cell, or else
                        ' from the text after the colon, as in "Scheme: A12 Works".
                        sDate = getCSVField(1, sRowValue, vbTab)

                        If sDate = "" Then

                            sDate = getCSVField(1, sFirstCellValue, ":").Trim

                        End If

                        ' The job name written into the header has no direction and has "&"
                        ' encoded as %26. The file name includes the direction; for example,
                        ' scheme "A12" going "NB" gives "A12-NB-" followed by today's ReadableDate
                        ' and ".JFL".
                        Dim sJobName As String = sDate & "-" & ReadableDate(Now)

                        Dim sJobName1D As String = sDate & "-" & sDir & "-" & ReadableDate(Now)
                        sTargetJFL = Path.GetDirectoryName(sTargetJFL) & "\" & sJobName1D & ".JFL"
                        sw = New StreamWriter(sTargetJFL)

                        sJobName = sJobName.Replace("&", "%26").Trim
                        Dim sJobHeader As String = ExportHelper.mkJobHeader(sJobName, "1D Design", sCompany)
                        sw.WriteLine(sJobHeader)
                        bStartImported = True

                    End If


                ElseIf sFirstCellValue.Contains("Contractor") Then

                    sSubcon = getCSVField(1, sRowValue, vbTab)

                    If sSubcon = "" Then

                        sSubcon = getCSVField(1, sFirstCellValue, ":")

                    End If

                ElseIf sFirstCellValue.Contains("Document Ref") Then

                    ' For a document reference such as "ABC-XYZ-001", the subcontractor becomes
                    ' the second dash-separated part, "XYZ".
                    Dim sval As String = getCSVField(1, sRowValue, vbTab)
                    sSubcon = getCSVField(1, sval, "-")

                ElseIf sFirstCellValue.Contains("Network Section") Then

                    ' Without a Severity column, severity points at column 99 and every later
                    ' column moves one place to the left.
                    If sRowValue.Contains("Severity") = False Then

                        icolSeverity = 99

                        iColComments = iColComments - 1
                        iColStrategy = iColStrategy - 1
                        iColLength = iColLength - 1
                        iColW = iColW - 1
                        iColDepth = iColDepth - 1

                    End If

                    ' A "Pavement Type" header switches to an entirely different layout and marks
                    ' records as Reconstruction. bNSTrans stays set for the rest of the run,
                    ' across later files.
                    If sRowValue.Contains("Pavement Type") Then
                        bNSTrans = True
                        iColSCH = 2
                        iColSchLane = 4
                        icolJobNo = 1
                        iColDefectType = 5
                        icolSeverity = 6
                        iColComments = 7
                        iColStrategy = 8
                        iColLength = 10
                        iColW = 11
                        iColDepth = 12
                        bCJWFile = True
                    End If


                ElseIf sFirstCellValue.Contains("/") Then

                    ' A data row is any row whose first cell contains "/"; that cell is the
                    ' section ID, such as "1500A12/150".
                    Dim sSectDirn As String = sFirstCellValue
                    Dim sStartChain As String = getCSVField(iColSCH, sRowValue, vbTab)
                    Dim sLane As String = getCSVField(iColSchLane, sRowValue, vbTab).Trim
                    Dim sPosn As String = getCSVField(icolJobNo, sRowValue, vbTab).Trim
                    Dim sDefect As String = getCSVField(iColDefectType, sRowValue, vbTab)
                    Dim sSeverity As String = getCSVField(icolSeverity, sRowValue, vbTab)
                    Dim sComment As String = getCSVField(iColComments, sRowValue, vbTab)
                    Dim sStrategy As String = getCSVField(iColStrategy, sRowValue, vbTab)
                    Dim sLength As String = getCSVField(iColLength, sRowValue, vbTab)
                    Dim sWidth As String = getCSVField(iColW, sRowValue, vbTab)
                    Dim sDepth As String = getCSVField(iColDepth, sRowValue, vbTab)
                    ' The two-character text "\n" is treated as a separator, so a lane cell
                    ' "CL1\nCL2" yields two records.
                    sComment = sComment.Replace("\n", ",")
                    sLane = sLane.Replace("\n", ",")
                    Dim sSectIDs() As String = sLane.Split(",")

                    If sSectDirn = "1500A12/150" Then

                        sSectDirn = sSectDirn

                    End If

                    For Each sSectLaneID As String In sSectIDs

                        sSectLaneID = sSectLaneID.Replace(" ", "")
                        ' For example, section "1500A12/150", chain "100" and lane "CL1&CL2" give
                        ' the FOID "HE-1D-1500A12-150-100-CL1-CL2".
                        Dim sfoid As String = "HE-1D-" & sSectDirn & "-" & sStartChain & "-" & sSectLaneID
                        sfoid = sfoid.Replace(" ", "").Replace("/", "-").Replace("&", "-")

                        ' A chain range such as "100-120" keeps only its start "100". This happens
                        ' after the FOID has been built for the current lane.
                        If sStartChain.Contains("-") Then

                            sStartChain = getCSVField(0, sStartChain, "-")

                        End If

                        Dim sGeom As String = ""
                        Dim dWid As Double = ToDouble(sWidth)
                        Dim dLen As Double = ToDouble(sLength)
                        Dim sClass As String = "RepairDesign"
                        Dim sStyle As String = ""
                        Dim sEndChain As String = ""

                        Dim dEstimatedOffset As Double = EstimateRepairOffset(sSectLaneID, sPosn)
                        sSectDirn = sSectDirn.Replace("\n", ",")

                        ' A section cell listing several sections becomes one line record that
                        ' runs through each found segment in turn. Its chainage is rewritten to
                        ' run from 0 to the total length of the joined line.
                        If sSectDirn.Contains(",") Then

                            sClass = "RepairDesignLine"
                            sStyle = "Blue,3"
                            sfoid = "HE-1D-" & sSectDirn.Replace("/", "-").Replace(",", "-") & "-" & sSectLaneID.Replace("/", "-")

                            Dim sArraySectDirns() As String = sSectDirn.Split(",")

                            Dim ptsTotal As List(Of dPT3d) = New List(Of dPT3d)

                            For Each sSectDirn1 As String In sArraySectDirns

                                ' Have lane and defect and severity and strategy and all that junk.

                                Dim sSegment As String = FindNetworkSegment(sSectDirn1, sNetworkLines, slastSegmentFound)

                                ' Sections that are missing from the network are skipped, leaving
                                ' a gap in the joined line.
                                If sSegment <> "" Then

                                    Dim sSegLine As String = ExtractJSONfield("_GEOM", sSegment)
                                    Dim ptsSegment As List(Of dPT3d) = New List(Of dPT3d)
                                    WKTtoPTS(sSegLine, ptsSegment)
                                    AppendSegmentsAtOffset(ptsTotal, ptsSegment, 10, dEstimatedOffset)

                                End If

                            Next

                            ' Strategies that mention "stud" are drawn with a heavier line style.
                            If sStrategy.Contains("stud") Then

                                sStyle = "Blue,11"

                            End If

                            sGeom = PolyLinetoWKT(ptsTotal, False)
                            sStartChain = "0.0"
                            sEndChain = CalcTotalLength(ptsTotal, False).ToString("0.0")

                        Else

                            ' A negative start chain leaves sGeom empty, so no record is written
                            ' for that lane.
                            If ToDouble(sStartChain) >= 0 Then

                                Dim dStartChain As Double = ToDouble(sStartChain)
                                sClass = "RepairDesign"
                                sStyle = "Blue,1"

                                ' work out the start point...
                                Dim sSegment As String = FindNetworkSegment(sSectDirn, sNetworkLines, slastSegmentFound)

                                If sSegment <> "" Then

                                    ' Only the cached copy gets the restyled "Yellow,7" text.
                                    ' Since only _GEOM is read from it, the style change does not
                                    ' affect the geometry.
                                    If sSegment <> slastSegmentFound Then

                                        slastSegmentFound = sSegment.Replace("Blue,3", "Yellow,7")
                                        Dim breportSegment As Boolean = False

                                        If breportSegment Then

                                            sw.WriteLine(slastSegmentFound)

                                        End If

                                    End If

                                    Dim sSegLine As String = ExtractJSONfield("_GEOM", sSegment)

                                    Dim ptsSegment As List(Of dPT3d) = New List(Of dPT3d)
                                    WKTtoPTS(sSegLine, ptsSegment)
                                    Dim ptstart As dPT3d = CalcXYDownLine(ptsSegment, dStartChain, dEstimatedOffset)
                                    Dim dbrg As Double = CalcBearingDownLine(ptsSegment, dStartChain)

                                    ' Transverse defects swap length and width so the repair lies
                                    ' across the carriageway, except in the Pavement Type layout.
                                    If sDefect.Contains("(trans)") And Not bNSTrans Then

                                        Dim dTemp As Double = dLen
                                        dLen = dWid
                                        dWid = dTemp

                                    End If

                                    sGeom = MkRepairPoly(ptstart, dbrg, dLen, dWid, dStartChain, ptsSegment, dEstimatedOffset)

                                    ' The end chain is the start plus the possibly swapped length;
                                    ' for example, a start of 100 and length 2.5 gives "102.5".
                                    sEndChain = (dStartChain + dLen).ToString("0.0")

                                End If

                            End If

                        End If

                        ' Lanes whose segment was not found, or whose start chain was negative,
                        ' produce no record.
                        If sGeom <> "" Then

                            Dim JsonEnt As String = "{"

                            JsonEnt = JsonEnt & mkJSONpair("_FOID", sfoid) & ","
                            JsonEnt = JsonEnt & mkJSONpair("_CLASS", sClass) & ","
                            JsonEnt = JsonEnt & mkJSONpair("_GEOM", sGeom) & ","
                            JsonEnt = JsonEnt & mkJSONpair("_STYLE", sStyle) & ","
                            JsonEnt = JsonEnt & mkJSONpair("SectionID", sSectDirn) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Direction", sDir) & ","

                            JsonEnt = JsonEnt & mkJSONpair("start_chain", sStartChain) & ","
                            JsonEnt = JsonEnt & mkJSONpair("end_chain", sEndChain) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Area", (dLen * dWid).ToString("0.00")) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Depth", sDepth) & ","
                            JsonEnt = JsonEnt & mkJSONpair("RepStrategy", sStrategy) & ","

                            JsonEnt = JsonEnt & mkJSONpair("LaneNum", sSectLaneID) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Position", sPosn) & ","
                            JsonEnt = JsonEnt & mkJSONpair("DefectType", sDefect) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Comments", sComment) & ","
                            JsonEnt = JsonEnt & mkJSONpair("SubcontractorName", sSubcon) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Severity", sSeverity) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Length", sLength) & ","
                            JsonEnt = JsonEnt & mkJSONpair("Width", sWidth) & ","
                            If bCJWFile Then

                                JsonEnt = JsonEnt & mkJSONpair("DesignType", "Reconstruction") & ","

                            End If


                            ' The trailing comma is trimmed before the closing brace, and each
                            ' record line then ends with "},".
                            JsonEnt = JsonEnt.Trim(",") & "},"

                            ' Rows before any scheme row have no output open and are skipped.
                            If sw IsNot Nothing Then sw.WriteLine(JsonEnt)

                        End If

                    Next

                End If

                iRowCount = iRowCount + 1

            Next

        Next

        ' Closes the writer for the last scheme opened; earlier writers were closed when the next
        ' scheme row arrived.
        If sw IsNot Nothing Then
            sw.Close()
        End If

        Return True

    End Function

#End Region

#End Region

End Class
