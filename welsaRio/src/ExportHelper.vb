Imports System.IO

''' <summary>
''' Supplies the shared pieces used when exporting or converting feature records. It builds the JSON
''' job header and reads a class's form file: the first line holds header settings for style,
''' restyling and geometry type, and every line naming a FieldName becomes a field definition. It
''' counts the records of each class in a JFL file. It also works out how photo references are
''' written and copied. ReadJPGOptions or SetKMLJPGOptions sets the photo fields that
''' ExpandPathToJPG reads, so one of them should run first; otherwise only bare file names come back
''' and nothing is copied.
''' </summary>
Public Class ExportHelper

    ''' <summary>
    ''' These four fields are set together by ReadJPGOptions or SetKMLJPGOptions, and
    ''' ExpandPathToJPG is the only method that reads them.
    ''' </summary>
    Dim _sJPGTargetFolder As String = ""                'folder to write jpg in
    Dim _sJPGSourceFolder As String = ""                'source folder where JPG is found
    Dim _bCopyJPGs As Boolean = False                   'whether to copy jpgs to target or not
    Dim _bIncludePath As Boolean = False                'whether fully qualified path is expected

    ''' <summary>
    ''' LoadFormDefinition fills in one entry per data field, with a type of "N", "D" or "C" and a
    ''' length and decimal count to match.
    ''' </summary>
    Public Class FieldDefEntry
        Public sFieldName As String = ""
        Public sFieldType As String = ""
        Public iFieldLength As Integer = 0
        Public iFieldDecs As Integer = 0

        Public Sub New(ByVal sName As String, ByVal sType As String, ByVal iLength As Integer, ByVal iDecs As Integer)
            sFieldName = sName
            sFieldType = sType
            iFieldLength = iLength
            iFieldDecs = iDecs
        End Sub
    End Class

    ''' <summary>
    ''' ExtractClassList makes one of these per distinct _CLASS value, holding that class's record
    ''' count.
    ''' </summary>
    Public Class ClassSummaryType
        Public sClass As String = ""
        Public iCount As Integer = 0
    End Class

    Public Shared Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return pelritoUtils.mkJSONpair(sName, sValue)
    End Function

    ''' <summary>
    ''' The returned text ends with "}," so the header line has the same trailing comma as the
    ''' converted records. sExtra is stored as JobDesc.
    ''' </summary>
    Public Shared Function mkJobHeader(ByVal sJobName As String, ByVal sUser As String, ByVal sExtra As String) As String
        Return "{" & mkJSONpair("Name", sJobName) & "," &
                     mkJSONpair("JobDesc", sExtra) & "," &
                     mkJSONpair("User", sUser) & "," &
                     mkJSONpair("DateCreated", pelritoUtils.StandardDate(Now, False)) & "," &
                     mkJSONpair("TimeCreated", Now.ToString("HH:mm:ss")) & "},"
    End Function

    ' The first line of the class's form file, "" when there is no form.
    Private Shared Function ReadFormHeader(ByVal sClass As String) As String
        Dim sForm As String = pelritoUtils.GetFormFilePath(sClass)
        If Not File.Exists(sForm) Then Return ""
        ' Only the first line is read, and the reader is closed before the method returns.
        Dim sr As New StreamReader(sForm)
        Dim sHeader As String = sr.ReadLine
        sr.Close()
        ' ReadLine gives Nothing for an empty file, which is turned into "".
        If sHeader Is Nothing Then Return ""
        Return sHeader
    End Function

    ' The form header may name an attribute to restyle on (RestyleAttribute) and give the
    ' styles by its value (RestyleStyles:"value=style|value=style").
    Public Shared Function FindAppropiateStyle(ByVal sClass As String, ByRef sRestyleAttributeField As String) As String
        Dim sHeader As String = ReadFormHeader(sClass)
        ' The ByRef argument passes the restyle attribute name back to the caller.
        sRestyleAttributeField = pelritoUtils.ExtractJSONfield("RestyleAttribute", sHeader)
        Dim sStyle As String = pelritoUtils.ExtractJSONfield("FeatureStyling", sHeader)
        ' When the extracted value is empty, including when there is no form, the style falls back
        ' to "Blue,3".
        If sStyle = "" Then sStyle = "Blue,3"
        Return sStyle
    End Function

    Public Shared Sub RestyleOnAttribute(ByRef sJSON As String, ByVal sRestyleAttributeField As String, ByVal sClass As String)
        ' Example: with RestyleStyles "Good=Green,2|Bad=Red,3" and a record value of "Bad", _STYLE
        ' becomes "Red,3". The first exact, case-sensitive match wins. Entries without "=" are
        ' skipped, and if nothing matches sJSON is left unchanged. Each call reads the form file
        ' again.
        Dim sValue As String = pelritoUtils.ExtractJSONfield(sRestyleAttributeField, sJSON)
        Dim sStyles As String = pelritoUtils.ExtractJSONfield("RestyleStyles", ReadFormHeader(sClass))
        For Each sEntry As String In sStyles.Split("|"c)
            Dim iEq As Integer = sEntry.IndexOf("=")
            If iEq > -1 AndAlso sEntry.Substring(0, iEq) = sValue Then
                sJSON = pelritoUtils.ReplaceJSONfield("_STYLE", sEntry.Substring(iEq + 1), sJSON)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Classes are listed in the order they first appear. Lines whose _CLASS is empty, such as the
    ''' job header, are not counted. Find scans the list for each line.
    ''' </summary>
    Public Function ExtractClassList(ByVal sJFL As String) As List(Of ClassSummaryType)
        Dim myClasses As New List(Of ClassSummaryType)
        Dim sr As New StreamReader(sJFL)
        Do
            Dim sLine As String = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass = "" Then Continue Do
            Dim cs As ClassSummaryType = myClasses.Find(Function(c) c.sClass = sClass)
            If cs Is Nothing Then
                cs = New ClassSummaryType
                cs.sClass = sClass
                myClasses.Add(cs)
            End If
            cs.iCount += 1
        Loop
        sr.Close()
        Return myClasses
    End Function

    ' Fills myATP with the data fields of the class's form: Numeric -> "N", Date/Time -> "D"
    ' (length 10), anything else -> "C"; Section fields hold no data.
    Public Sub LoadFormDefinition(ByVal sClass As String, ByVal myATP As List(Of FieldDefEntry))
        ' The list is cleared first, so its contents are replaced rather than added to. When there
        ' is no form, it stays empty.
        myATP.Clear()
        Dim sForm As String = pelritoUtils.GetFormFilePath(sClass)
        If Not File.Exists(sForm) Then Exit Sub
        For Each sLine As String In File.ReadAllLines(sForm)
            Dim sName As String = pelritoUtils.ExtractJSONfield("FieldName", sLine)
            If sName = "" Then Continue For
            Dim sType As String = pelritoUtils.ExtractJSONfield("FieldType", sLine)
            Dim iLength As Integer = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("FieldLength", sLine))
            Select Case sType
                Case "Section"
                Case "Numeric"
                    Dim sDecs As String = pelritoUtils.ExtractJSONfield("FieldDecimals", sLine)
                    ' Decimals are read from FieldDecimals, or from FieldDecimal when that is
                    ' empty.
                    If sDecs = "" Then sDecs = pelritoUtils.ExtractJSONfield("FieldDecimal", sLine)
                    ' A Numeric field with no length and 2 decimals becomes ("N", 10, 2). Other
                    ' text fields default to a length of 254.
                    If iLength = 0 Then iLength = 10
                    myATP.Add(New FieldDefEntry(sName, "N", iLength, pelritoUtils.ToInt(sDecs)))
                Case "Date/Time", "Date"
                    myATP.Add(New FieldDefEntry(sName, "D", 10, 0))
                Case Else
                    If iLength = 0 Then iLength = 254
                    myATP.Add(New FieldDefEntry(sName, "C", iLength, 0))
            End Select
        Next
    End Sub

    ' "Point", "Linear" or "Area" as the form's FeatureType gives it, "" when there is no form.
    Public Function GetFormGeomType(ByVal sClass As String) As String
        Return pelritoUtils.ExtractJSONfield("FeatureType", ReadFormHeader(sClass))
    End Function

    ' GIS exports: full paths, photos copied beside the export when EXPORTCOPYJPGS is 1.
    Public Sub ReadJPGOptions(ByVal sFolder As String)
        _sJPGSourceFolder = pelritoUtils.GetConfigSetting("JPGSOURCEFOLDER")
        _sJPGTargetFolder = sFolder
        ' Copying is turned on only when the setting is exactly "1".
        _bCopyJPGs = (pelritoUtils.GetConfigSetting("EXPORTCOPYJPGS") = "1")
        _bIncludePath = True
    End Sub

    ' KML: photos are copied to <folder>\images and named without a path.
    Public Sub SetKMLJPGOptions(ByVal sFolder As String)
        _sJPGSourceFolder = pelritoUtils.GetConfigSetting("JPGSOURCEFOLDER")
        _sJPGTargetFolder = sFolder & "\images"
        _bCopyJPGs = True
        _bIncludePath = False
    End Sub

    Public Function ExpandPathToJPG(ByVal sValue As String) As String
        ' A value whose lowercase form starts with "http" is returned unchanged.
        If sValue.ToLower.StartsWith("http") Then Return sValue
        Dim sName As String = Path.GetFileName(sValue)
        Dim sSource As String = sValue
        ' Example: with a source folder of C:\Photos, KML options on C:\Out and a value of
        ' D:\old\a.jpg, the method copies C:\Photos\a.jpg to C:\Out\images\a.jpg and returns
        ' "a.jpg".
        If _sJPGSourceFolder <> "" Then sSource = _sJPGSourceFolder & "\" & sName
        Dim sFullPath As String = sSource
        If _bCopyJPGs Then
            sFullPath = _sJPGTargetFolder & "\" & sName
            ' When the source file is missing, nothing is copied, but the target path or name is
            ' still returned. The target folder is created only when a copy takes place.
            If File.Exists(sSource) Then
                Directory.CreateDirectory(_sJPGTargetFolder)
                pelritoUtils.CopyFile(sSource, sFullPath)
            End If
        End If
        If _bIncludePath Then Return sFullPath
        Return sName
    End Function

End Class
