Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports welsaRio

' Form-definition jobs (24-27, 32). Forms written to <data>\Forms use class names starting "Fd".
Public Class FormDefinitionTests

    ''' <summary>
    ''' The text-field tail that a JFL-derived field line ends with: a field that is not made a list
    ''' becomes Text of length 32. The JFL tests put "{FieldName:"&lt;name&gt;"," in front of it to
    ''' build the whole expected line, trailing comma included.
    ''' </summary>
    Private Shared ReadOnly TextOf32 As String = "FieldType:""Text"",FieldLength:""32""},"

    ''' <summary>
    ''' File.Delete does not fail when the file is absent, as long as its folder exists. Tests can
    ''' therefore clear forms before and after a run whether or not an earlier run left them.
    ''' </summary>
    Private Shared Sub DeleteForms(ByVal ParamArray sClasses As String())
        For Each sClass As String In sClasses
            File.Delete(pelritoUtils.GetFormFilePath(sClass))
        Next
    End Sub

    ' The class's form as ExportHelper reads it back: its fields ("name type length decimals"),
    ' then its geometry type and style.
    Private Shared Function ReadBack(ByVal sClass As String) As String()
        Dim fields As New List(Of ExportHelper.FieldDefEntry)
        Dim helper As New ExportHelper
        helper.LoadFormDefinition(sClass, fields)
        ' sRestyle is only handed to FindAppropiateStyle; the array returned ignores whatever it
        ' holds afterwards.
        Dim sRestyle As String = ""
        ' Each field reads back as one "name type length decimals" string, for example "Depth N 10
        ' 2". Two entries follow the fields: the geometry type, then the style. A form with no
        ' header line gives an empty geometry type there, as the ATP test shows.
        Return fields.Select(Function(f) f.sFieldName & " " & f.sFieldType & " " & f.iFieldLength & " " & f.iFieldDecs).
            Concat({helper.GetFormGeomType(sClass), ExportHelper.FindAppropiateStyle(sClass, sRestyle)}).ToArray
    End Function

    ' Runs a job that asks "Create '<class>' Form" by MsgBox and answers each dialog as a user
    ' would, pressing Yes for the classes named and No for any other. The job runs on its own
    ' thread so that a dialog nobody answers fails the test after a minute instead of hanging it.
    ' Returns the prompts in the order they came.
    Private Shared Function AnswerPrompts(ByVal job As Action, ByVal ParamArray sYesClasses As String()) As List(Of String)
        Dim prompts As New List(Of String)
        ' A dialog stays in OpenForms for several polls until its click is handled. Without this
        ' set it would be clicked again and its prompt recorded twice.
        Dim answered As New HashSet(Of Form)
        ' An exception thrown on the worker thread would not reach the test. It is kept here and
        ' rethrown from the test thread once the worker has ended, including an Assert that fails
        ' inside the job.
        Dim jobError As Exception = Nothing
        ' As a background thread, a job still stuck on a dialog cannot keep the test process alive
        ' after the timeout assert fails.
        Dim worker As New Thread(Sub()
                                     Try
                                         job()
                                     Catch ex As Exception
                                         jobError = ex
                                     End Try
                                 End Sub) With {.IsBackground = True}
        worker.Start()
        Dim deadline As Date = Now.AddMinutes(1)
        ' Join(100) waits up to 100 ms, so dialogs are looked for about ten times a second. The
        ' loop ends as soon as the job ends or the minute is up.
        While Not worker.Join(100) AndAlso Now < deadline
            Dim openForms As Form() = {}
            Try
                ' The job thread opens and closes dialogs while this thread enumerates OpenForms,
                ' so reading it can throw. The catch leaves the array empty, and the next poll
                ' reads it again.
                openForms = Application.OpenForms.Cast(Of Form).ToArray
            Catch ex As InvalidOperationException 'the list changed while being read; look again
            End Try
            For Each dialog As Form In openForms
                ' Other forms, dialogs already clicked, and dialogs not yet shown are skipped.
                ' BeginInvoke needs the window handle, and an unshown box could not be clicked
                ' yet.
                If dialog.GetType.Name <> "MessageBoxForm" OrElse answered.Contains(dialog) OrElse
                   Not dialog.IsHandleCreated OrElse Not dialog.Visible Then Continue For
                answered.Add(dialog)
                ' Mono's MessageBox keeps its text in msgbox_text.
                Dim sPrompt As String = CStr(dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog))
                prompts.Add(sPrompt)
                ' The prompt must equal "Create '<class>' Form" exactly. With the classes
                ' FdManhole_Sewer and FdValve, "Create 'FdPipe' Form" gets No, as does any prompt
                ' of another wording.
                Dim sButton As String = If(sYesClasses.Any(Function(c) sPrompt = "Create '" & c & "' Form"), "Yes", "No")
                ' The click runs through BeginInvoke on the thread that owns the dialog, which is
                ' the job's thread. If no button bears that text, First throws on that thread.
                dialog.BeginInvoke(New MethodInvoker(Sub() dialog.Controls.OfType(Of Button).First(Function(b) b.Text = sButton).PerformClick()))
            Next
        End While
        ' Reaching here with the worker alive means the minute passed. The message lists the
        ' prompts seen so far, to show which dialog the job was waiting on.
        Assert.False(worker.IsAlive, "The job did not end; prompts: " & String.Join(" / ", prompts))
        If jobError IsNot Nothing Then Throw New Exception("The job failed", jobError)
        Return prompts
    End Function

    <Fact>
    Public Sub DataDictionaryTxtBecomesTheFormsOfTheAcceptedClasses()
        Dim sFolder As String = NewFolder()
        ' Each class line is quoted and followed by its geometry. Fields are indented beneath it,
        ' and menu entries are indented further, with "default" marking one of them. The class
        ' "FdManhole (Sewer)" is expected to be named FdManhole_Sewer in the prompts and file
        ' names.
        Dim sTXT As String = WriteInput(sFolder, "dictionary.txt",
            """FdManhole (Sewer)"",point",
            "    ""Depth"",numeric,2",
            "    ""Material"",text,20",
            "    ""Cover"",menu",
            "        ""Brick""",
            "        ""Iron"",default",
            "    ""Inspected"",date",
            "    ""Notes"",caption",
            "    ""Photo"",filename",
            "    ""Grade"",menu",
            "        ""A""",
            "        ""B""",
            "",
            """FdPipe"",line",
            "    ""Size"",numeric,0",
            "",
            """FdValve"",area",
            "    ""Turns"",numeric,0") ' the file ends with a field line
        Dim sSaved As String = SaveRedirect()
        ' SaveRedirect keeps the current redirect. Pointing it at a new folder makes the converter
        ' write its Forms folder there, and the Finally block puts the old value back.
        File.WriteAllText(RedirectFile, NewFolder()) ' a fresh data folder, with no Forms folder yet
        Try
            ' The Assert runs on AnswerPrompts' worker thread, so a False result is rethrown here
            ' as the job's failure. Only FdManhole_Sewer and FdValve are accepted.
            Dim prompts As List(Of String) = AnswerPrompts(Sub() Assert.True(New JFLtoASCII().ConvertTXTtoFormDefinition(sTXT, "")), "FdManhole_Sewer", "FdValve")

            ' A prompt is raised for each class in file order, including FdPipe, which is refused.
            Assert.Equal({"Create 'FdManhole_Sewer' Form", "Create 'FdPipe' Form", "Create 'FdValve' Form"}, prompts)
            ' Numeric with 2 decimals gets FieldLength 10. The menu becomes a List of its entries
            ' in order, without the default marker. A date gets FieldDefault "!D", a caption
            ' becomes a Section, a filename becomes a Photo field, and point geometry is styled
            ' Blue,4.
            Assert.Equal({"{FeatureType:""Point"",FeatureStyling:""Blue,4"",Preview:""_FOID"",FeatureShortName:""F""},",
                          "[",
                          "{FieldName:""Depth"",FieldType:""Numeric"",FieldLength:""10"",FieldDecimals:""2""},",
                          "{FieldName:""Material"",FieldType:""Text"",FieldLength:""20""},",
                          "{FieldName:""Cover"",FieldType:""List"",ListEntries:""Brick,Iron""},",
                          "{FieldName:""Inspected"",FieldType:""Date/Time"",FieldDefault:""!D""},",
                          "{FieldName:""Notes"",FieldType:""Section""},",
                          "{FieldName:""Photo"",FieldType:""Photo""},",
                          "{FieldName:""Grade"",FieldType:""List"",ListEntries:""A,B""},",
                          "]"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdManhole_Sewer")))
            ' A refused class gets no form file.
            Assert.False(File.Exists(pelritoUtils.GetFormFilePath("FdPipe")))
            ' Area geometry is styled Purple,1. FdValve's block ends the file on a field line, yet
            ' its form is still closed with "]".
            Assert.Equal({"{FeatureType:""Area"",FeatureStyling:""Purple,1"",Preview:""_FOID"",FeatureShortName:""F""},",
                          "[",
                          "{FieldName:""Turns"",FieldType:""Numeric"",FieldLength:""10"",FieldDecimals:""0""},",
                          "]"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdValve")))
            ' The Section field Notes has no entry when read back. List and Photo fields read back
            ' as C 254 and the date as D 10, while text keeps its given length.
            Assert.Equal({"Depth N 10 2", "Material C 20 0", "Cover C 254 0", "Inspected D 10 0", "Photo C 254 0", "Grade C 254 0", "Point", "Blue,4"},
                         ReadBack("FdManhole_Sewer"))
        Finally
            RestoreRedirect(sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub SpreadsheetBecomesTheFormsOfTheAcceptedClassesWithFields()
        Dim sFolder As String = NewFolder()
        ' The columns are tab-separated, with a header row first. Create holds Y or N per field.
        ' FdTree's geometry comes from the Geometry value on its first row, and Entries gives list
        ' values.
        Dim sTXT As String = WriteInput(sFolder, "sheet.txt",
            "Feature Name" & vbTab & "Field" & vbTab & "Type" & vbTab & "Length" & vbTab & "Create" & vbTab & "Notes" & vbTab & "Default" & vbTab & "Geometry" & vbTab & "Entries",
            "FdTree" & vbTab & "Height" & vbTab & "ds_float" & vbTab & "8" & vbTab & "Y" & vbTab & vbTab & vbTab & "Line" & vbTab,
            "FdTree" & vbTab & "Count" & vbTab & "ds_uint" & vbTab & "5" & vbTab & "Y",
            "FdTree" & vbTab & "Species" & vbTab & "ds_string" & vbTab & "30" & vbTab & "Y",
            "FdTree" & vbTab & "Planted" & vbTab & "ds_date" & vbTab & vbTab & "Y",
            "FdTree" & vbTab & "Healthy" & vbTab & "ds_bool" & vbTab & vbTab & "Y",
            "FdTree" & vbTab & "Size" & vbTab & "ds_string" & vbTab & "10" & vbTab & "Y" & vbTab & vbTab & vbTab & vbTab & """Small,Large""",
            "FdTree" & vbTab & "Skip" & vbTab & "ds_string" & vbTab & "10" & vbTab & "N",
            "FdHedge" & vbTab & "Length" & vbTab & "ds_int" & vbTab & "6" & vbTab & "Y" & vbTab & vbTab & vbTab & "line",
            "FdEmpty" & vbTab & "X" & vbTab & "ds_int" & vbTab & "6" & vbTab & "N" & vbTab & vbTab & vbTab & "area") ' the sheet ends with its rows
        Dim sSaved As String = SaveRedirect()
        File.WriteAllText(RedirectFile, NewFolder()) ' a fresh data folder, with no Forms folder yet
        Try
            Dim prompts As List(Of String) = AnswerPrompts(Sub() Assert.True(New JFLtoASCII().ConvertSPREADSHEETtoFormDefinition(sTXT, "")), "FdTree", "FdEmpty")

            ' FdEmpty is accepted but none of its rows has Create Y.
            Assert.Equal({"Create 'FdTree' Form", "Create 'FdHedge' Form", "Create 'FdEmpty' Form"}, prompts)
            ' Line geometry becomes Linear, styled Green,1. ds_float gives Numeric with 3 decimals
            ' and ds_uint gives 0 decimals. ds_bool becomes the list Yes,No, and Entries turns a
            ' text field into a List. The N row Skip is left out, and these field lines end in "}"
            ' with no comma.
            Assert.Equal({"{FeatureType:""Linear"",FeatureStyling:""Green,1"",Preview:""_FOID"",FeatureShortName:""F""},",
                          "[",
                          "{FieldName:""Height"",FieldDesc:""Height"",FieldType:""Numeric"",FieldLength:""8"",FieldDecimals:""3""}",
                          "{FieldName:""Count"",FieldDesc:""Count"",FieldType:""Numeric"",FieldLength:""5"",FieldDecimals:""0""}",
                          "{FieldName:""Species"",FieldDesc:""Species"",FieldType:""Text"",FieldLength:""30""}",
                          "{FieldName:""Planted"",FieldDesc:""Planted"",FieldType:""Date/Time"",FieldDefault:""!D""}",
                          "{FieldName:""Healthy"",FieldDesc:""Healthy"",FieldType:""List"",ListEntries:""Yes,No""}",
                          "{FieldName:""Size"",FieldDesc:""Size"",FieldType:""List"",ListEntries:""Small,Large""}",
                          "]"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdTree")))
            Assert.False(File.Exists(pelritoUtils.GetFormFilePath("FdHedge")))
            ' Accepting a class whose rows are all N writes no file.
            Assert.False(File.Exists(pelritoUtils.GetFormFilePath("FdEmpty")))
            Assert.Equal({"Height N 8 3", "Count N 5 0", "Species C 30 0", "Planted D 10 0", "Healthy C 254 0", "Size C 254 0", "Linear", "Green,1"},
                         ReadBack("FdTree"))
            ' A form whose rows end the sheet is closed too.
            sTXT = WriteInput(sFolder, "hedge.txt", "FdHedge" & vbTab & "Length" & vbTab & "ds_int" & vbTab & "6" & vbTab & "Y")
            ' This sheet is a single FdHedge row with no Geometry value. Its form reads back as
            ' Point, styled Blue,4.
            AnswerPrompts(Sub() Assert.True(New JFLtoASCII().ConvertSPREADSHEETtoFormDefinition(sTXT, "")), "FdHedge")
            Assert.Equal("]", File.ReadAllLines(pelritoUtils.GetFormFilePath("FdHedge")).Last)
            Assert.Equal({"Length N 6 0", "Point", "Blue,4"}, ReadBack("FdHedge"))
        Finally
            RestoreRedirect(sSaved)
        End Try
    End Sub

    ''' <summary>
    ''' The line end goes between the records and after the last one too, so a file with CRLF or LF
    ''' endings differs in nothing else.
    ''' </summary>
    Private Shared Function WriteJFL(ByVal sFolder As String, ByVal records As IEnumerable(Of String), Optional ByVal sLineEnd As String = vbCrLf) As String
        Dim sJFL As String = Path.Combine(sFolder, "job.JFL")
        File.WriteAllText(sJFL, String.Join(sLineEnd, records) & sLineEnd)
        Return sJFL
    End Function

    ' The same forms whether the lines end in CRLF or LF.
    <Theory>
    <InlineData(vbCrLf)>
    <InlineData(vbLf)>
    Public Sub JflInMultiModeWritesAFormPerClass(ByVal sLineEnd As String)
        Dim records As New List(Of String)
        For i As Integer = 0 To 9
            ' Indexing the string "AB" with i Mod 2 alternates Kind between A and B over the ten
            ' FdPole records.
            records.Add("{_CLASS:""FdPole"",_FOID:""P" & i & """,_GEOM:""POINT (1 2)"",Kind:""" & "AB"(i Mod 2) & """,Height:""4.5"",projectcode:""J1""}")
        Next
        ' Putting FdRoad and FdLamp in the middle makes the classes interleave rather than arrive
        ' in blocks.
        records.Insert(3, "{_CLASS:""FdRoad"",_GEOM:""LINESTRING (1 2,3 4)"",Name:""R1""}")
        records.Insert(4, "{_CLASS:""FdLamp"",_GEOM:""POINT (1 2)"",Watts:""60""}")
        Dim sJFL As String = WriteJFL(NewFolder(), records, sLineEnd)
        DeleteForms("FdPole", "FdRoad", "FdLamp")
        Try
            ' In multi mode (True), the MULTIPLE.JSN target still leads to one form per class in
            ' the Forms folder.
            Assert.True(New JFLtoASCII().ConvertJFLtoFormDefinition(sJFL, pelritoUtils.GetMyDaldarixFormsFolder() & "\MULTIPLE.JSN", True))

            ' Kind has 2 distinct values over 10 records, so it becomes a List. Height becomes
            ' Text 32 even though its values are numbers. Fields starting with "_" and projectcode
            ' get no line, and POINT geometry gives Point.
            Assert.Equal({"{""FeatureShortName"":""F"",""FeatureType"":""Point"",""FeatureStyling"":""Blue,1"",""MapAnno"":""0""},",
                          "[",
                          "{FieldName:""Kind"",FieldType:""List"",ListEntries:""A,B""},",
                          "{FieldName:""Height""," & TextOf32,
                          "]"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdPole")))
            ' FdRoad's LINESTRING gives Linear.
            Assert.Equal({"{""FeatureShortName"":""F"",""FeatureType"":""Linear"",""FeatureStyling"":""Blue,1"",""MapAnno"":""0""},",
                          "[",
                          "{FieldName:""Name""," & TextOf32,
                          "]"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdRoad")))
            ' FdLamp has one record, so Watts stays text of length 32.
            Assert.Equal({"Watts C 32 0", "Point", "Blue,1"}, ReadBack("FdLamp"))
            Assert.Equal({"Kind C 254 0", "Height C 32 0", "Point", "Blue,1"}, ReadBack("FdPole"))
        Finally
            DeleteForms("FdPole", "FdRoad", "FdLamp")
        End Try
    End Sub

    <Fact>
    Public Sub JflInSingleModeUsesTheFirstRecordAndInExtendedModeTheFormsClass()
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = WriteJFL(sFolder, {
            "{_CLASS:""FdSign:1"",_GEOM:""POINT (1 2)"",Colour:""red""}",
            "{_CLASS:""FdLamp"",_GEOM:""POINT (1 2)"",Watts:""60""}",
            "{_CLASS:""FdKerb"",_GEOM:""POLYGON ((1 2,3 4,5 6,1 2))"",Stone:""granite""}"})

        ' In single mode the file holds only FdLamp's Watts field and "]", with no header line and
        ' no "[". Neither Colour nor Stone appears.
        Assert.True(New JFLtoASCII().ConvertJFLtoFormDefinition(sJFL, Path.Combine(sFolder, "one.JSN"), False))
        ' The fourth argument takes the class from the output file name, and the lower-case
        ' "fdkerb" still selects FdKerb. That form gets a header line, and POLYGON gives Area.
        Assert.True(New JFLtoASCII().ConvertJFLtoFormDefinition(sJFL, Path.Combine(sFolder, "fdkerb.JSN"), False, True))

        Assert.Equal({"{FieldName:""Watts""," & TextOf32, "]"}, File.ReadAllLines(Path.Combine(sFolder, "one.JSN")))
        Assert.Equal({"{""FeatureShortName"":""F"",""FeatureType"":""Area"",""FeatureStyling"":""Blue,1"",""MapAnno"":""0""},",
                      "[", "{FieldName:""Stone""," & TextOf32, "]"}, File.ReadAllLines(Path.Combine(sFolder, "fdkerb.JSN")))
    End Sub

    ' A field becomes a list with 2 to 19 distinct values over 10 or more records of the class,
    ' records with an empty value counting too.
    <Theory>
    <InlineData(10, 2, 0, "A0,A1")>
    <InlineData(9, 2, 0, "")>
    <InlineData(8, 2, 2, "A0,A1")>
    <InlineData(10, 1, 0, "")>
    <InlineData(20, 19, 0, "A0,A1,A2,A3,A4,A5,A6,A7,A8,A9,A10,A11,A12,A13,A14,A15,A16,A17,A18")>
    <InlineData(20, 20, 0, "")>
    Public Sub JflFieldBecomesAListOnlyWithinTheThresholds(ByVal iRecords As Integer, ByVal iDistinct As Integer, ByVal iEmpty As Integer, ByVal sList As String)
        Dim sFolder As String = NewFolder()
        ' The first iRecords records cycle Kind through A0 to A(iDistinct-1), and iEmpty records
        ' with an empty Kind follow. Example (8, 2, 2): 8 valued records plus 2 empty ones make
        ' 10, enough for the list A0,A1. With (9, 2, 0) there are only 9 records, so Kind stays
        ' text.
        Dim records = Enumerable.Range(0, iRecords + iEmpty).Select(Function(i) "{_CLASS:""FdPole"",Kind:""" & If(i < iRecords, "A" & (i Mod iDistinct), "") & """}")
        ' The FdOther record's value Z never shows in the list, so records of another class are
        ' not counted.
        Dim sJFL As String = WriteJFL(sFolder, records.Concat({"{_CLASS:""FdOther"",Kind:""Z""}"}))

        Assert.True(New JFLtoASCII().ConvertJFLtoFormDefinition(sJFL, Path.Combine(sFolder, "pole.JSN"), False))

        ' Only the first line of the file is compared: either the List line or the plain text
        ' line.
        Assert.Equal(If(sList = "", "{FieldName:""Kind""," & TextOf32, "{FieldName:""Kind"",FieldType:""List"",ListEntries:""" & sList & """},"),
                     File.ReadAllLines(Path.Combine(sFolder, "pole.JSN"))(0))
    End Sub

    <Fact>
    Public Sub AtpBecomesAFormThatReadsBack()
        ' "[FORM]" opens the section. Each field line is "[Fnnnn]name,type and length", optionally
        ' followed by "=" and a default or entries.
        Dim sATP As String = WriteInput(NewFolder(), "form.ATP", "[FORM]", "[F0001]Name,T20", "[F0002]Depth,N0802=*5", "[F0003]Kind,L20=A,B")
        Try
            Assert.True(New JFLtoASCII().ConvertATPtoFormDefinition(sATP, pelritoUtils.GetFormFilePath("FdAtp")))

            ' N0802 gives length 8 with 2 decimals. "=*5" gives Default 5 and Mandatory True, and
            ' L20=A,B gives a List. These lines use the keys "Fieldname" and "FieldDecimal", and
            ' the file has no header or brackets.
            Assert.Equal({"{Fieldname:""Name"",FieldType:""Text"",FieldLength:""20""},",
                          "{Fieldname:""Depth"",FieldType:""Numeric"",FieldLength:""8"",FieldDecimal:""2"",Default:""5"",Mandatory:""True""},",
                          "{Fieldname:""Kind"",FieldType:""List"",ListEntries:""A,B""},"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdAtp")))
            ' With no header line, the geometry type reads back empty and the style as Blue,3.
            Assert.Equal({"Name C 20 0", "Depth N 8 2", "Kind C 254 0", "", "Blue,3"}, ReadBack("FdAtp"))
        Finally
            DeleteForms("FdAtp")
        End Try
    End Sub

    ' ATP lines ("|" between them) and the form lines they give.
    <Theory>
    <InlineData("[F0001]Count,N05=7", "{Fieldname:""Count"",FieldType:""Numeric"",FieldLength:""5"",FieldDecimal:""0"",Default:""7""},")>
    <InlineData("[F0001]Code,T08=*abc", "{Fieldname:""Code"",FieldType:""Text"",FieldLength:""8"",Default:""abc"",Mandatory:""True""},")>
    <InlineData("[F0001]Kind,L20=!B,A,B", "{Fieldname:""Kind"",FieldType:""List"",ListEntries:""A,B"",Default:""!B""},")>
    <InlineData("[F0001]Kind,L20=!B", "{Fieldname:""Kind"",FieldType:""List"",ListEntries:""!B"",Default:""!B""},")>
    <InlineData("[F0001]Size,L10= ,S,M", "{Fieldname:""Size"",FieldType:""List"",ListEntries:""S,M""},")>
    <InlineData("[F0001]Lookup,T20=!ABC.AEF", "{Fieldname:""Lookup"",FieldType:""Text"",FieldLength:""20"",Default:""ABC.TXT""},")>
    <InlineData("[F0001]Photo,T20=!HOT|[F0002]Sketch,T20=!HOTBMP", "{Fieldname:""Photo"",FieldType:""Photo"",},|{Fieldname:""Sketch"",FieldType:""Sketch"",},")>
    <InlineData("[F0001]Road,L20=A,B|[F0002]Hidden,T10=!K|[F0003]Lane,L20={A:x,y}{B:z}", "{Fieldname:""Road"",FieldType:""List"",ListEntries:""A,B""},|{Fieldname:""Lane"",FieldType:""List"",NestedField:""Hidden"",A List:""x,y"",B List:""z"",ListEntries:""""},")>
    <InlineData("[F0001]NoDefinition|[F01]x,T5|[F0002]Name,T10", "{Fieldname:""Name"",FieldType:""Text"",FieldLength:""10""},")>
    Public Sub AtpDefinitionsGiveTheirFields(ByVal sLines As String, ByVal sExpected As String)
        Dim sFolder As String = NewFolder()
        ' Splitting on "|" gives one ATP line per field definition.
        Dim sATP As String = WriteInput(sFolder, "form.ATP", sLines.Split("|"c))

        Assert.True(New JFLtoASCII().ConvertATPtoFormDefinition(sATP, Path.Combine(sFolder, "form.JSN")))

        ' Cases above: "!B" first in the entries becomes the Default and leaves the entries unless
        ' it is the only one. A leading blank entry is dropped. "!ABC.AEF" gives Default
        ' "ABC.TXT", and "!HOT" and "!HOTBMP" give Photo and Sketch. The "!K" field Hidden writes
        ' no line but becomes the next list's NestedField, and its "{A:x,y}{B:z}" gives "A List"
        ' and "B List". A line with no comma, or with a short [F01] tag, is skipped.
        Assert.Equal(sExpected.Split("|"c), File.ReadAllLines(Path.Combine(sFolder, "form.JSN")))
    End Sub

    <Fact>
    Public Sub DbfFieldsBecomeAFormThatReadsBack()
        Dim sFolder As String = NewFolder()
        Dim names As String() = {"NAME", "DEPTH", "_FOID"}
        Dim lengths As Byte() = {20, 8, 30}
        Dim dbf As New List(Of Byte) From {3, 124, 1, 1, 0, 0, 0, 0}
        ' The header length is 32 bytes, plus 32 per field descriptor, plus 1 terminator: 32 + 96
        ' + 1 = 129.
        dbf.AddRange(BitConverter.GetBytes(CShort(32 + 32 * names.Length + 1)))
        ' The record length is 1 deletion-flag byte plus the field lengths: 1 + 20 + 8 + 30 = 59.
        ' No records are written.
        dbf.AddRange(BitConverter.GetBytes(CShort(1 + lengths.Sum(Function(b) CInt(b)))))
        ' Twenty zero bytes bring the header to its full 32 bytes.
        dbf.AddRange(New Byte(19) {})
        For i As Integer = 0 To names.Length - 1
            ' Each descriptor is 32 bytes: the ASCII name from offset 0 (zero-padded), the type
            ' letter at 11 and the length at 16.
            Dim field(31) As Byte
            Text.Encoding.ASCII.GetBytes(names(i)).CopyTo(field, 0)
            field(11) = If(names(i) = "DEPTH", AscW("N"c), AscW("C"c))
            field(16) = lengths(i)
            dbf.AddRange(field)
        Next
        ' 13 ends the descriptors and 26 ends the file.
        dbf.Add(13)
        dbf.Add(26)
        File.WriteAllBytes(Path.Combine(sFolder, "FdShape.DBF"), dbf.ToArray)
        Try
            ' Only the .SHP path is given, and the DBF beside it with the same base name is read.
            Assert.True(New JFLtoSHP().ConvertDBFtoFormDefinition(Path.Combine(sFolder, "FdShape.SHP"), pelritoUtils.GetFormFilePath("FdShape")))

            ' The _FOID column gets no field line. DEPTH, though typed N, comes out as Text of
            ' length 8, and the header has Point, Yellow,1 and an empty Preview and short name.
            Assert.Equal({"{FeatureType:""Point"",FeatureStyling:""Yellow,1"",Preview:"""",FeatureShortName:""""},",
                          "[",
                          "{FieldName:""NAME"",FieldType:""Text"",FieldLength:""20""},",
                          "{FieldName:""DEPTH"",FieldType:""Text"",FieldLength:""8""},",
                          "]"}, File.ReadAllLines(pelritoUtils.GetFormFilePath("FdShape")))
            Assert.Equal({"NAME C 20 0", "DEPTH C 8 0", "Point", "Yellow,1"}, ReadBack("FdShape"))
            ' A lower-case .dbf beside a lower-case .shp gives the same form.
            File.WriteAllBytes(Path.Combine(sFolder, "survey.dbf"), dbf.ToArray)
            Assert.True(New JFLtoSHP().ConvertDBFtoFormDefinition(Path.Combine(sFolder, "survey.shp"), Path.Combine(sFolder, "survey.JSN")))
            Assert.Equal(File.ReadAllLines(pelritoUtils.GetFormFilePath("FdShape")), File.ReadAllLines(Path.Combine(sFolder, "survey.JSN")))
        Finally
            DeleteForms("FdShape")
        End Try
    End Sub

End Class
