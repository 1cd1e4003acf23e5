' Converts field-definition sources (a quoted-header text list, a tab-separated spreadsheet, an
' ATP list and JFL feature lines) into form definition files, and renders JFL feature lines, one
' JSON object per line keyed by _CLASS and _GEOM, as HTML. The text and spreadsheet converters
' load the whole input and consume it from the front. They open one StreamWriter per class after a
' Yes/No prompt and close its "]" array when a block ends. ConvertJFLtoFormDefinition shares one
' StreamReader with IntelligentFieldExamination, which rewinds it; the caller then seeks back to a
' saved offset. The HTML routines either fill placeholders in a Station.html template or write one
' table per class.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Data.SQLite

Imports pelritoDesktopCoordSys.MapFile


Partial Public Class JFLtoASCII

    ''' <summary>
    ''' Lines starting with a double quote are class headers ("name","point|line|area"), the lines
    ''' after a header are its fields, and a blank line ends the block. Each pass handles the head
    ''' of TXTLines and then removes it. The function returns True whenever it finishes; I/O
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function ConvertTXTtoFormDefinition(ByVal sTXTFile As String, ByVal sForm As String) As Boolean
        Dim TXTLines As List(Of String) = File.ReadAllLines(sTXTFile, System.Text.Encoding.UTF7).ToList

        Dim swForm As StreamWriter = Nothing
        Dim bHeaderProcessed As Boolean

        Do
            ' FirstOrDefault gives Nothing only for an empty list, so an empty file leaves the
            ' loop before RemoveAt is reached.
            Dim rdLine As String = TXTLines.FirstOrDefault
            If rdLine Is Nothing Then Exit Do
            rdLine = rdLine.TrimEnd

            If rdLine.StartsWith("""") Then
                bHeaderProcessed = False

                Dim sGeomStyle As String = ""
                ' The class name loses its quotes, spaces become underscores and parentheses are
                ' dropped, e.g. "Street Light (New)" becomes "Street Light (New)" →
                ' "Street_Light_(New)" → "Street_Light_New".
                Dim sClass As String = pelritoUtils.getCSVField(0, rdLine, ",").Replace("""", "").Trim
                sClass = sClass.Replace(" ", "_")
                sClass = sClass.Replace("(", "").Replace(")", "")

                Dim sGeom As String = pelritoUtils.getCSVField(1, rdLine, ",").Replace("""", "").Trim
                ' Only the exact lowercase keywords are recognised. With any other geometry word
                ' bHeaderProcessed stays False and no writer is opened for this header.
                If sGeom = "point" Then
                    bHeaderProcessed = True
                    sGeom = "Point"
                    sGeomStyle = "Blue,4"
                End If
                If sGeom = "line" Then
                    bHeaderProcessed = True
                    sGeom = "Linear"
                    sGeomStyle = "Green,1"
                End If
                If sGeom = "area" Then
                    bHeaderProcessed = True
                    sGeom = "Area"
                    sGeomStyle = "Purple,1"
                End If
                If bHeaderProcessed Then
                    ' Answering No opens no writer, so the field lines of this block are not
                    ' written to a form of this class.
                    If MsgBox("Create '" & sClass & "' Form", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        swForm = New StreamWriter(pelritoUtils.GetFormFilePath(sClass))
                        ' FeatureShortName is the first character of the class, so the class name
                        ' must not be empty. For class "Pole" with "point" the header is
                        ' {FeatureType:"Point",FeatureStyling:"Blue,4",Preview:"_FOID",FeatureShortName:"P"},
                        Dim sHeader As String = "{FeatureType:""" & sGeom & """,FeatureStyling:""" & sGeomStyle & """,Preview:""_FOID"",FeatureShortName:""" & sClass.Substring(0, 1) & """},"
                        swForm.WriteLine(sHeader)
                        swForm.WriteLine("[")
                    End If
                End If
            ElseIf rdLine = "" Then
                ' A blank line closes the array and the writer. Resetting swForm to Nothing makes
                ' the field lines that follow be ignored until the next accepted header.
                bHeaderProcessed = False
                If Not swForm Is Nothing Then
                    swForm.WriteLine("]")
                    swForm.Close()
                    swForm = Nothing
                End If
            Else
                If Not swForm Is Nothing Then
                    ' Column 0 holds the field name and column 1 the type keyword, which picks the
                    ' DDF builder. An unmatched type leaves sFieldDefn empty, and "{}," is
                    ' written.
                    Dim FieldName As String = pelritoUtils.getCSVField(0, rdLine, ",").Replace("""", "").Trim
                    Dim FieldType As String = pelritoUtils.getCSVField(1, rdLine, ",").Trim
                    Dim sFieldDefn As String = ""
                    If FieldType = "text" Then sFieldDefn = DDFTextField(rdLine, FieldName)
                    If FieldType = "numeric" Then sFieldDefn = DDFNumericField(rdLine, FieldName)
                    If FieldType = "date" Then sFieldDefn = DDFDateField(rdLine, FieldName)
                    If FieldType = "caption" Then sFieldDefn = DDFSectionField(rdLine, FieldName)
                    ' The list builder receives TXTLines itself, the same list this loop consumes,
                    ' not a copy.
                    If FieldType = "menu" Then sFieldDefn = DDFListField(rdLine, FieldName, TXTLines)
                    If FieldType = "filename" Then sFieldDefn = DDFPhotoField(rdLine, FieldName)

                    ' Trim(","c) strips any leading or trailing comma from the builder's text, so
                    ' none ends up directly before the closing brace.
                    swForm.WriteLine("{" & sFieldDefn.Trim(","c) & "},")
                End If
            End If

            ' RemoveAt happens after the line is handled, and the loop condition then checks for
            ' remaining lines.
            TXTLines.RemoveAt(0)
        Loop While TXTLines.Count > 0

        ' This closes the last array when the input ends without a trailing blank line.
        If Not swForm Is Nothing Then
            swForm.WriteLine("]")
            swForm.Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' The input is tab-separated: column 0 is the class, 1 the field name, 2 the ds_ type, 3 the
    ''' length, 4 the create flag, 6 a default, 7 the geometry and 8 the list entries. Rows are
    ''' grouped by class, and a change of class value closes the current form. Rows starting with
    ''' "Feature Name" are skipped as the header.
    ''' </summary>
    Public Function ConvertSPREADSHEETtoFormDefinition(ByVal sTXTFile As String, ByVal sForm As String) As Boolean
        Dim TXTLines As List(Of String) = File.ReadAllLines(sTXTFile, System.Text.Encoding.UTF7).ToList
        Dim swForm As StreamWriter = Nothing
        Dim sClass As String = ""
        Dim iFieldCount As Integer = 0

        Do While TXTLines.Count > 0
            Dim rdLine As String = TXTLines(0).TrimEnd
            TXTLines.RemoveAt(0)
            If rdLine.StartsWith("Feature Name") Then

            Else
                ' A row starting with a comma is treated as empty, so its class reads as "". That
                ' closes any open form, and no field is written for the row.
                If rdLine.StartsWith(",") Then rdLine = ""
                Dim sNewClass As String = pelritoUtils.getCSVField(0, rdLine, vbTab).Trim
                If sNewClass <> sClass Then
                    If sClass <> "" And Not swForm Is Nothing Then
                        swForm.WriteLine("]")
                        swForm.Close()
                        swForm = Nothing
                        ' A form whose rows were all unflagged has only its header and brackets,
                        ' so its file is deleted.
                        If iFieldCount = 0 Then
                            pelritoUtils.DeleteFile(pelritoUtils.GetFormFilePath(sClass))
                        End If
                        sClass = ""
                    End If
                    If sNewClass <> "" Then
                        If MsgBox("Create '" & sNewClass & "' Form", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Dim sStyle As String = ""
                            ' The geometry column is lowercased. Empty or "point" gives Point,
                            ' "line" or "linear" gives Linear and "area" gives Area. Any other
                            ' value is kept as its lowercase text with an empty style.
                            Dim sGeomType As String = pelritoUtils.getCSVField(7, rdLine, vbTab).Trim.ToLower
                            If sGeomType = "point" Or sGeomType = "" Then
                                sGeomType = "Point"
                                sStyle = "Blue,4"
                            End If
                            If sGeomType = "line" Then
                                sGeomType = "Linear"
                                sStyle = "Green,1"
                            End If
                            If sGeomType = "linear" Or sGeomType = "line" Then
                                sGeomType = "Linear"
                                sStyle = "Green,1"
                            End If
                            If sGeomType = "area" Then
                                sGeomType = "Area"
                                sStyle = "Purple,1"
                            End If
                            swForm = New StreamWriter(pelritoUtils.GetFormFilePath(sNewClass))
                            Dim sHeader As String = "{FeatureType:""" & sGeomType & """,FeatureStyling:""" & sStyle & """,Preview:""_FOID"",FeatureShortName:""" & sNewClass.Substring(0, 1) & """},"
                            swForm.WriteLine(sHeader)
                            swForm.WriteLine("[")

                            ' sClass is set only when the user accepts. It is what gates field
                            ' writing below and names the file deleted later.
                            sClass = sNewClass
                        End If
                        ' The count restarts for each new class value, whether or not a form was
                        ' opened.
                        iFieldCount = 0
                    End If
                End If
                If sClass <> "" Then
                    Dim sFieldName As String = pelritoUtils.getCSVField(1, rdLine, vbTab).Replace("""", "").Trim
                    Dim sFieldType As String = pelritoUtils.getCSVField(2, rdLine, vbTab).Trim
                    Dim sFieldLength As String = pelritoUtils.getCSVField(3, rdLine, vbTab).Trim
                    ' "3" is the decimals used when the type is not an integer type.
                    Dim sFieldDecimal As String = "3"
                    Dim sCreate As String = pelritoUtils.getCSVField(4, rdLine, vbTab).Trim
                    Dim sDefault As String = pelritoUtils.getCSVField(6, rdLine, vbTab).Trim
                    Dim sEntries As String = pelritoUtils.getCSVField(8, rdLine, vbTab).Replace("""", "").Trim
                    Dim sDesc As String = sFieldName
                    Dim sSetDefault As String = ""
                    ' Only rows whose create column is exactly "Y" are counted and written. For
                    ' example, ds_uint becomes Numeric with 0 decimals, ds_bool becomes a Yes,No
                    ' list, and an unknown type becomes Text.
                    If sCreate = "Y" Then
                        iFieldCount = iFieldCount + 1

                        If sFieldType = "ds_uint" Then
                            sFieldType = "Numeric"
                            sFieldDecimal = "0"
                        ElseIf sFieldType = "ds_int" Then
                            sFieldType = "Numeric"
                            sFieldDecimal = "0"
                        ElseIf sFieldType = "ds_float" Then
                            sFieldType = "Numeric"
                            sFieldDecimal = "3"
                        ElseIf sFieldType = "ds_date" Then
                            sFieldType = "Date/Time"
                            sSetDefault = "!D"
                        ElseIf sFieldType = "ds_bool" Then
                            sFieldType = "List"
                            sEntries = "Yes,No"
                        Else
                            sFieldType = "Text"
                        End If

                        ' Any non-empty entries column overrides the mapped type. A ds_int row
                        ' with entries "A,B" becomes a List with entries A,B.
                        If sEntries <> "" Then sFieldType = "List"

                        If sFieldType <> "" Then
                            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
                            sFieldDefn = sFieldDefn & "FieldDesc:""" & sDesc & ""","

                            If sFieldType = "Text" Then
                                sFieldDefn = sFieldDefn & "FieldType:""" & "Text" & ""","
                                sFieldDefn = sFieldDefn & "FieldLength:""" & sFieldLength & ""","
                            End If
                            If sFieldType = "List" Then
                                sFieldDefn = sFieldDefn & "FieldType:""" & "List" & ""","
                                sFieldDefn = sFieldDefn & "ListEntries:""" & sEntries & ""","
                            End If
                            If sFieldType = "Date/Time" Then
                                sFieldDefn = sFieldDefn & "FieldType:""" & "Date/Time" & ""","
                            End If
                            If sFieldType = "Numeric" Then
                                sFieldDefn = sFieldDefn & "FieldType:""" & "Numeric" & ""","
                                sFieldDefn = sFieldDefn & "FieldLength:""" & sFieldLength & ""","
                                sFieldDefn = sFieldDefn & "FieldDecimals:""" & sFieldDecimal & ""","
                            End If
                            If sSetDefault <> "" Then
                                sFieldDefn = sFieldDefn & "FieldDefault:""" & sSetDefault & ""","
                            End If

                            ' The definition is built as key:"value", pairs and its trailing comma
                            ' is trimmed, e.g.
                            ' {FieldName:"Depth",FieldDesc:"Depth",FieldType:"Numeric",FieldLength:"8",FieldDecimals:"0"}
                            swForm.WriteLine("{" & sFieldDefn.Trim(","c) & "}")
                        End If
                    End If
                End If
            End If
        Loop
        ' At end of input the last open form is closed, and it is deleted if no flagged rows were
        ' written to it.
        If Not swForm Is Nothing Then
            swForm.WriteLine("]")
            swForm.Close()
            If iFieldCount = 0 Then
                pelritoUtils.DeleteFile(pelritoUtils.GetFormFilePath(sClass))
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rewinds the shared reader and scans every line whose _CLASS equals sClass, collecting up to
    ''' 20 distinct non-empty values of sField. The ByRef outputs change only when 2 to 19 distinct
    ''' values were seen over at least 10 class lines; otherwise the caller's defaults stay. For
    ''' example, 12 lines with values A, B and A turn the field into a List "A,B".
    ''' </summary>
    Private Sub IntelligentFieldExamination(ByVal sr As StreamReader,
                                            ByVal sClass As String,
                                            ByVal sField As String,
                                            ByRef sFieldType As String,
                                            ByRef sFieldList As String)
        Dim fieldVals As List(Of String) = New List(Of String)
        Dim OneNo As Boolean = True

        ' DiscardBufferedData is needed after the Seek, because StreamReader would otherwise keep
        ' returning text it buffered from the old position. The scan leaves the reader at end of
        ' file, so the caller has to reposition it.
        sr.BaseStream.Seek(0, SeekOrigin.Begin)
        sr.DiscardBufferedData()
        Dim rdLine As String
        Dim iLineCount As Integer
        Do
            rdLine = sr.ReadLine()
            If rdLine Is Nothing Then Exit Do
            Dim sNewClass As String = pelritoUtils.ExtractJSONfield("_CLASS", rdLine)
            If sNewClass = sClass Then
                Dim sFieldValue As String = pelritoUtils.ExtractJSONfield(sField, rdLine)
                If sFieldValue <> "" Then
                    If Not fieldVals.Contains(sFieldValue) Then
                        If fieldVals.Count < 20 Then
                            fieldVals.Add(sFieldValue)
                        End If
                    End If
                    If pelritoUtils.getCharCount(sFieldValue, "/") <> 2 Then OneNo = False
                End If
                ' Every line of the class counts here, including lines where the field is empty.
                iLineCount += 1
            End If
        Loop
        If fieldVals.Count <= 1 Then Exit Sub
        ' Add stops at 20, so the count reaches 20 only when there are 20 or more distinct values.
        ' Such high-variety fields stay Text.
        If fieldVals.Count >= 20 Then Exit Sub
        If iLineCount < 10 Then
            Exit Sub
        End If

        sFieldType = "List"
        sFieldList = ""
        For Each field As String In fieldVals
            sFieldList = sFieldList & field & ","
        Next
        ' Removes the trailing comma left by the join loop.
        sFieldList = sFieldList.Trim(","c)
    End Sub

    ''' <summary>
    ''' The first JSON line with a usable class supplies the field names. In single mode that one
    ''' form is written to sForm and the loop stops. With bMulti the form path swaps "\MULTIPLE."
    ''' for "\&lt;class&gt;." and is skipped when that file already exists, so each class gets a
    ''' form from its first line. With bExtended but no bMulti, only lines whose class equals
    ''' sForm's file name (ignoring case) count.
    ''' </summary>
    Public Function ConvertJFLtoFormDefinition(ByVal sJFLFile As String,
                                               ByVal sForm As String,
                                               ByVal bMulti As Boolean,
                                               Optional ByVal bExtended As Boolean = False) As Boolean
        Dim rdLine As String
        Dim sNextLine As String = ""
        Dim sr As StreamReader = New StreamReader(sJFLFile)
        Dim iRdLength As Long = 0
        ' The line-end width is chosen once for the whole file by checking whether it contains any
        ' CRLF.
        Dim iEOL As Integer = If(File.ReadAllText(sJFLFile).Contains(vbCrLf), 2, 1)
        Do
            rdLine = sr.ReadLine()
            If rdLine Is Nothing Then Exit Do

            ' Tracks the byte offset of the next line so the reader can come back here after each
            ' field scan. The line end counts 2 bytes if the file has CRLF ends, else 1; the offset
            ' is right only for one byte per character. E.g. CRLF lines of 10 and 20 characters
            ' leave it at 34.
            iRdLength += rdLine.Length + iEOL

            Dim NewClass As String = pelritoUtils.ExtractJSONfield("_CLASS", rdLine)

            If bExtended And Not bMulti Then
                Dim sClassName As String = Path.GetFileNameWithoutExtension(sForm)
                If NewClass.ToUpper <> sClassName.ToUpper Then
                    NewClass = ""
                End If
            End If

            ' Classes containing a colon are treated as absent.
            If NewClass.Contains(":") Then NewClass = ""

            If NewClass <> "" Then

                sNextLine = rdLine
                Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", rdLine)

                Dim sMyForm As String = sForm
                If bMulti Then
                    ' For example, a form path ending in "\MULTIPLE.frm" with class Pole gives
                    ' "\Pole.frm".
                    sMyForm = sForm.Replace("\MULTIPLE.", "\" & NewClass & ".")
                    If File.Exists(sMyForm) Then sMyForm = ""
                End If

                If sMyForm <> "" Then
                    Dim sw As StreamWriter = New StreamWriter(sMyForm)
                    Dim JsonFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sNextLine)

                    ' The header object and the opening "[" are written only in multi or extended
                    ' mode.
                    If bMulti Or bExtended Then
                        Dim sGeomType As String = "Point"
                        ' The WKT prefix of _GEOM picks the feature type, and anything other than
                        ' LINESTRING or POLYGON is treated as Point.
                        If sGeom.StartsWith("LINESTRING") Then sGeomType = "Linear"
                        If sGeom.StartsWith("POLYGON") Then sGeomType = "Area"

                        ' Unlike the text and spreadsheet converters, this header quotes its keys.
                        Dim sHeader As String = "{""FeatureShortName"":""" & NewClass.Substring(0, 1) & """,""FeatureType"":""" & sGeomType & """,""FeatureStyling"":""Blue,1"",""MapAnno"":""0""},"

                        sw.Write(sHeader & Environment.NewLine & "[" & Environment.NewLine)
                    End If

                    For Each sJsonField As String In JsonFields
                        ' Fields are skipped by prefix, so underscore system fields are excluded,
                        ' and so are names such as "projectcode" or "companyname" that merely
                        ' begin with a listed word.
                        If sJsonField.StartsWith("_") Then
                        ElseIf sJsonField.StartsWith("llgeom") Then
                        ElseIf sJsonField.StartsWith("featclass") Then
                        ElseIf sJsonField.StartsWith("company") Then
                        ElseIf sJsonField.StartsWith("fielduser") Then
                        ElseIf sJsonField.StartsWith("project") Then
                        ElseIf sJsonField.StartsWith("jobname") Then
                        ElseIf sJsonField.StartsWith("EDITTED") Then
                        Else
                            Dim sFieldType As String = "Text"
                            Dim sFieldList As String = ""
                            Dim sDef As String = ""
                            ' Each field triggers a full rescan of the file, so the cost grows
                            ' with the number of fields times the number of lines.
                            IntelligentFieldExamination(sr, NewClass, sJsonField, sFieldType, sFieldList)

                            ' The offset restores the reader to just after the current line, so
                            ' the outer loop resumes where it was.
                            sr.BaseStream.Seek(iRdLength, SeekOrigin.Begin)

                            If sFieldType = "Text" Then
                                sDef = "{FieldName:""" & sJsonField & """,FieldType:""Text"",FieldLength:""32""},"
                            ElseIf sFieldType = "List" Then
                                sDef = "{FieldName:""" & sJsonField & """,FieldType:""List"",ListEntries:""" & sFieldList & """},"
                            End If
                            sw.WriteLine(sDef)
                        End If
                    Next

                    sw.WriteLine("]")
                    sw.Close()

                    ' Single mode ends after the first form is written, and any later classes are
                    ' ignored.
                    If Not bMulti Then Exit Do

                End If
            End If

        Loop

        sr.Close()

        Return True
    End Function

    ''' <summary>
    ''' Splits the text on "}", reads each piece as value:list, strips "{" and commas from the
    ''' value, and joins the results. For example, "{A:x}{B:y}" gives A List:"x",B List:"y". The
    ''' empty piece after the last brace has no value and is skipped.
    ''' </summary>
    Private Function ProcessNesting(ByVal sList As String) As String

        Dim Options As String() = sList.Split("}"c)

        Dim PrefixByList As String = ""

        For Each opt As String In Options
            Dim OptValue As String = pelritoUtils.getCSVField(0, opt, ":")
            Dim OptList As String = pelritoUtils.getCSVField(1, opt, ":")
            If OptValue <> "" Then
                OptValue = OptValue.Replace("{", "").Replace(",", "")

                PrefixByList = PrefixByList & OptValue & " List:""" & OptList & ""","
            End If
        Next
        ' Removes the trailing comma added after the last pair.
        If PrefixByList <> "" Then PrefixByList = PrefixByList.Substring(0, PrefixByList.Length - 1)

        Return PrefixByList
    End Function

    ''' <summary>
    ''' Handles only lines starting with "[" and longer than 10 characters, and drops their first 7
    ''' characters. The rest reads name,defn=check. In defn, character 0 is the type, characters 1–2
    ''' the length and characters 3–4 the decimals. Each accepted field is written as one JSON
    ''' object followed by a comma, with no enclosing brackets. A field with check "!K" is skipped.
    ''' </summary>
    Public Function ConvertATPtoFormDefinition(ByVal sATPFile As String, ByVal sForm As String) As Boolean
        Dim sr As StreamReader = New StreamReader(sATPFile)
        Dim sw As StreamWriter = New StreamWriter(sForm)
        Dim sPreviousField As String = ""
        Do
            Dim sNextLine As String = sr.ReadLine()
            If sNextLine Is Nothing Then Exit Do

            If sNextLine.StartsWith("[") And sNextLine.Length > 10 Then
                Dim bSkipField As Boolean = False
                sNextLine = sNextLine.Substring(7)

                Dim sFieldName As String = pelritoUtils.getCSVField(0, sNextLine, ",").Trim
                Dim sFieldDefn As String = pelritoUtils.getCSVField(1, sNextLine, ",")

                If sFieldDefn = "" Then
                    bSkipField = True
                Else
                    Dim sFieldType As String = sFieldDefn.Substring(0, 1)
                    Dim iFieldLength As Integer = pelritoUtils.ToInt(sFieldDefn.Substring(1, 2))
                    Dim iFieldDecimals As Integer = 0
                    ' Because defn is the text after the first comma, it can include "=check". For
                    ' "Depth,N0802=*5", defn is "N0802=*5", giving type N, length 8 and decimals
                    ' 2.
                    If sFieldDefn.Length >= 6 Then
                        iFieldDecimals = pelritoUtils.ToInt(sFieldDefn.Substring(3, 2))
                    End If
                    Dim schkEq As String = pelritoUtils.getCSVField(1, sNextLine, "=")
                    If schkEq = "!K" Then
                        bSkipField = True
                    End If
                    If Not bSkipField Then
                        Dim bFieldMandatory As Boolean = False
                        ' A leading "*" marks the field as mandatory and is removed. In the
                        ' "Depth" example the check "*5" becomes a mandatory Numeric field with
                        ' Default "5".
                        If schkEq.StartsWith("*") Then
                            bFieldMandatory = True
                            schkEq = schkEq.Substring(1)
                        End If

                        Dim sJS As String = "{" & ExportHelper.mkJSONpair("Fieldname", sFieldName) & ","
                        Dim sDefault As String = ""
                        Dim sNextSection As String = ""
                        Dim sNextList As String = ""
                        Select Case sFieldDefn.Substring(0, 1)
                            Case "L" 'lookup list
                                ' A leading "!token," supplies the default and the rest becomes
                                ' the entries. For example, "!Red,Red,Blue" gives Default "!Red"
                                ' and ListEntries "Red,Blue".
                                If schkEq.StartsWith("!") Then
                                    sDefault = pelritoUtils.getCSVField(0, schkEq, ",")
                                    Dim idx As Integer = schkEq.IndexOf(",")
                                    If idx > 0 Then
                                        schkEq = schkEq.Substring(idx + 1)
                                    End If
                                End If
                                If schkEq.StartsWith(" ,") Then
                                    schkEq = schkEq.Substring(2)
                                End If
                                ' A "{" check means the lists depend on the value of the field
                                ' read before this one. NestedField names that field,
                                ' ProcessNesting adds one list per value, and ListEntries is left
                                ' empty.
                                If schkEq.StartsWith("{") Then
                                    sNextSection = sPreviousField
                                    sNextList = ProcessNesting(schkEq)
                                    schkEq = ""
                                End If

                                'JSON key entries JSON
                                sJS = sJS & ExportHelper.mkJSONpair("FieldType", "List") & ","
                                If sNextSection <> "" Then
                                    sJS = sJS & ExportHelper.mkJSONpair("NestedField", sNextSection) & ","
                                    sJS = sJS & sNextList & ","
                                End If
                                sJS = sJS & ExportHelper.mkJSONpair("ListEntries", schkEq)

                            Case "N" 'numeric
                                sJS = sJS & ExportHelper.mkJSONpair("FieldType", "Numeric") & ","
                                sJS = sJS & ExportHelper.mkJSONpair("FieldLength", iFieldLength.ToString) & ","
                                sJS = sJS & ExportHelper.mkJSONpair("FieldDecimal", iFieldDecimals.ToString)

                                sDefault = schkEq

                            Case Else  'text
                                ' "!HOT" and "!HOTBMP" produce Photo and Sketch types with no
                                ' length, and the check is cleared so no default is added. Any
                                ' other text check becomes the default.
                                If schkEq = "!HOT" Then
                                    sJS = sJS & ExportHelper.mkJSONpair("FieldType", "Photo") & ","
                                    schkEq = ""
                                ElseIf schkEq = "!HOTBMP" Then
                                    sJS = sJS & ExportHelper.mkJSONpair("FieldType", "Sketch") & ","
                                    schkEq = ""
                                Else
                                    sJS = sJS & ExportHelper.mkJSONpair("FieldType", "Text") & ","
                                    sJS = sJS & ExportHelper.mkJSONpair("FieldLength", iFieldLength.ToString)
                                End If
                                sDefault = schkEq

                        End Select
                        If sDefault <> "" Then
                            ' A default that names an .AEF file is changed to the same base name
                            ' with .TXT: "!ROADS.AEF" becomes "ROADS.TXT".
                            If sDefault.ToUpper.Contains(".AEF") Then
                                sDefault = pelritoUtils.getCSVField(0, sDefault.Replace("!", ""), ".") & ".TXT"
                            End If
                            sJS = sJS & "," & ExportHelper.mkJSONpair("Default", sDefault)
                        End If
                        If bFieldMandatory Then
                            sJS = sJS & "," & ExportHelper.mkJSONpair("Mandatory", "True")
                        End If
                        sJS = sJS & "},"
                        sw.WriteLine(sJS)
                    End If
                    ' This is recorded for every field that has a definition, including those
                    ' skipped by "!K", so a nested list refers to the line just before it.
                    sPreviousField = sFieldName
                End If
            End If
        Loop

        sw.Close()
        sr.Close()

        Return True
    End Function

    ''' <summary>
    ''' Fills the Station.html template, replacing each {field} placeholder with the HTML-encoded
    ''' value. Replace consumes every copy of a placeholder, so the first line that carries a field
    ''' fills it. Lines of class "Pole" target numbered placeholders {field_n}, with n counting
    ''' poles from 1, and the result is written beside the input with an .HTML extension.
    ''' </summary>
    Public Function ConvertJFLtoHTML(ByVal sJFL As String, ByRef sErrorMsg As String) As Boolean
        Dim iStage As Integer = 0

        Dim sr As StreamReader = Nothing
        Dim JFLLine As String
        ' The template is read before the Try, so a failure here reaches the caller instead of
        ' returning False.
        Dim sHTML As String = File.ReadAllText(pelritoUtils.GetMyDaldarixFolder() & "\Resources\Station.html")
        Dim sOutput As String = Path.ChangeExtension(sJFL, ".HTML")
        Dim AllFields As List(Of String) = Nothing
        Dim iPoleNo As Integer = 0
        Try
            iStage = 1
            sr = New StreamReader(sJFL)
            Do
                JFLLine = sr.ReadLine
                If JFLLine Is Nothing Then Exit Do
                Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", JFLLine)
                If sClass <> "" Then
                    AllFields = pelritoUtils.ExtractJSONFieldNames(JFLLine)
                    If sClass = "Pole" Then iPoleNo += 1

                    For Each stdField As String In AllFields
                        Dim sFieldRep As String = "{" & stdField & "}"
                        If sClass = "Pole" Then sFieldRep = "{" & stdField & "_" & iPoleNo & "}"
                        Dim sValue As String = pelritoUtils.ExtractJSONfield(stdField, JFLLine)
                        sHTML = sHTML.Replace(sFieldRep, WebUtility.HtmlEncode(sValue))
                    Next
                End If
            Loop
            sr.Close()
            ' The placeholders for unused pole numbers up to 9 are blanked, using the field names
            ' of the last line that had a class. With 3 poles, {field_4} to {field_9} are cleared.
            If iPoleNo > 0 And Not AllFields Is Nothing Then
                While iPoleNo < 9
                    iPoleNo += 1
                    For Each stdField As String In AllFields
                        Dim sFieldRep As String = "{" & stdField & "_" & iPoleNo & "}"
                        sHTML = sHTML.Replace(sFieldRep, "")
                    Next
                End While
            End If

            File.WriteAllText(sOutput, sHTML)
            Return True
        Catch ex As Exception
            ' iStage is already 1 before anything inside the Try runs, so every caught exception
            ' reports the locked-input message.
            If iStage = 1 Then
                sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes only the opening tags and style; the caller must write &lt;/body&gt;&lt;/html&gt;.
    ''' </summary>
    Private Sub WriteHTMLPageHeader(ByVal sw As StreamWriter)
        sw.WriteLine("<html>")
        sw.WriteLine("<head>")
        sw.WriteLine("<style>")
        sw.WriteLine("table, th, td {")
        sw.WriteLine("  border: 1px solid black;")
        sw.WriteLine("  border-collapse: collapse;")
        sw.WriteLine("}")
        sw.WriteLine("th, td {")
        sw.WriteLine("  padding-left: 15px;")
        sw.WriteLine("  padding-right: 15px;")
        sw.WriteLine("}")
        sw.WriteLine("</style>")
        sw.WriteLine("</head>")
        sw.WriteLine("<body>")
    End Sub

    Private Sub WriteHTMLTableHeader(ByVal sw As StreamWriter,
                                       ByVal sClass As String,
                                       ByVal sJSN As String)
        sw.WriteLine("<table>")
        sw.WriteLine("<thead><tr>")
        ' The columns are _CLASS, _FOID and _GEOM, followed by the remaining names in JSON order,
        ' with _STYLE left out. WriteHTMLTableRow uses the same ordering, so cells line up with
        ' these headings.
        Dim StandardFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSN)
        StandardFields.Remove("_CLASS")
        StandardFields.Remove("_GEOM")
        StandardFields.Remove("_FOID")
        ' Remove followed by Insert puts the three system columns first, even when the line lacks
        ' them.
        StandardFields.Insert(0, "_CLASS")
        StandardFields.Insert(1, "_FOID")
        StandardFields.Insert(2, "_GEOM")
        For Each stdField As String In StandardFields
            If stdField = "_STYLE" Then
            Else
                sw.WriteLine("<th>" & WebUtility.HtmlEncode(stdField) & "</th>")
            End If
        Next
        sw.WriteLine("</tr></thead>")
        sw.WriteLine("<tbody>")
    End Sub

    Private Sub WriteHTMLTableRow(ByVal sw As StreamWriter,
                                    ByVal sClass As String,
                                    ByVal sJSN As String)
        sw.WriteLine("<tr>")
        Dim StandardFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSN)
        StandardFields.Remove("_CLASS")
        StandardFields.Remove("_GEOM")
        StandardFields.Remove("_FOID")
        StandardFields.Insert(0, "_CLASS")
        StandardFields.Insert(1, "_FOID")
        StandardFields.Insert(2, "_GEOM")
        For Each stdField As String In StandardFields
            If stdField = "_STYLE" Then
            Else
                Dim sValue As String = pelritoUtils.ExtractJSONfield(stdField, sJSN)
                ' Lines and areas are shown as LINE or AREA with the central easting and northing
                ' from CalulateGeometryField. Points show their coordinate text with "POINT"
                ' removed, and a remainder of exactly "(0 0)" is blanked.
                If stdField = "_GEOM" Then
                    If sValue.StartsWith("LINESTRING") Then
                        Dim sGeomVal As String = "LINE (" & pelritoMaths.CalulateGeometryField("CentralEasting", sValue, "") & "," & pelritoMaths.CalulateGeometryField("CentralNorthing", sValue, "") & ")"
                        sValue = sGeomVal
                    ElseIf sValue.StartsWith("POLYGON") Then
                        Dim sGeomVal As String = "AREA (" & pelritoMaths.CalulateGeometryField("CentralEasting", sValue, "") & "," & pelritoMaths.CalulateGeometryField("CentralNorthing", sValue, "") & ")"
                        sValue = sGeomVal
                    ElseIf sValue.StartsWith("POINT") Then
                        Dim sGeomVal As String = sValue.Replace("POINT", "")
                        If sGeomVal = "(0 0)" Then
                            sGeomVal = ""
                        End If
                        sValue = sGeomVal
                    End If
                End If
                sw.WriteLine("<td>" & WebUtility.HtmlEncode(sValue) & "</td>")
            End If
        Next
        sw.WriteLine("</tr>")
    End Sub

    ''' <summary>
    ''' sHTML is the path of the output file. One table is written per class from ExtractClassList,
    ''' and every class rescans all lines. The header comes from the first line of that class, so
    ''' its field set decides the columns.
    ''' </summary>
    Public Function ConvertJFLtoHTMLTable(ByVal sJFL As String,
                                          ByRef sHTML As String) As Boolean
        Dim JfLines As String()
        Dim sw As StreamWriter = Nothing
        Try
            sw = New StreamWriter(sHTML)

            Dim TableStart As Boolean = False
            WriteHTMLPageHeader(sw)
            Dim MyClassList As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)
            JfLines = File.ReadAllLines(sJFL)
            For Each stdClass As ExportHelper.ClassSummaryType In MyClassList
                Dim iPointNo As Integer = 0
                For Each jfl As String In JfLines
                    Dim JFLClass As String = pelritoUtils.ExtractJSONfield("_CLASS", jfl)
                    If JFLClass = stdClass.sClass Then
                        If iPointNo = 0 Then
                            WriteHTMLTableHeader(sw, JFLClass, jfl)
                        End If
                        WriteHTMLTableRow(sw, JFLClass, jfl)
                        iPointNo += 1
                    End If
                Next
                sw.WriteLine("</tbody>")
                sw.WriteLine("</table>")
            Next

            sw.WriteLine("</body>")
            sw.WriteLine("</html>")
            sw.Close()
        Catch ex As Exception
            ' The error text goes to the console, the writer is closed and False is returned.
            Console.WriteLine(ex.Message)
            If Not sw Is Nothing Then sw.Close()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Expects text shaped DD?MM?YYYY, with any separators at positions 2 and 5, and returns
    ''' YYYYMMDD. Text shorter than 10 characters gives "", and characters after the tenth are
    ''' ignored.
    ''' </summary>
    Private Function ConverttoYYYYMMDD(ByVal sFieldVal As String) As String
        If sFieldVal.Length < 10 Then Return ""
        Dim sNewDate As String = sFieldVal.Substring(6, 4) & sFieldVal.Substring(3, 2) & sFieldVal.Substring(0, 2)
        Return sNewDate
    End Function

    ''' <summary>
    ''' Builds one delimited record with a value for each ATP field, in myATP order and separated by
    ''' _sDelimiter. Fields absent from the JSON line give whatever ExtractJSONfield returns for
    ''' them.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoMID(ByVal sJSON As String, ByVal myATP As List(Of ExportHelper.FieldDefEntry)) As String
        Dim sJsonFields As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
        Dim sMID As String = ""

        For Each sFieldDef As ExportHelper.FieldDefEntry In myATP
            Dim sFieldVal As String = pelritoUtils.ExtractJSONfield(sFieldDef.sFieldName, sJSON)

            ' IndexOf > 0 means a value that starts with ".JPG" is not expanded.
            If sFieldVal.ToUpper.IndexOf(".JPG") > 0 Then
                sFieldVal = _myExportHelper.ExpandPathToJPG(sFieldVal)
            End If
            If sFieldDef.sFieldType = "D" Then
                sFieldVal = ConverttoYYYYMMDD(sFieldVal)
            End If

            ' Any field whose name contains Easting or Northing is computed from the line's _GEOM,
            ' with the stored value passed in as well.
            If sFieldDef.sFieldName.Contains("Easting") Or sFieldDef.sFieldName.Contains("Northing") Then
                sFieldVal = pelritoMaths.CalulateGeometryField(sFieldDef.sFieldName, pelritoUtils.ExtractJSONfield("_GEOM", sJSON), sFieldVal)
            End If

            ' A value containing the delimiter is wrapped in double quotes so it stays one column.
            If sFieldVal.Contains(_sDelimiter) Then
                sFieldVal = Chr(34) & sFieldVal & Chr(34)
            End If

            sMID = sMID & sFieldVal & _sDelimiter
        Next
        If sMID.Length > 0 Then
            ' Removes the last character, which is the trailing delimiter when _sDelimiter is one
            ' character long.
            sMID = sMID.Substring(0, sMID.Length - 1)
        End If
        Return sMID
    End Function

    ''' <summary>
    ''' Looks for Templates\MidMif\&lt;class&gt;.MIF and, after the first "Data", takes the rest of
    ''' the line starting at the first "Symbol". If there is no Symbol, it takes the line starting
    ''' at the first "Pen". Without a template clause it returns fixed defaults chosen by the WKT
    ''' prefix: a Symbol clause, a Pen clause for LINESTRING, or a Pen and Brush pair on two lines
    ''' for POLYGON.
    ''' </summary>
    Private Function getMIDMIFStyle(ByVal sClass As String, ByVal sGEOM As String) As Object
        Dim sStyle As String = ""

        Dim sTemplateMIF As String = pelritoUtils.GetMyDaldarixFormsFolder() & "\Templates\MidMif\" & sClass & ".MIF"
        If File.Exists(sTemplateMIF) Then
            Dim sMIFLines As String = File.ReadAllText(sTemplateMIF)
            Dim iSymbol As Integer = sMIFLines.IndexOf("Data")
            ' Comparing with > 0 rather than >= 0 means a "Data" at the very start of the file is
            ' not used.
            If iSymbol > 0 Then
                Dim iSym As Integer = sMIFLines.IndexOf("Symbol", iSymbol)
                If iSym = -1 Then
                    iSym = sMIFLines.IndexOf("Pen", iSymbol)
                End If
                If iSym > 0 Then
                    ' The clause ends at the next Environment.NewLine. A clause on a final line
                    ' with no newline after it is not taken, and the defaults apply.
                    Dim iNxt As Integer = sMIFLines.IndexOf(Environment.NewLine, iSym)
                    If iNxt > 0 Then
                        sStyle = sMIFLines.Substring(iSym, iNxt - iSym)
                    End If
                End If
            End If
        End If

        If sStyle = "" Then
            sStyle = "Symbol (35, 255, 12)"
            If sGEOM.StartsWith("LINESTRING") Then
                sStyle = "Pen (1,2,12550144)"
            ElseIf sGEOM.StartsWith("POLYGON") Then
                sStyle = "Pen(1, 1, 16576)" & Environment.NewLine & "    Brush (2,8388607,16777215)"
            End If
        End If

        Return sStyle
    End Function

End Class
