Imports System.IO
Imports System.Runtime.InteropServices
Imports pelritoDesktopCoordSys

Public Class JFLtoSHP

    ''' <summary>
    ''' Raised by FireProgress with the percentage of DBF records handled so far during
    ''' ConvertSHPtoJFL.
    ''' </summary>
    Public Event eProgress(ByVal iPC As Integer)

    Dim _sJPGTargetFolder As String = ""                'folder to write jpg in
    Dim _sJPGSourceFolder As String = ""                'Soruce folder where JPG is found
    Dim _bCopyJPGs As Boolean = False                  'whether to copy all jpgs to target or not
    Dim _bIncludePath As Boolean = False               'Whether fully qualified path is expected
    Dim _myExportHelper As New ExportHelper
    ''' <summary>
    ''' Holds lines of the form "source:target" collected by ReadAttributeMapping. While it holds
    ''' any entries, OpenDBF renames DBF fields through RemapFieldName.
    ''' </summary>
    Dim _sAttributeMapping As New List(Of String)
    ''' <summary>
    ''' When set, BuildDBFLine keeps only the part of a value before the first "|".
    ''' </summary>
    Dim _bCommitLookups As Boolean = True
    Dim _bLatLngs As Boolean = False
    Dim _bExport3d As Boolean = False
    Dim _bCreateInSubFolder As Boolean = True
    ''' <summary>
    ''' Set only through SetSetting. On import it keeps the configured FOID field among the
    ''' attributes and prefixes data FOIDs with the shortened class name.
    ''' </summary>
    Dim _bDuplicateFOIDonImport As Boolean = False
    ''' <summary>
    ''' Set from the MAINTAINSHPLATLNG setting. When True, isLatLngPt always returns False, so
    ''' imported coordinates are never projected.
    ''' </summary>
    Dim _bMaintainLatLng As Boolean = False
    ''' <summary>
    ''' Set by SetSetting COMPANYNAME. Its capitals are inserted into generated ESRI- FOIDs.
    ''' </summary>
    Dim _sFoidCompanyPrefix As String = ""

    Dim DBFheader As DBFHEADER_type
    ''' <summary>
    ''' Shared 100-byte main header for the SHP and SHX files. InitSHPHeader resets it, the writers
    ''' widen its box and set its shape type, and UpdateHeader writes it back with the current file
    ''' length. OpenSHP and OpenSHX overwrite it with the header read from disk.
    ''' </summary>
    Dim SHPheader As SHPheader_type

    ''' <summary>
    ''' dBASE file header written and read by FilePut/FileGet. Its declared fields total 32 bytes
    ''' (1+1+1+1+4+2+2+2+1+1+12+1+3), which is the header size before the field descriptors.
    ''' </summary>
    Private Structure DBFHEADER_type
        Public first_byte As Byte      ' 03 is DBASE III, 83 is same with memo
        Public last_upd_yr As Byte
        Public last_upd_month As Byte
        Public last_upd_day As Byte
        Public num_recs As Int32       'add .01 if it gets big
        Public head_bytes As Int16     '10(no of fields) * 32 + 1
        Public rec_bytes As Int16      ' sum of record field lengths(+1 for ->deleted flag)
        <VBFixedString(2)> Public reserved_1 As String
        Public incomplete As Byte
        Public is_encrypted As Byte
        <VBFixedString(12)> Public reserved_for_lan As String
        Public has_mdx As Byte
        <VBFixedString(3)> Public reserved_2 As String
        ' 32 bytes * no of fields
    End Structure
    ''' <summary>
    ''' One field descriptor of 32 bytes (11+1+4+1+1+2+1+8+1+1+1). One follows the header for each
    ''' field, and OpenDBF counts fields by dividing the descriptor area by 32.
    ''' </summary>
    Private Structure DBFFDA_type
        <VBFixedString(11)> Public field_name As String
        Public field_type As Byte
        <VBFixedString(4)> Public reserved1 As String
        Public field_length As Byte
        Public field_decimal As Byte
        <VBFixedString(2)> Public reserved2 As String
        Public work_area_id As Byte
        <VBFixedString(8)> Public reserved3 As String
        Public res_pass As Byte
        Public res_req As Byte
        Public has_tag As Byte
    End Structure

    ''' <summary>
    ''' Shapefile main header: 9 integers plus two 32-byte boxes, 100 bytes in all. Fields prefixed
    ''' "big" are stored big-endian and go through rboi; Ver and shapetype stay little-endian, as
    ''' the shapefile standard requires.
    ''' </summary>
    Private Structure SHPheader_type
        Public bigFileCode As Integer ' //4
        Public bigunused1 As Integer '/4
        Public bigunused2 As Integer '/4
        Public bigunused3 As Integer '/4
        Public bigunused4 As Integer '/4
        Public bigunused5 As Integer '/4
        Public bigFileLen As Integer ' //4
        Public Ver As Integer        ' //4
        Public shapetype As Integer '/4
        Public Box1 As Box_type      ' /32
        Public Box2 As Box_type      ' /32
    End Structure

    ''' <summary>
    ''' Record header plus the fixed part of a polyline or polygon record (8+4+32+4+4 = 52 bytes).
    ''' The part indices and the points are written separately after it.
    ''' </summary>
    Private Structure SHPpolyLine_type
        Public bigRecNum As Integer
        Public bigRecLen As Integer
        Public shapetype As Integer
        Public Box As Box_type
        Public NumParts As Integer
        Public NumPoints As Integer

    End Structure

    ''' <summary>
    ''' One 8-byte SHX index entry holding the record offset and the content length, both counted in
    ''' 16-bit words and stored big-endian.
    ''' </summary>
    Private Structure SHXentry_type
        Public bigOffset As Integer
        Public bigRecLen As Integer

    End Structure

    ''' <summary>
    ''' A complete 2D point record of 28 bytes: an 8-byte record header, the shape type and one x,y
    ''' pair. ReadSHPGeom also reads this structure first from every record, just to learn the shape
    ''' type.
    ''' </summary>
    Private Structure SHPpoint_type
        Public bigRecNum As Integer
        Public bigRecLen As Integer
        Public shapetype As Integer
        Public pt As pt2desri
    End Structure

    Private Structure pt2desri
        Dim x As Double
        Dim y As Double
    End Structure
    Private Structure Box_type
        Dim min As pt2desri
        Dim max As pt2desri
    End Structure
    ''' <summary>
    ''' Explicit-layout wrappers that let ReverseByteOrder marshal an Integer or a Double to raw
    ''' bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> Private Structure myInt
        <FieldOffset(0)> Public i As Integer
    End Structure
    <StructLayout(LayoutKind.Explicit)> Private Structure myDouble
        <FieldOffset(0)> Public d As Double
    End Structure

    Private Structure BO_type
        ' shape type seems to start here!
        Dim b1 As Byte
        Dim b2 As Byte
        Dim b3 As Byte
        Dim b4 As Byte
    End Structure

    ''' <summary>
    ''' Copies the structure's bytes into the pinned buffer, reverses the buffer in place and reads
    ''' it back as the same structure type, so the value comes back with its byte order swapped. The
    ''' buffer length chooses the result: 8 bytes give myDouble, 4 bytes give myInt, and any other
    ''' length returns Nothing.
    ''' </summary>
    Private Function ReverseByteOrder(ByVal Buff() As Byte, ByVal MyType As Object) As Object
        ' Pinning keeps the array at one address, so StructureToPtr and PtrToStructure act on the
        ' same memory that Array.Reverse changes.
        Dim Vb6Gch As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(Buff, System.Runtime.InteropServices.GCHandleType.Pinned)
        Runtime.InteropServices.Marshal.StructureToPtr(MyType, Vb6Gch.AddrOfPinnedObject(), False)
        Array.Reverse(Buff)
        If Buff.Length = 8 Then
            Dim myD As myDouble = Runtime.InteropServices.Marshal.PtrToStructure(Vb6Gch.AddrOfPinnedObject(), MyType.GetType)
            Vb6Gch.Free()
            Return myD

        ElseIf Buff.Length = 4 Then
            Dim myI As myInt = Runtime.InteropServices.Marshal.PtrToStructure(Vb6Gch.AddrOfPinnedObject(), MyType.GetType)
            Vb6Gch.Free()
            Return myI
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Byte-swaps a Double for big-endian storage by passing an 8-byte buffer to ReverseByteOrder.
    ''' </summary>
    Public Function rbod(ByVal dVal As Double) As Double
        Dim mD As New myDouble
        mD.d = dVal
        Dim mBuff(0 To 7) As Byte
        mD = ReverseByteOrder(mBuff, mD)
        Return mD.d
    End Function
    ''' <summary>
    ''' Called only with names already cut to 10 characters. A name that is taken is tried with
    ''' suffixes 2 to 99, overwriting its last characters so it stays within 10: "LOCATIONNA"
    ''' becomes "LOCATIONN2", and from 10 on "LOCATION10". If every suffix is taken, the last
    ''' candidate, ending in 99, is returned anyway.
    ''' </summary>
    Private Function EnsureUnique(ByVal s As String, ByVal sListOfUsedFieldNames As List(Of String)) As String


        If sListOfUsedFieldNames.Contains(s) = False Then
            Return s
        End If

        Dim iCounter As Integer
        For iCounter = 2 To 99

            If iCounter < 10 Then
                s = s.Substring(0, 9) + iCounter.ToString("0")
            Else
                s = s.Substring(0, 8) + iCounter.ToString("00")
            End If

            If sListOfUsedFieldNames.Contains(s) = False Then
                Return s
            End If
        Next
        Return s


    End Function
    ''' <summary>
    ''' Writes the DBF header and one descriptor per field into file number 1. The file is left open
    ''' and positioned after the 13 terminator, ready for ConvertJFLtoSHP to append rows and the end
    ''' marker. iRecCnt becomes the header record count, so it must equal the number of rows written
    ''' later. Always returns 1.
    ''' </summary>
    Private Function CreateDBF(ByVal sDBFfile As String, ByVal myATP As List(Of ExportHelper.FieldDefEntry), ByVal iRecCnt As Integer) As Integer
        'Create a DBF File and Header

        Dim DBFheader As New DBFHEADER_type
        Dim FDA As New DBFFDA_type
        Dim iTotLength As Integer = 0
        Dim myEndByte As Byte = 26
        Dim myStartByte As Byte = 13

        ' create DB
        Dim myFieldEntry As ExportHelper.FieldDefEntry
        ' Sums the field widths to get the record length, with each width capped at 254 and a
        ' 10-character D field counted as 8.
        For Each myFieldEntry In myATP
            If myFieldEntry.iFieldLength > 254 Then
                myFieldEntry.iFieldLength = 254
            End If
            'small hack to record date length
            If myFieldEntry.sFieldType = "D" And myFieldEntry.iFieldLength = 10 Then
                myFieldEntry.iFieldLength = 8
            End If

            iTotLength = iTotLength + myFieldEntry.iFieldLength
        Next


        DBFheader.first_byte = 3
        DBFheader.last_upd_yr = 99
        DBFheader.last_upd_month = 10
        DBFheader.last_upd_day = 12
        DBFheader.num_recs = iRecCnt
        ' With the 32-byte header and 5 fields, for example, this gives 32 + 160 + 1 = 193 bytes.
        ' The extra byte is the 13 terminator written at the end of this method.
        DBFheader.head_bytes = Len(DBFheader) + (myATP.Count * 32) + 1       'Ensure that this is correct
        DBFheader.rec_bytes = iTotLength + 1    ' Add deleted indicator
        DBFheader.incomplete = 0
        DBFheader.is_encrypted = 0
        DBFheader.has_mdx = 0
        ' Any old file is deleted first, because binary FilePut only overwrites bytes and would
        ' leave the tail of a longer old file in place.
        File.Delete(sDBFfile)
        FileOpen(1, sDBFfile, OpenMode.Binary, OpenAccess.ReadWrite)
        FilePut(1, DBFheader)
        Dim ifieldcount As Integer = 0

        Dim mySHPFilenames As New List(Of String)

        For Each myFieldEntry In myATP
            Dim sFieldname As String = myFieldEntry.sFieldName

            ' A name containing "//" after its first character is replaced by its third
            ' "/"-separated piece, so "Group//Name" becomes "Name".
            If sFieldname.IndexOf("//") > 0 Then
                sFieldname = pelritoUtils.getCSVField(2, sFieldname, "/")
            End If

            sFieldname = sFieldname.Replace(" ", "_")
            If sFieldname.StartsWith("_") Then
                sFieldname = sFieldname.Substring(1)
            End If
            ' An 11-character name loses its underscores, which may bring it within 10 characters;
            ' for example "SITE_NAME_X" becomes "SITENAMEX".
            If sFieldname.Length = 11 Then
                sFieldname = sFieldname.Replace("_", "")
            End If

            'Make sure that the fieldname is unique
            If sFieldname.Length > 10 Then
                ' Only names that had to be cut are recorded and checked for clashes. A name of 10
                ' or fewer characters is written as it stands.
                sFieldname = sFieldname.Substring(0, 10)

                sFieldname = EnsureUnique(sFieldname, mySHPFilenames)
                mySHPFilenames.Add(sFieldname)

            End If

            ' The fixed 11-character slot pads or cuts the name. The added NUL ends the name, and
            ' OpenDBF cuts at that NUL when reading it back.
            FDA.field_name = sFieldname & Chr(0)
            FDA.field_type = Asc("C")
            FDA.field_length = myFieldEntry.iFieldLength
            FDA.field_decimal = 0
            ' N fields are written with 3 decimals. Every other field is C text, except
            ' 8-character D fields.
            If myFieldEntry.sFieldType = "N" Then
                FDA.field_type = Asc("N")
                FDA.field_decimal = 3
            ElseIf myFieldEntry.sFieldType = "D" And myFieldEntry.iFieldLength = 8 Then
                FDA.field_type = Asc("D")
            End If
            FDA.work_area_id = 0
            FDA.res_pass = 0
            FDA.res_req = 0
            FDA.has_tag = 0
            FilePut(1, FDA)
            ifieldcount = ifieldcount + 1

        Next


        ' The 13 byte ends the descriptor area. It matches the extra byte counted in head_bytes
        ' and the check made in OpenDBF.
        FilePut(1, myStartByte)
        Return 1
    End Function
    ''' <summary>
    ''' Appends one point record at the current end of the SHP file and returns the record's
    ''' zero-based byte offset. The record number is one more than the count of SHX entries already
    ''' written, read from the SHX length: with 3 entries, (124 - 100) / 8 + 1 = 4. OutputSHXEntry
    ''' for the previous record must therefore have run before this call.
    ''' </summary>
    Private Function OutputSHPPoint(ByVal SHPhandle As Integer, ByVal SHXhandle As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal WordEntryLen As Integer) As Integer
        Dim iOriginalPos As Integer
        Dim WordNewpos As Integer
        Dim SHPpoint As SHPpoint_type = Nothing
        WordNewpos = (LOF(SHXhandle) - 100) / 8 + 1
        SHPpoint.bigRecLen = rboi(WordEntryLen)
        SHPpoint.bigRecNum = rboi(WordNewpos)
        SHPpoint.shapetype = 1
        SHPheader.shapetype = 1 'need to know how many points we have
        ' In 3D mode the record type becomes 11 and a Z double follows the x,y pair. The caller's
        ' WordEntryLen must then be 14 words rather than 10.
        If _bExport3d = True Then
            SHPpoint.shapetype = 11
            SHPheader.shapetype = 11
        End If
        SHPpoint.pt.x = x
        SHPpoint.pt.y = y
        ' Seek is 1-based, so subtracting 1 gives the byte offset that, halved, goes into the SHX
        ' entry.
        iOriginalPos = Seek(SHPhandle) - 1
        FilePut(SHPhandle, SHPpoint)
        If _bExport3d = True Then
            FilePut(SHPhandle, z)
        End If


        ' UpdateHeader rewrites the header and then seeks back to the end, so the next record is
        ' appended after this one.
        UpdateExtents(SHPpoint.pt.x, SHPpoint.pt.y)
        UpdateHeader(SHPhandle)

        Return iOriginalPos
    End Function
    ''' <summary>
    ''' Writes one single-part polyline (bClosed False, type 3) or polygon (type 5) record, adding
    ''' 10 to the type in 3D mode. nCnt is the index of the last point, so nCnt + 1 points are
    ''' written, and pts must hold at least that many. The record number and the returned offset
    ''' work as in OutputSHPPoint.
    ''' </summary>
    Private Function OutputSHPPoly(ByVal SHPhandle As Integer, ByVal SHXhandle As Integer, ByVal pts As List(Of pelritoMaths.dPT3d), ByVal nCnt As Integer, ByVal WordEntryLen As Integer, ByVal bClosed As Boolean) As Integer

        Dim iOriginalPos As Integer
        Dim WordNewpos As Integer
        Dim Parts(0 To 1) As Integer
        Dim pt2 As pt2desri

        Dim SHPpoly As SHPpolyLine_type = Nothing


        WordNewpos = (LOF(SHXhandle) - 100) / 8 + 1
        SHPpoly.bigRecLen = rboi(WordEntryLen)
        SHPpoly.bigRecNum = rboi(WordNewpos)
        If bClosed Then
            SHPpoly.shapetype = 5
        Else
            SHPpoly.shapetype = 3
        End If
        If _bExport3d = True Then
            SHPpoly.shapetype += 10
        End If

        ' The header type follows the last record written, so a file mixing points and lines ends
        ' up with the type of its last shape.
        SHPheader.shapetype = SHPpoly.shapetype 'should be the most we find

        Dim i As Integer
        ' Only the header box is widened, through UpdateExtents. The record's own box below is
        ' taken from every point in pts, including zero coordinates that UpdateExtents skips.
        For i = 0 To nCnt
            UpdateExtents(pts(i).X, pts(i).Y)
        Next
        SHPpoly.Box.min.x = pts.Min(Function(p) p.X)
        SHPpoly.Box.min.y = pts.Min(Function(p) p.Y)
        SHPpoly.Box.max.x = pts.Max(Function(p) p.X)
        SHPpoly.Box.max.y = pts.Max(Function(p) p.Y)
        SHPpoly.NumParts = 1
        ' The shape has one part starting at point 0, so only Parts(0) is written.
        SHPpoly.NumPoints = nCnt + 1  ' enclosed polygon
        Parts(0) = 0
        iOriginalPos = Seek(SHPhandle) - 1
        FilePut(SHPhandle, SHPpoly)
        For i = 0 To SHPpoly.NumParts - 1
            FilePut(SHPhandle, Parts(i))
        Next


        For i = 0 To nCnt
            pt2.x = pts(i).X
            pt2.y = pts(i).Y
            FilePut(SHPhandle, pt2)
        Next

        ' The Z block holds the minimum and maximum Z, then one Z per point in the same order as
        ' the x,y pairs. The caller adds 8 + 4 words per point to the record length to cover it.
        If _bExport3d Then
            'First simply write the upper and  lower elv range
            ' includes first point twice at end
            Dim dValue As Double
            dValue = pts.Min(Function(p) p.Z)
            FilePut(SHPhandle, dValue)
            dValue = pts.Max(Function(p) p.Z)
            FilePut(SHPhandle, dValue)
            ' To understand, need to know min and max for each part
            For i = 0 To nCnt
                dValue = pts(i).Z
                FilePut(SHPhandle, dValue)
            Next
        End If


        UpdateHeader(SHPhandle)

        Return iOriginalPos

    End Function
    ''' <summary>
    ''' Writes SHPheader over the first bytes of the given file, with that file's length in 16-bit
    ''' words, then moves to the end for the next append. It is used for both SHP and SHX, so both
    ''' files get the same box and type but each its own length. For example, an SHX of 100 + 3*8 =
    ''' 124 bytes stores 62.
    ''' </summary>
    Private Sub UpdateHeader(ByVal handle As Integer)
        Dim iRecLen As Integer
        iRecLen = LOF(handle) / 2   ' file length in 16 bit words
        SHPheader.bigFileLen = rboi(iRecLen)
        Seek(handle, 1)
        FilePut(handle, SHPheader)
        Seek(handle, LOF(handle) + 1)
    End Sub
    ''' <summary>
    ''' Widens the header box. A point with x or y exactly zero is ignored. The first other point
    ''' replaces the ±9999999 start values from InitSHPHeader as both minimum and maximum.
    ''' </summary>
    Private Sub UpdateExtents(ByVal ptx As Double, ByVal pty As Double)
        ' update minmax box in header 
        If ptx = 0 Or pty = 0 Then Exit Sub
        If ptx < SHPheader.Box1.min.x Then SHPheader.Box1.min.x = ptx
        If pty < SHPheader.Box1.min.y Then SHPheader.Box1.min.y = pty
        If ptx > SHPheader.Box1.max.x Then SHPheader.Box1.max.x = ptx
        If pty > SHPheader.Box1.max.y Then SHPheader.Box1.max.y = pty
    End Sub
    ''' <summary>
    ''' Appends one index entry. WordNewpos is the record's offset in 16-bit words (the byte offset
    ''' from the point or poly writer, halved); WordEntryLen is its content length, not counting the
    ''' 8-byte record header.
    ''' </summary>
    Private Sub OutputSHXEntry(ByVal SHXhandle As Integer, ByVal WordNewpos As Integer, ByVal WordEntryLen As Integer)
        Dim SHXentry As SHXentry_type
        SHXentry.bigOffset = rboi(WordNewpos)
        SHXentry.bigRecLen = rboi(WordEntryLen)
        FilePut(SHXhandle, SHXentry)
        ' update file length
        UpdateHeader(SHXhandle)
    End Sub

    ''' <summary>
    ''' Deletes any old file, opens file number 2 and writes the initial header, so records start at
    ''' byte 100. The returned handle is always 2. CreateSHX does the same with file number 3.
    ''' </summary>
    Private Function CreateSHP(ByVal sSHPfile As String) As Integer
        'Create a SHP File and Header
        Dim myHandle As Integer

        File.Delete(sSHPfile)
        FileOpen(2, sSHPfile, OpenMode.Binary, OpenAccess.Write)
        FilePut(2, SHPheader)
        myHandle = 2

        Return myHandle
    End Function
    Private Function CreateSHX(ByVal sSHXfile As String) As Integer
        'Create a SHX File and Header
        Dim myHandle As Integer

        File.Delete(sSHXfile)
        FileOpen(3, sSHXfile, OpenMode.Binary, OpenAccess.Write)
        FilePut(3, SHPheader)
        myHandle = 3

        Return myHandle
    End Function
    ''' <summary>
    ''' Resets the shared header before each class is exported. The box starts inverted, at +9999999
    ''' for the minimum and -9999999 for the maximum, so the first counted point sets it. Box2
    ''' copies those start values.
    ''' </summary>
    Private Sub InitSHPHeader()
        Dim bigFileCode As Integer = 9994
        Dim bigunused As Integer = 0
        ' 9994 is the shapefile file code. The big fields are byte-swapped, while version 1000 is
        ' stored little-endian, as the standard wants.
        SHPheader.bigFileCode = rboi(bigFileCode)
        SHPheader.bigunused1 = rboi(bigunused)
        SHPheader.bigunused2 = rboi(bigunused)
        SHPheader.bigunused3 = rboi(bigunused)
        SHPheader.bigunused4 = rboi(bigunused)
        SHPheader.bigunused5 = rboi(bigunused)
        SHPheader.Ver = 1000
        SHPheader.shapetype = 1
        SHPheader.Box1.min.x = 9999999
        SHPheader.Box1.min.y = 9999999
        SHPheader.Box1.max.x = -9999999
        SHPheader.Box1.max.y = -9999999
        SHPheader.Box2 = SHPheader.Box1
        ' Leave rest to zero
    End Sub
    ''' <summary>
    ''' Copies the projection file named by the GPSPROJECTION setting from the Resources folder. If
    ''' that file is missing it falls back to Forms\Projection.PRJ under the application path; when
    ''' neither exists, no PRJ is written.
    ''' </summary>
    Private Sub CreatePRJ(ByVal sPRJ As String)
        Dim sPRJSource As String
        Dim sDirectory As String
        sDirectory = pelritoUtils.GetMyDaldarixFolder()
        sPRJSource = sDirectory + "\Resources\" + pelritoUtils.GetConfigSetting("GPSPROJECTION") + ".PRJ"
        If (IO.File.Exists(sPRJSource) = False) Then
            Dim sAltPRJSource As String
            sAltPRJSource = pelritoUtils.getAppPath() + "\Forms\Projection.PRJ"
            If (IO.File.Exists(sAltPRJSource)) Then
                sPRJSource = sAltPRJSource
            End If
        End If

        If File.Exists(sPRJSource) Then
            File.Copy(sPRJSource, sPRJ, True)
        End If

    End Sub

    ''' <summary>
    ''' Only values with exactly two "/" are converted; anything else is returned untouched. A time
    ''' after a space is dropped first. The day, month and year fields are then rebuilt as a
    ''' zero-padded eight-digit year-month-day string that fits an 8-character D field.
    ''' </summary>
    Private Function ConvertToDBFDate(ByVal sValue As String) As String
        ' English to DBF format

        If pelritoUtils.getCharCount(sValue, "/") <> 2 Then
            Return sValue
        End If

        If (sValue.Contains(" ")) Then
            sValue = pelritoUtils.getCSVField(0, sValue, " ")
        End If

        Dim iYr, iMth, iDay As Integer
        iYr = 1970             'anything: better than crash
        iMth = 1
        iDay = 1

        Dim sReturn As String
        ' A value still longer than 10 characters after the split on a space is parsed whole by
        ' ToDate.
        If sValue.Length > 10 Then
            ' there may be a time in there!
            Dim myDate As Date
            myDate = pelritoUtils.ToDate(sValue)
            iYr = myDate.Year
            iMth = myDate.Month
            iDay = myDate.Day
        Else
            iYr = pelritoUtils.getCSVFieldI(2, sValue, "/")
            iMth = pelritoUtils.getCSVFieldI(1, sValue, "/")
            iDay = pelritoUtils.getCSVFieldI(0, sValue, "/")
        End If

        sReturn = iYr.ToString("0000") + iMth.ToString("00") + iDay.ToString("00")
        Return sReturn

    End Function

    ''' <summary>
    ''' Treats a point as latitude/longitude when both coordinates are under 180 in size. A
    ''' projected point near the grid origin is therefore taken as lat/lng too.
    ''' </summary>
    Private Function isLatLngPt(ByVal pt As pt2desri) As Boolean
        If (_bMaintainLatLng = True) Then
            Return False
        End If

        If Math.Abs(pt.x) < 180.0 And Math.Abs(pt.y) < 180.0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Projects a lat/lng point (x = longitude, y = latitude) to easting/northing. The converter is
    ''' built once from the GPSCOORDSYS setting and kept in the Static variable. A WGS84 or empty
    ''' setting returns the point unchanged and leaves the converter unset, so the setting is read
    ''' again on the next call.
    ''' </summary>
    Private Function quickLatLngtoENESRI(ByVal dLL As pt2desri) As pt2desri

        'Take a lat lng to an ESRI en
        Dim dEN As New pt2desri
        Static myENLLCoordSysConverter As DesktopCoordSysConverter = Nothing
        Dim dEasting As Double
        Dim dNorthing As Double
        Dim dAlt As Double
        Dim dReturn As pt2desri = Nothing
        Dim sGPSPROJ As String = ""

        If myENLLCoordSysConverter Is Nothing Then
            sGPSPROJ = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
            If sGPSPROJ.Contains("WGS84") Then
                'dont change lat/lng
                Return dLL
            End If

            If sGPSPROJ = "" Then
                'no coord sys to change lat/lng to
                Return dLL
            End If
            sGPSPROJ = pelritoUtils.GetMyDaldarixFolder() + "\Resources\" + sGPSPROJ + ".DAT"
            myENLLCoordSysConverter = New DesktopCoordSysConverter(sGPSPROJ)
            If (myENLLCoordSysConverter Is Nothing) Then
                Return dReturn
            End If
        End If
        ' Latitude goes first, hence y before x. Altitude is passed as 0, and the returned
        ' altitude is ignored.
        myENLLCoordSysConverter.LatLngAlttoENZ(dLL.y, dLL.x, 0, dEasting, dNorthing, dAlt)
        dEN.x = dEasting
        dEN.y = dNorthing

        Return dEN
    End Function
    ''' <summary>
    ''' Builds a viewer URL for a location. An X above 1000 in size is taken as a grid easting and
    ''' converted to lat/lng after GPSCOORDSYS has been set from GPSPROJECTION, so this call writes
    ''' that configuration setting. Smaller values are used as longitude and latitude directly.
    ''' Coordinates are written with 6 decimals, and a direction containing "back" or "rear" adds a
    ''' rear-facing parameter.
    ''' </summary>
    Private Function BuildEXURL(ByVal sEasting As String, ByVal sNorthing As String, ByVal sDirection As String) As String

        'buils a url from a template url and the easting & northing in nat grid
        Dim sTemplate As String
        Dim dENZ As pelritoMaths.dPT3d
        Dim dLLZ As New pelritoMaths.dPT3d(0, 0, 0)


        'Convert the values to real EN 
        dENZ = New pelritoMaths.dPT3d(pelritoUtils.ToDouble(sEasting), pelritoUtils.ToDouble(sNorthing), 0)
        If Math.Abs(dENZ.X) > 1000 Then
            'need to look at the coord sys
            If pelritoUtils.GetConfigSetting("GPSPROJECTION") = "ITM" Then
                pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated Ireland ITM")
            End If
            If pelritoUtils.GetConfigSetting("GPSPROJECTION") = "OSGB" Then
                pelritoUtils.SetConfigSetting("GPSCOORDSYS", "Integrated OSTN")
            End If
            dLLZ = quickENtoLatLng(dENZ)
        Else
            dLLZ.X = dENZ.X
            dLLZ.Y = dENZ.Y
        End If
        'Load the url point
        sTemplate = "https://viewer.example/Dev/MXviewer.html?"
        sTemplate += "company=" + pelritoUtils.GetConfigSetting("EXPORTCOMPANY")
        sTemplate += "&token=" + pelritoUtils.GetConfigSetting("COMPANYTOKEN") + ""
        sTemplate += "&lat=" + dLLZ.Y.ToString("0.000000")
        sTemplate += "&lng=" + dLLZ.X.ToString("0.000000")
        sTemplate += "&dist=100"
        If sDirection.ToLower.Contains("back") Or sDirection.ToLower.Contains("rear") Then
            sTemplate += "&direction=rear"
        End If

        Return sTemplate
    End Function


    ''' <summary>
    ''' Builds one fixed-width DBF row, without the leading deletion flag, by taking each field's
    ''' value from the JSON line and padding or cutting it to the field length. The row is therefore
    ''' exactly the sum of the lengths CreateDBF recorded. For example, fields of length 4 and 6
    ''' with values "AB" and "LONGVALUE1" give "AB  LONGVA".
    ''' </summary>
    Private Function BuildDBFLine(ByRef sJSON As String, ByVal myATP As List(Of ExportHelper.FieldDefEntry)) As String
        Dim s As String = ""
        Dim sValue As String


        Dim iFieldCount As Integer = 0
        Dim myFieldEntry As ExportHelper.FieldDefEntry
        For Each myFieldEntry In myATP
            Dim sFieldname As String = myFieldEntry.sFieldName
            sValue = pelritoUtils.ExtractJSONfield(sFieldname, sJSON)

            ' Capture what would seem like a path
            If (sValue.ToUpper.Contains(".JPG")) Then
                ' Values naming a .jpg are expanded by the export helper, which ReadJPGOptions set
                ' up at the start of ConvertJFLtoSHP.
                sValue = _myExportHelper.ExpandPathToJPG(sValue)
            End If

            'convert from DD/MM/YYYY to YYYYMMDD
            If (myFieldEntry.sFieldType = "D" And myFieldEntry.iFieldLength = 8) Then
                sValue = ConvertToDBFDate(sValue)
            End If

            ' Time fields drop the placeholder date prefix that comes with a time-only value.
            If myFieldEntry.sFieldName.Contains("Time") Then
                sValue = sValue.Replace("30/12/1899 ", "")
                sValue = sValue.Replace("01/01/1900 ", "")
            End If

            ' Convert easting & northing
            If (myFieldEntry.sFieldName.Contains("Easting") Or myFieldEntry.sFieldName.Contains("Northing")) Then
                ' Easting and Northing fields are recalculated from the record's _GEOM geometry
                ' rather than taken as stored.
                sValue = pelritoMaths.CalulateGeometryField(myFieldEntry.sFieldName, pelritoUtils.ExtractJSONfield("_GEOM", sJSON), sValue)
            End If

            ' create an EX urls
            If (myFieldEntry.sFieldName = "ExUrl") Then
                ' The lat/lng geometry is preferred, with doubled parentheses collapsed; the
                ' central easting and northing of the chosen geometry feed BuildEXURL.
                Dim sGeomToUse As String = pelritoUtils.ExtractJSONfield("llgeom", sJSON)
                sGeomToUse = sGeomToUse.Replace("((", "(").Replace("))", ")")
                If (sGeomToUse = "") Then
                    sGeomToUse = pelritoUtils.ExtractJSONfield("_GEOM", sJSON)
                End If
                If (sGeomToUse.StartsWith("POLY")) Then
                    sGeomToUse = sGeomToUse
                End If
                sValue = BuildEXURL(pelritoMaths.CalulateGeometryField("CentralEasting", sGeomToUse, sValue), pelritoMaths.CalulateGeometryField("CentralNorthing", sGeomToUse, sValue), pelritoUtils.ExtractJSONfield("direction", sJSON))
            End If
            ' Handle case of trimming long values in case of lookups to just the first field
            If _bCommitLookups Then
                ' For example, "CODE1|Long description" becomes "CODE1". This runs before padding,
                ' so the length cut applies only to the kept part.
                If sValue.Contains("|") Then
                    sValue = pelritoUtils.getCSVField(0, sValue, "|")
                End If
            End If

            If sValue.Length < myFieldEntry.iFieldLength Then
                sValue = sValue.PadRight(myFieldEntry.iFieldLength)
            End If

            If sValue.Length > myFieldEntry.iFieldLength Then
                sValue = sValue.Substring(0, myFieldEntry.iFieldLength)
            End If

            s = s + sValue
            iFieldCount = iFieldCount + 1

        Next
        Return s
    End Function

    ''' <summary>
    ''' Byte-swaps an Integer between little-endian order and the big-endian order of shapefile
    ''' headers. For example, 100, stored as bytes 64 00 00 00, comes back stored as 00 00 00 64.
    ''' The swap is its own inverse, so reading uses the same call.
    ''' </summary>
    Private Function rboi(ByVal iVal As Integer) As Integer
        Dim xInt As New myInt
        xInt.i = iVal
        Dim mybuff(0 To 3) As Byte
        xInt = ReverseByteOrder(mybuff, xInt)
        Return xInt.i
    End Function
    ''' <summary>
    ''' Returns the target of the first "source:target" line whose source matches sField, ignoring
    ''' case. When no line matches, sField is returned unchanged.
    ''' </summary>
    Private Function RemapFieldName(ByVal sField As String) As String

        For Each sMapping As String In _sAttributeMapping
            If pelritoUtils.getCSVField(0, sMapping, ":").Trim.ToUpper = sField.ToUpper Then
                Return pelritoUtils.getCSVField(1, sMapping, ":").Trim
            End If
        Next
        Return sField
    End Function

    ''' <summary>
    ''' Opens file number 1 for reading and fills myATP, cleared first, with one text field per
    ''' descriptor whatever the stored type. It returns the record count and the record length
    ''' through the ByRef arguments and leaves the file at the first record. The record length
    ''' includes the one-byte deletion flag. Always returns 1.
    ''' </summary>
    Private Function OpenDBF(ByVal sDBFfile As String, ByVal myATP As List(Of ExportHelper.FieldDefEntry), ByRef iRecCnt As Integer, ByRef iRecLen As Integer) As Integer

        Dim DBFheader As New DBFHEADER_type
        Dim pDBFHeader As DBFHEADER_type
        Dim FDA As New DBFFDA_type

        Dim iFieldCount As Integer = 0
        Dim myEndByte As Byte = 26
        Dim myStartByte As Byte = 13
        Dim iLineCounter As Integer

        Dim sType As String
        Dim sEntity As String
        Dim pos As Integer
        myATP.Clear()

        FileOpen(1, sDBFfile, OpenMode.Binary, OpenAccess.Read)
        FileGet(1, pDBFHeader)  ' returns copy
        DBFheader = pDBFHeader
        iRecCnt = DBFheader.num_recs
        iRecLen = DBFheader.rec_bytes
        ' For example, head_bytes 193 with the 32-byte header gives (193 - 1 - 32) / 32 = 5
        ' fields.
        iLineCounter = (DBFheader.head_bytes - 1 - Len(DBFheader)) / 32

        ' toss back the header start 1

        For iFieldCount = 0 To iLineCounter - 1
            Dim pFDA As DBFFDA_type

            FileGet(1, pFDA)

            FDA = pFDA


            sEntity = FDA.field_name
            ' The name ends at its first NUL. A name whose first character is NUL is kept whole,
            ' because only a position above 0 cuts it.
            pos = sEntity.IndexOf(ChrW(0))
            If pos > 0 Then
                sEntity = sEntity.Substring(0, pos)
            End If

            If _sAttributeMapping.Count > 0 Then
                sEntity = RemapFieldName(sEntity)
            End If

            sType = "C"
            myATP.Add(New ExportHelper.FieldDefEntry(sEntity, sType, FDA.field_length, 0))
        Next

        ' toss back the header start 13 = 0d
        FileGet(1, myStartByte)
        ' When the terminator is not 13, only a message is shown; reading goes on from the same
        ' position.
        If myStartByte <> 13 Then
            MsgBox("Incorrect Header End")
        End If


        Return 1
    End Function
    ''' <summary>
    ''' Opens file number 2 and reads the 100-byte header into SHPheader.
    ''' </summary>
    Private Function OpenSHP(ByVal sSHPfile As String) As Integer
        'open a SHP File and Header
        Dim myHandle As Integer

        FileOpen(2, sSHPfile, OpenMode.Binary, OpenAccess.Read)

        FileGet(2, SHPheader)
        myHandle = 2

        Return myHandle
    End Function
    ' The file beside sFile with the extension sExt, in the case its name has on disk, so that
    ' a lower-case .dbf is found where names are case-sensitive. Else the upper-case name.
    Private Function CompanionFile(ByVal sFile As String, ByVal sExt As String) As String
        Dim sWanted As String = IO.Path.ChangeExtension(sFile, sExt)
        For Each sFound As String In IO.Directory.GetFiles(IO.Path.GetDirectoryName(sWanted), IO.Path.GetFileNameWithoutExtension(sWanted) & ".*")
            If IO.Path.GetFileName(sFound).Equals(IO.Path.GetFileName(sWanted), StringComparison.OrdinalIgnoreCase) Then Return sFound
        Next
        Return sWanted
    End Function

    ''' <summary>
    ''' Opens file number 3 and reads its header, which overwrites SHPheader again. The position is
    ''' left at the first index entry, where ReadSHPGeom starts its sequential reads.
    ''' </summary>
    Private Function OpenSHX(ByVal sSHXfile As String) As Integer
        'open a SHX File and Header
        Dim myHandle As Integer

        FileOpen(3, sSHXfile, OpenMode.Binary, OpenAccess.Read)

        FileGet(3, SHPheader)
        myHandle = 3

        Return myHandle
    End Function
    ''' <summary>
    ''' Turns a value such as "1.5e+05" into "150000" by way of a Double. A value that cannot be
    ''' parsed is returned as given.
    ''' </summary>
    Private Function EvaluateStandardNotation(ByVal s As String)
        Try
            Dim sValue As String
            sValue = Convert.ToDouble(s).ToString
            Return sValue
        Catch
        End Try
        Return s
    End Function


    ''' <summary>
    ''' Converts an 8-digit YYYYMMDD value to DD/MM/YYYY. The value must survive a round trip
    ''' through ToLong unchanged, so text, blanks and values with a leading zero are returned as
    ''' they are.
    ''' </summary>
    Private Function ConvertFromDBFDate(ByVal sFieldValue As String)
        If pelritoUtils.ToLong(sFieldValue).ToString <> sFieldValue Or sFieldValue.Length <> 8 Then
            ' text or a short number stored in date field?
            Return sFieldValue
        End If
        sFieldValue = sFieldValue.Substring(6, 2) + "/" + sFieldValue.Substring(4, 2) + "/" + sFieldValue.Substring(0, 4)
        Return sFieldValue
    End Function
    ''' <summary>
    ''' Characters with no ASCII form become "?" in the conversion, and every "?" is then removed,
    ''' including question marks the text already had.
    ''' </summary>
    Private Function RemoveMXRubbishChar(ByVal sOriginal As String) As String
        Dim ascii As New System.Text.ASCIIEncoding()
        Dim UTF8bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sOriginal)
        Dim ASCIIbytes As Byte() = _
            System.Text.Encoding.Convert( _
                System.Text.Encoding.UTF8, _
                System.Text.Encoding.ASCII, _
                UTF8bytes)
        Dim myString As String = ascii.GetString(ASCIIbytes)
        myString = myString.Replace("?", "")
        Return myString
    End Function
    ''' <summary>
    ''' Parses one raw DBF record s into sJSON. The deletion flag is at index 0 and the fields
    ''' follow from index 1 at their declared widths. The result is comma-separated name:"value"
    ''' pairs without braces, ready for ConvertSHPtoJFL to embed, and SFOID receives the record's
    ''' FOID when one is found. Fields are taken in myDBFATP order, so that list must match the
    ''' header OpenDBF read.
    ''' </summary>
    Private Function LoadDBFentryintoJSON(ByVal s As String, ByVal myDBFATP As List(Of ExportHelper.FieldDefEntry), ByVal sFOIDfield As String, ByRef sJSON As String, ByRef SFOID As String) As Boolean


        Dim iStartPos As Integer = 1
        Dim sValue As String
        Dim myFieldEntry As ExportHelper.FieldDefEntry
        Dim bRubbishincontent As Boolean = False
        sJSON = ""
        SFOID = ""


        For Each myFieldEntry In myDBFATP

            sValue = ""
            ' The flag byte plus the widths must not exceed the record length read by
            ' ConvertSHPtoJFL, or Substring throws.
            sValue = s.Substring(iStartPos, myFieldEntry.iFieldLength)
            sValue = sValue.Trim()

            If (sValue.Contains(ChrW(0))) Then
                Dim iInPos As Integer
                iInPos = sValue.IndexOf(ChrW(0))
                If iInPos >= 0 Then
                    sValue = sValue.Substring(0, iInPos)
                End If
            End If

            ' allow the detction of faultily converted text units
            If sValue.StartsWith("SF") Then
                sValue = sValue
            End If

            'remove the em dash
            If (sValue.Contains("—")) Then
                sValue = sValue.Replace("—", "-")
            End If

            ' Kill em plain mystery
            If (sValue.Contains("â€")) Then
                sValue = sValue.Replace("â€", "-")
                sValue = RemoveMXRubbishChar(sValue)
            End If

            If (sValue.Contains(System.Environment.NewLine)) Then
                sValue = sValue.Replace(System.Environment.NewLine, "\n")
            End If
            If (sValue.Contains(ChrW(10))) Then
                sValue = sValue.Replace(ChrW(10), "\n")
            End If
            If (sValue.Contains(ChrW(13))) Then
                sValue = sValue.Replace(ChrW(13), "\n")
            End If

            ' Quotes, colons and braces are replaced because the pairs are built by plain
            ' concatenation: a stray double quote would end the value early, and the other
            ' characters act as delimiters in that hand-built text.
            If (sValue.Contains(Chr(34))) Then
                sValue = sValue.Replace(Chr(34), "''")
            End If


            If (sValue.Contains(":")) Then
                sValue = sValue.Replace(":", ";")
            End If

            If (sValue.Contains("’")) Then
                sValue = sValue.Replace("’", "'")
            End If
            If (sValue.Contains("Å" & ChrW(129))) Then
                sValue = sValue.Replace("Å" & ChrW(129), "A")
            End If
            If (sValue.Contains("{")) Then
                sValue = sValue.Replace("{", "(")
            End If
            If (sValue.Contains("}")) Then
                sValue = sValue.Replace("}", ")")
            End If

            If (sValue.Contains("í")) Then
                sValue = sValue.Replace("í", "i")
            End If

            'ensure expontantial notation is removed
            If (sValue.Contains("e+0")) Then
                sValue = EvaluateStandardNotation(sValue)
            End If

            'Assume that text is Ansi, so convert back to unicode by replacing letters
            ' with accents
            sValue = pelritoUtils.ReplaceExtendedChars(sValue)

            ' kick history out of everything
            If (pelritoUtils.ContainsUnicodeCharacter(sValue)) Then

                bRubbishincontent = True
                pelritoUtils.ShowError("Not ASCII Character:" + sValue)
            End If

            If myFieldEntry.sFieldName = "_FOID" Then
                'the foid field is sometimes carried with the rest of the fields
                SFOID = sValue

            ElseIf myFieldEntry.sFieldName.StartsWith("_") Then
                ' Ditch fields that start with _

            ElseIf myFieldEntry.sFieldName.ToLower = "daldarix" Then
                ' expand this to ward/site_name etc.
                SFOID = pelritoUtils.getCSVField(0, sValue, "/")
                ' A value of the form foid/ward\site_name-site_code is split into the FOID and
                ' three separate pairs. For example, "F1/North\Park-P7" gives FOID F1, ward North,
                ' site_name Park and site_code P7.
                Dim sSecPart As String = pelritoUtils.getCSVField(1, sValue, "/")
                Dim sWard As String = pelritoUtils.getCSVField(0, sSecPart, "\")
                Dim sRest As String = pelritoUtils.getCSVField(1, sSecPart, "\")
                Dim sSiteName As String = pelritoUtils.getCSVField(0, sRest, "-")
                Dim sSiteCode As String = pelritoUtils.getCSVField(1, sRest, "-")
                sJSON = sJSON + pelritoUtils.mkJSONpair("ward", sWard) + ","
                sJSON = sJSON + pelritoUtils.mkJSONpair("site_name", sSiteName) + ","
                sJSON = sJSON + pelritoUtils.mkJSONpair("site_code", sSiteCode) + ","

            Else
                ' Concatenate these items back into the json filed
                'ensuring that it is not the foid
                Dim bMapToSpecialSHPfoid As Boolean = False

                ' The configured FOID field always supplies the FOID. Unless
                ' _bDuplicateFOIDonImport is set, it is also left out of the attributes.
                If myFieldEntry.sFieldName.ToUpper = sFOIDfield.ToUpper Then
                    SFOID = sValue
                    If _bDuplicateFOIDonImport = False Then
                        'if this fold is FOID specified then remove it from the json
                        bMapToSpecialSHPfoid = True
                    End If

                End If


                If bMapToSpecialSHPfoid = False Then
                    ' correct data entries for undue e in date entries
                    If myFieldEntry.sFieldName.ToLower.Contains("date") And myFieldEntry.iFieldLength = 8 Then
                        ' Only fields whose name contains "date" and whose width is 8 are
                        ' converted back to DD/MM/YYYY.
                        sValue = ConvertFromDBFDate(sValue)
                    End If
                    sJSON = sJSON + myFieldEntry.sFieldName + ":""" + sValue + ""","
                End If
            End If


            ' Moves past this field's width to the first character of the next field.
            iStartPos = iStartPos + myFieldEntry.iFieldLength
        Next

        If bRubbishincontent = True Then
            pelritoUtils.ShowError("Error in line:" + SFOID + "    " + sJSON)
        End If


        ' Drops the trailing comma left by the last pair.
        If sJSON <> "" Then sJSON = sJSON.Substring(0, sJSON.Length - 1)

    End Function
    ''' <summary>
    ''' Reads the next SHX entry, which must be at the current SHX position, and converts the shape
    ''' it points to into WKT strings. Calling it once per DBF record keeps shapes and attributes in
    ''' step. It returns one entry for a point or a single-part shape, one per part for a multi-part
    ''' shape, and none for an empty or rejected shape. Lat/lng-looking points are projected through
    ''' quickLatLngtoENESRI.
    ''' </summary>
    Private Function ReadSHPGeom(ByVal hSHP As Integer, ByVal hSHX As Integer) As List(Of String)
        ' consider only case of single polygon per entity

        Dim SHX As SHXentry_type
        Dim SHP As SHPpoint_type
        Dim SHPL As SHPpolyLine_type

        Dim pos As Long
        Dim len As Integer
        Dim recnum As Integer
        Dim myElev As Double

        Dim erase_me As Boolean = False
        Dim lsDuplicates As New List(Of String)
        lsDuplicates.Clear()
        FileGet(hSHX, SHX)
        ' SHX offsets count 16-bit words, so doubling gives the byte position, and the +1 below
        ' turns it into VB's 1-based Seek position.
        pos = rboi(SHX.bigOffset) * 2 ' position in shp file from start , offset is 16bit words
        Seek(hSHP, pos + 1) ' file position starting at 0
        ' The first 28 bytes are read as a point record only to learn the shape type; polylines
        ' are re-read from the same position below.
        FileGet(hSHP, SHP)
        len = 8 + (rboi(SHP.bigRecLen) * 2)
        recnum = rboi(SHP.bigRecNum)

        'make sure we can read a polygon
        Dim bLoop As Boolean = False

        Select Case SHP.shapetype
            Case 0 ' empty
            ' Type 11 carries one Z double after x,y. Types 1 and 21 are read as 2D, and z stays
            ' 0. The result looks like "POINT(10 20 0)".
            Case 1, 11, 21 ' point
                Dim z As Double = 0
                If SHP.shapetype = 11 Then
                    FileGet(hSHP, z)
                End If

                If isLatLngPt(SHP.pt) = True Then
                    SHP.pt = quickLatLngtoENESRI(SHP.pt)
                End If


                ' a single point has been found
                lsDuplicates.Add("POINT(" & SHP.pt.x & " " & SHP.pt.y & " " & z & ")")

            ' Types 5, 15 and 25 become POLYGON; types 3, 13 and 23 become LINESTRING.
            Case 3, 5, 13, 15, 23, 25 ' poly, polyline
                ' works on polyline the same as 
                Dim bClosed As Boolean
                If SHP.shapetype = 5 Or SHP.shapetype = 15 Or SHP.shapetype = 25 Then
                    bClosed = True
                Else
                    bClosed = False
                End If


                Seek(hSHP, pos + 1)
                FileGet(hSHP, SHPL)
                ' Rejects negative counts, or counts whose parts and points would need more bytes
                ' than remain after this record's start. For example, 1 part and 100 points need 4
                ' + 1600 bytes.
                If SHPL.NumParts < 0 Or SHPL.NumPoints < 0 Or (CLng(SHPL.NumParts) * 4 + CLng(SHPL.NumPoints) * 16) > (LOF(hSHP) - pos) Then
                    MsgBox("Part/Point count " & SHPL.NumParts & "/" & SHPL.NumPoints & " Not Understood" & vbCrLf & "Pos " & CStr(pos) & "/" & CStr(LOF(hSHP)))
                    Return lsDuplicates
                End If
                Dim Parts(0 To SHPL.NumParts) As Integer
                Dim i As Integer
                For i = 0 To SHPL.NumParts - 1
                    FileGet(hSHP, Parts(i))
                Next
                ' read polygon & load as popint text consider 

                ' Assume just need to process the first part of the SHP
                If SHPL.NumParts = 1 Then

                    Dim pts(0 To SHPL.NumPoints) As pt2desri
                    Dim pt As New pelritoMaths.dPT3d(0, 0, 0)


                    ' Each point becomes an "x y z" triple with 7 and 3 decimals, all inside one
                    ' pair of parentheses, e.g. POLYGON(1.0000000 2.0000000 0.000,...).
                    Dim sWKT As String = ""
                    If (bClosed) Then
                        sWKT = "POLYGON("
                    Else
                        sWKT = "LINESTRING("

                    End If
                    Dim ptList As New List(Of pelritoMaths.dPT3d)

                    For i = 0 To SHPL.NumPoints - 1
                        FileGet(hSHP, pts(i))
                        If isLatLngPt(pts(i)) = True Then
                            pts(i) = quickLatLngtoENESRI(pts(i))
                        End If
                        ptList.Add(New pelritoMaths.dPT3d(pts(i).x, pts(i).y, 0))
                        pt.X += pts(i).x
                        pt.Y += pts(i).y
                    Next

                    ' Only types 13 and 15 have their Z block read: the Z range pair is skipped,
                    ' then one Z per point goes into the point list. Types 23 and 25 keep Z at 0.
                    If SHP.shapetype = 13 Or SHP.shapetype = 15 Then
                        ' read two dummy z vlaues
                        FileGet(hSHP, myElev)
                        FileGet(hSHP, myElev)
                        ' read Z value
                        For i = 0 To SHPL.NumPoints - 1
                            FileGet(hSHP, myElev)
                            ptList(i).Z = myElev
                        Next

                    End If

                    For Each pt3d In ptList
                        sWKT += pt3d.X.ToString("0.0000000") + " " + pt3d.Y.ToString("0.0000000") + " " + pt3d.Z.ToString("0.000") + ","
                    Next

                    sWKT = sWKT.TrimEnd(",")
                    If bClosed Then
                        sWKT += ")"
                    Else
                        sWKT += ")"
                    End If

                    If SHPL.NumPoints > 0 Then
                        pt.X = (pts(0).x + pts(SHPL.NumPoints - 1).x) / 2
                        pt.Y = (pts(0).y + pts(SHPL.NumPoints - 1).y) / 2
                    End If
                    If erase_me Then
                        lsDuplicates.Add("POINT(" & pt.X & " " & pt.Y & ")")
                    Else
                        lsDuplicates.Add(sWKT)
                    End If


                ElseIf SHPL.NumParts > 1 Then

                    Dim pts(0 To SHPL.NumPoints) As pt2desri
                    Dim sOutput As String = ""

                    ' Every part start must lie between 0 and the point count before any point is
                    ' read.
                    For i = 0 To SHPL.NumParts - 1
                        If Parts(i) < 0 Or Parts(i) > SHPL.NumPoints Then
                            MsgBox("Part index " & Parts(i) & " Not Understood" & vbCrLf & "Pos " & CStr(pos) & "/" & CStr(LOF(hSHP)))
                            Return lsDuplicates
                        End If
                    Next

                    'at the moment just bodge together the shape
                    For i = 0 To SHPL.NumParts - 1
                        Dim iStart, iEnd As Integer
                        If (bClosed) Then
                            sOutput = "POLYGON("
                        Else
                            sOutput = "LINESTRING("

                        End If
                        ' A part runs from its start index to one before the next part's start,
                        ' and the last part runs to the final point. For example, parts 0 and 4
                        ' with 10 points give points 0–3 and 4–9. Each part becomes its own 2D WKT
                        ' string.
                        iStart = Parts(i)
                        If i < (SHPL.NumParts - 1) Then
                            iEnd = Parts(i + 1) - 1
                        Else
                            iEnd = SHPL.NumPoints - 1
                        End If

                        For j = iStart To iEnd
                            FileGet(hSHP, pts(j))
                            If isLatLngPt(pts(j)) = True Then
                                pts(j) = quickLatLngtoENESRI(pts(j))
                            End If
                            sOutput += pts(j).x.ToString("0.0000000") + " " + pts(j).y.ToString("0.0000000") + ","
                        Next

                        sOutput = sOutput.TrimEnd(",")
                        If (bClosed) Then
                            sOutput += ")"
                        Else
                            sOutput += ")"
                        End If
                        lsDuplicates.Add(sOutput)
                    Next


                End If

            Case Else
                MsgBox("Type " & SHP.shapetype & " Not Understood" & vbCrLf & "Pos " & CStr(pos) & "/" & CStr(LOF(hSHP)))
                Return lsDuplicates
        End Select
        Return lsDuplicates
    End Function
    ''' <summary>
    ''' Returns sSHP with "_line" or "_area" changed to "_point" when that file exists, trying
    ''' "_line" first. Otherwise sSHP is returned unchanged.
    ''' </summary>
    Private Function swapSHPfile(ByVal sSHP As String) As String
        ' Used to change a line shp file to a corresponding centroid one if it has been creaed
        Dim sReturnValue As String
        sReturnValue = ""

        If (sSHP.Contains("_line")) Then
            sReturnValue = sSHP.Replace("_line", "_point")
            If System.IO.File.Exists(sReturnValue) Then
                Return sReturnValue
            End If
        End If
        If (sSHP.Contains("_area")) Then
            sReturnValue = sSHP.Replace("_area", "_point")
            If System.IO.File.Exists(sReturnValue) Then
                Return sReturnValue
            End If
        End If
        Return sSHP
    End Function
    ''' <summary>
    ''' True when the class has a form file at its configured path or a .JSN form under the
    ''' application's Forms folder.
    ''' </summary>
    Private Function FormExists(ByVal sClass As String) As Boolean
        Dim sFormFileName As String
        sFormFileName = pelritoUtils.GetFormFilePath(sClass)
        Dim bReturn As Boolean
        bReturn = False
        If (System.IO.File.Exists(sFormFileName)) Then Return True
        ' infact accept this if we have vanilla versions too
        Dim sAlternative As String
        sAlternative = pelritoUtils.getAppPath() + "\Forms\" + sClass + ".JSN"
        If (System.IO.File.Exists(sAlternative)) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Copies Templates\&lt;class&gt;.LYR into the export folder as &lt;class&gt;.lyr and returns
    ''' True. Returns False when the templates folder or the file is missing.
    ''' </summary>
    Private Function copyLYRifexist(ByVal sClass As String, ByVal sExportFolder As String) As Boolean

        Dim sLayerTemplateFolder As String
        sLayerTemplateFolder = pelritoUtils.GetMyDaldarixFormsFolder() + "\Templates"
        If (IO.Directory.Exists(sLayerTemplateFolder) = False) Then
            Return False
        End If
        Dim sLayerFullFile As String = sLayerTemplateFolder + "\" + sClass + ".LYR"
        If (IO.File.Exists(sLayerFullFile) = False) Then
            Return False
        End If
        Dim sTargetLayerFile As String = sExportFolder + "\" + sClass + ".lyr"
        pelritoUtils.CopyFile(sLayerFullFile, sTargetLayerFile)
        Return True

    End Function
    ''' <summary>
    ''' Copies the first .mxd that Directory.GetFiles returns from the templates folder, naming it
    ''' after the export folder: an export into ...\Job1 gets Job1.mxd.
    ''' </summary>
    Private Sub copyMXDTemplateifexist(ByVal sExportFolder As String)
        Dim sLayerTemplateFolder As String
        sLayerTemplateFolder = pelritoUtils.GetMyDaldarixFormsFolder() + "\Templates"
        If (IO.Directory.Exists(sLayerTemplateFolder) = False) Then
            Exit Sub
        End If
        Dim sMXDFiles As String()
        Dim sTargetFolderName As String
        sTargetFolderName = System.IO.Path.GetFileName(sExportFolder)

        sMXDFiles = Directory.GetFiles(sLayerTemplateFolder, "*.mxd")
        If (sMXDFiles.Length = 0) Then Exit Sub

        Dim sLayerFullFile As String = sMXDFiles(0)
        Dim sTargetLayerFile As String = sExportFolder + "\" + sTargetFolderName + ".mxd"
        pelritoUtils.CopyFile(sLayerFullFile, sTargetLayerFile)
    End Sub
    ''' <summary>
    ''' Exports every class listed in the JFL to its own DBF/SHP/SHX/PRJ set in sFolder and returns
    ''' the number of shape records written across all classes. Each class re-reads the whole JFL
    ''' from the start and picks out its own lines, so the file is scanned once per class. In auto
    ''' mode, classes without a form are skipped.
    ''' </summary>
    Public Function ConvertJFLtoSHP(ByVal sJFL As String, ByVal sFolder As String, ByVal bAutoMode As Boolean) As Integer
        'Open a DBF shap pair and write the details to them
        ' importantly sFolder is the folder to put the export in!
        Dim myDBFATP As New List(Of ExportHelper.FieldDefEntry)
        Dim sDBFLine As String
        Dim iRecLen, iPos As Integer

        Dim iDBFhandle As Integer = -1
        Dim iSHPhandle As Integer = -1
        Dim iSHXhandle As Integer = -1

        Dim sTarget As String
        Dim iLineCnt As Integer = 0     ' how many points did we write out?
        Dim myEndByte As Byte = 26
        Dim bLYRDone As Boolean = False

        ' 3D mode is only ever switched on, never back off, so it lasts for the life of this
        ' object.
        If pelritoUtils.GetConfigSetting("EXPORT3DSHP") = "1" Then
            _bExport3d = True
        End If

        If bAutoMode Then
            bLYRDone = True
        End If

        _myExportHelper.ReadJPGOptions(sFolder)

        ' Lets get a schema, an extent and a width
        Dim [myclass] As List(Of ExportHelper.ClassSummaryType)
        [myclass] = _myExportHelper.ExtractClassList(sJFL)
        Dim cs As ExportHelper.ClassSummaryType
        Dim sline As String
        Dim CopiedLayer As Boolean = False               'ensure layer file is only copied across once
        For Each cs In [myclass]

            Dim iCnt As Integer = 0
            Console.Write("Class contains" & cs.iCount)
            If (bAutoMode) Then
                'only export if the export form is present
                If FormExists(cs.sClass) = False Then Continue For

            End If
            If copyLYRifexist(cs.sClass, sFolder) = True Then
                CopiedLayer = True
            End If


            ' The files are created on the class's first line. A class with no matching lines
            ' therefore leaves no files, and its handles stay -1.
            Dim bCreatedFiles As Boolean = False    'set to true once a class is found, so that creation happens only once
            Dim myReader As New System.IO.StreamReader(sJFL)
            Do
                sline = myReader.ReadLine()

                If sline Is Nothing Then Exit Do
                ' just read where the class is the same!

                Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", sline)
                If (sClass <> "CADLayer_Line" And sClass <> "CADLayer_Point") Then
                    sClass = sClass
                End If


                If sClass = cs.sClass Then
                    iCnt = iCnt + 1
                    ' The header record count comes from the class summary, so it must agree with
                    ' the number of rows written below.
                    If bCreatedFiles = False Then
                        _myExportHelper.LoadFormDefinition(sClass, myDBFATP)
                        sTarget = sFolder + "\" + cs.sClass + ".DBF"
                        InitSHPHeader()
                        iDBFhandle = CreateDBF((IO.Path.ChangeExtension(sTarget, "DBF")), myDBFATP, cs.iCount)
                        iSHPhandle = CreateSHP((IO.Path.ChangeExtension(sTarget, "SHP")))
                        iSHXhandle = CreateSHX((IO.Path.ChangeExtension(sTarget, "SHX")))
                        CreatePRJ((IO.Path.ChangeExtension(sTarget, "PRJ")))
                        bCreatedFiles = True
                    End If

                    ' write some actual data into the file
                    sDBFLine = " " + BuildDBFLine(sline, myDBFATP)

                    ' Each row starts with a space, the dBASE flag for a live record, followed by
                    ' the fixed-width fields from BuildDBFLine.
                    If iDBFhandle <> -1 Then
                        FilePut(iDBFhandle, sDBFLine, , False) ' no pading or delimating
                    End If


                    ' Do the actual polygon
                    Dim sWKT As String
                    sWKT = pelritoUtils.ExtractJSONfield("_GEOM", sline)
                    ' Each line whose _GEOM is a POINT, POLYGON or LINESTRING adds one shape
                    ' record and one SHX entry. A line with any other geometry still gets its DBF
                    ' row but no shape.
                    If sWKT.StartsWith("POINT") Then
                        Dim myPt As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sWKT)
                        ' Record content lengths are in 16-bit words: a 2D point is 4 + 16 bytes =
                        ' 10 words, and the Z value adds 8 bytes = 4 words.
                        iRecLen = 10    'the size of the point in SHp file
                        If _bExport3d = True Then
                            iRecLen = iRecLen + 4
                        End If

                        iPos = OutputSHPPoint(iSHPhandle, iSHXhandle, myPt.X, myPt.Y, myPt.Z, iRecLen)
                        ' The byte offset is even because every record is a whole number of words,
                        ' so halving it gives the word offset exactly.
                        OutputSHXEntry(iSHXhandle, iPos / 2, iRecLen)
                        iLineCnt = iLineCnt + 1


                    ElseIf sWKT.StartsWith("POLYGON") Then

                        Dim ptlist As New List(Of pelritoMaths.dPT3d)

                        pelritoMaths.WKTtoPTS(sWKT, ptlist)
                        ' A single-point shape gets a second point 10 units up and to the right,
                        ' so the record has two points.
                        If ptlist.Count = 1 Then
                            ' on a single point entity split into two pts
                            ptlist.Add(New pelritoMaths.dPT3d(ptlist.First.X + 10, ptlist.First.Y + 10, ptlist.First.Z))
                        End If

                        Dim iLastPt As Integer = ptlist.Count - 1
                        ' The 44 fixed bytes plus 4 for the single part index make 48, then 16
                        ' bytes per point: 5 points give (48 + 80) / 2 = 64 words.
                        iRecLen = (48 + 16 * (iLastPt + 1)) / 2    ' in 16-bit words
                        ' Z adds the 16-byte range (8 words) plus 8 bytes (4 words) per point, so
                        ' 5 points add 8 + 20 = 28 words.
                        If _bExport3d Then
                            iRecLen = iRecLen + (8 + (4 * (iLastPt + 1)))
                        End If
                        iPos = OutputSHPPoly(iSHPhandle, iSHXhandle, ptlist, iLastPt, iRecLen, True)
                        OutputSHXEntry(iSHXhandle, iPos / 2, iRecLen)
                        iLineCnt = iLineCnt + 1
                    ElseIf (sWKT.StartsWith("LINESTRING")) Then
                        Dim ptlist As New List(Of pelritoMaths.dPT3d)
                        pelritoMaths.WKTtoPTS(sWKT, ptlist)
                        If ptlist.Count = 1 Then
                            ' on a single point entity split into two pts
                            ptlist.Add(New pelritoMaths.dPT3d(ptlist.First.X + 10, ptlist.First.Y + 10, ptlist.First.Z))
                        End If
                        Dim iLastPt As Integer = ptlist.Count - 1
                        iRecLen = (48 + 16 * (iLastPt + 1)) / 2    ' in 16-bit words
                        If _bExport3d Then
                            iRecLen = iRecLen + (8 + (4 * (iLastPt + 1)))
                        End If
                        iPos = OutputSHPPoly(iSHPhandle, iSHXhandle, ptlist, iLastPt, iRecLen, False)
                        OutputSHXEntry(iSHXhandle, iPos / 2, iRecLen)
                        iLineCnt = iLineCnt + 1
                    Else
                        iLineCnt = iLineCnt
                    End If
                End If
            Loop
            Console.WriteLine("Actually wrote:" + iCnt.ToString)

            'write end marker
            If iDBFhandle <> -1 Then
                ' The 26 byte closes the dBASE file after the last row. All three files are then
                ' closed, so the next class can reuse file numbers 1 to 3.
                FilePut(iDBFhandle, myEndByte)
            End If

            If iDBFhandle <> -1 Then
                FileClose(iDBFhandle)
                iDBFhandle = -1
            End If
            If iSHPhandle <> -1 Then
                FileClose(iSHPhandle)
                iSHPhandle = -1
            End If
            If iSHXhandle <> -1 Then
                FileClose(iSHXhandle)
                iSHXhandle = -1
            End If


            myReader.Close()
        Next

        ' The .mxd template is copied only when at least one class layer file was copied.
        If CopiedLayer Then
            copyMXDTemplateifexist(sFolder)
        End If
        Return iLineCnt


    End Function


    ''' <summary>
    ''' Turns a position into a whole percentage for the eProgress event; for example, record 50 of
    ''' 200 gives 25.
    ''' </summary>
    Private Sub FireProgress(ByVal iFPos As Integer, ByVal iFileLen As Integer)

        Dim iValue As Integer
        iValue = (iFPos * 100) / iFileLen
        RaiseEvent eProgress(iValue)


    End Sub

    ''' <summary>
    ''' Reads the mapping file as sections. A "source&gt;target" line opens a section, which is
    ''' accepted when its source matches sClass ignoring case. The "from:to" lines under an accepted
    ''' section are collected into _sAttributeMapping, which is cleared first. Returns the target of
    ''' the last matching section, or "" when none matches or the file is absent.
    ''' </summary>
    Private Function ReadAttributeMapping(ByVal sClass As String) As String
        'Read  a full file of mapping from one class to another
        _sAttributeMapping.Clear()

        Dim sFullFile As String = pelritoUtils.GetMyDaldarixDesktopDataFolder() + "\K-AttributeMapping.TXT"
        If (IO.File.Exists(sFullFile) = False) Then Return ""

        Dim slTextLines As List(Of String) = pelritoUtils.ReadAllLines(sFullFile)


        Dim bAccept As Boolean
        Dim sMapToFeature As String = ""

        For Each sLine As String In slTextLines

            If (sLine.Contains(">")) Then

                bAccept = False
                If pelritoUtils.getCSVField(0, sLine, ">").ToUpper.Trim = sClass.ToUpper Then
                    bAccept = True
                    sMapToFeature = pelritoUtils.getCSVField(1, sLine, ">").Trim
                End If
            Else
                If bAccept Then
                    If sLine.Contains(":") Then
                        _sAttributeMapping.Add(sLine)
                    End If
                End If
            End If
        Next

        Return sMapToFeature
    End Function
    ''' <summary>
    ''' Returns sClass when it has a form. Otherwise, if it contains an underscore, the last "_"
    ''' piece is tried with "s" added: "A_B_Lamp" tries "Lamps", which is returned when its form
    ''' exists. In every other case sClass comes back unchanged.
    ''' </summary>
    Private Function ValidateClassName(ByVal sClass As String) As String
        'Just check that this is a real class name that we can take!

        Dim sFormFileName As String
        sFormFileName = pelritoUtils.GetFormFilePath(sClass)
        If (System.IO.File.Exists(sFormFileName)) Then
            Return sClass
        End If
        ' one last chance for this to accept a plural
        If (sClass.Contains("_") = False) Then
            Return sClass
        End If

        Dim sLastPart As String
        sLastPart = pelritoUtils.getCSVField(pelritoUtils.getCharCount(sClass, "_"), sClass, "_")
        sLastPart = sLastPart + "s"
        sFormFileName = pelritoUtils.GetFormFilePath(sLastPart)
        If (System.IO.File.Exists(sFormFileName)) Then Return sLastPart

        Return sClass
    End Function

    Private Sub FindFullDalvelorFeatureName(ByVal sFeature As String)

    End Sub

    ''' <summary>
    ''' Keeps at most 8 characters of the class name for use as a FOID prefix.
    ''' </summary>
    Private Function Shortened(ByVal sClass As String) As String
        'Simply shorten a classname to 8 characters

        Dim sReturn As String
        sReturn = sClass
        If sReturn.Length > 8 Then
            sReturn = sReturn.Substring(0, 8)
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Sets sClass and sStyle from the record's feature-type field when that field has a value. A
    ''' value shorter than 3 characters is looked up in the mapping file first. That lookup through
    ''' ReadAttributeMapping also replaces _sAttributeMapping; the open DBF's field names were
    ''' already remapped, so only a later OpenDBF sees the change.
    ''' </summary>
    Private Sub UpdateFeatureType(ByVal sJSON As String, ByVal sFeatureTypeAsAttributeField As String, ByRef sClass As String, ByRef sStyle As String)
        'Look for how we will find the feature type - require two things:
        '1 and is it a full name or an abreibation
        '2 a class name

        ' do we need an attribute mao - a short to a long name?

        Dim sTest As String
        sTest = pelritoUtils.ExtractJSONfield(sFeatureTypeAsAttributeField, sJSON)

        If sTest = "" Then
            ' just ignore it continue my normal group
            Exit Sub
        End If

        If sTest.Length < 3 Then
            'dealing vwith an abreviation so find the real name to use
            Dim sMapping As String
            sMapping = ReadAttributeMapping(sTest)
            If sMapping <> "" Then sTest = sMapping

        End If
        'do we need to map this to a polygon too
        sClass = sTest
        sStyle = ExportHelper.FindAppropiateStyle((sClass), "")


    End Sub

    ''' <summary>
    ''' Keeps only the capital letters A to Z, e.g. "North West Team" gives "NWT". The result goes
    ''' into generated FOIDs.
    ''' </summary>
    Private Function JustCaps(ByVal sFullName As String) As String
        Dim sTempStr As String
        Dim sReturn As String
        Dim iSize As Integer
        sReturn = ""
        iSize = sFullName.Length
        For iCounter = 0 To iSize - 1
            sTempStr = sFullName.Substring(iCounter, 1)
            If sTempStr >= "A" And sTempStr <= "Z" Then
                sReturn = sReturn + sTempStr
            End If
        Next
        Return sReturn

    End Function


    ''' <summary>
    ''' Loads a feature shp into JFL
    ''' </summary>
    Public Function ConvertSHPtoJFL(ByVal sSHPfile As String, ByVal sJFL As String, ByVal sUser As String) As Boolean
        'Open a DBF shap pair and read it into a JFL file!
        Dim sFoid As String = ""
        ' Imports a shapefile set into a new JFL: a job header line, then one JSON line per
        ' geometry of each live DBF record. Returns False when the SHP file is missing or when an
        ' error is caught, and True otherwise.
        Dim sGeom As String = ""
        Dim sJSON As String = ""
        Dim sFormName As String = "NA"
        Dim sFeature As String = ""
        Dim myDBAttributeHash As New Dictionary(Of String, String)
        Dim myDBFATP As New List(Of ExportHelper.FieldDefEntry)
        Dim iSHPhandle As Integer = -1
        Dim iSHXhandle As Integer = -1
        Dim iDBFhandle As Integer = -1
        Dim iRecCnt, iReclen As Integer
        Dim i As Integer
        Dim iLineNo As Integer
        Dim iChecked As Integer = 0
        Dim iFOID As Long = pelritoUtils.GenerateStartingFOID()
        Dim sFoidField As String = pelritoUtils.GetConfigSetting("IMPORTCSVFOIDFIELD")
        Dim sStyle As String

        If pelritoUtils.GetConfigSetting("MAINTAINSHPLATLNG") = "1" Then
            _bMaintainLatLng = True
        End If

        ' OK so lets start the JFl export here ....
        Dim myWriter As New System.IO.StreamWriter(sJFL, False)
        myWriter.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), sUser, ""))

        ' The writer has already created sJFL, so a missing shapefile leaves a JFL holding only
        ' the header line.
        If (System.IO.File.Exists(sSHPfile) = False) Then
            myWriter.Close()
            Return False
        End If


        ' The class comes from IMPORTCSVFEATURE or, failing that, from the shapefile's name as
        ' checked by ValidateClassName.
        sFeature = pelritoUtils.GetConfigSetting("IMPORTCSVFEATURE")
        If (sFeature = "") Then
            ' assume that we just imported and we are going to allow the class to be derived from the shpfilename
            sFeature = System.IO.Path.GetFileNameWithoutExtension(sSHPfile)
            'test this is real (class) name
            sFeature = ValidateClassName(sFeature)
        End If

        ' Attributte mapping takes the source class and maps it to a destination class
        Dim sMapping As String
        ' This call also loads the field-name mappings for the class, which must happen before
        ' OpenDBF reads the field names.
        sMapping = ReadAttributeMapping(sFeature)
        If sMapping <> "" Then sFeature = sMapping  'remap the class that we may be looking for

        'Where does style come from
        Dim sFeatureTypeAsAttributeField As String
        sFeatureTypeAsAttributeField = pelritoUtils.GetConfigSetting("SHPFEATUREFIELD")
        ' A value of "NA" switches off per-record feature types.
        If sFeatureTypeAsAttributeField = "" Then
            sFeatureTypeAsAttributeField = "ITEM_TY_CO"
        End If


        Dim sRestyleAttributeField As String
        sRestyleAttributeField = ""

        ' Get the style set up to load up the JSON
        sStyle = ExportHelper.FindAppropiateStyle(sFeature, sRestyleAttributeField)
        ' Each record starts again from these file-level values, so a type found on one record
        ' does not carry into the next.
        Dim sFileFeature As String = sFeature
        Dim sFileStyle As String = sStyle

        Try
            iDBFhandle = OpenDBF(CompanionFile(sSHPfile, "DBF"), myDBFATP, iRecCnt, iReclen)

            iSHPhandle = OpenSHP(CompanionFile(sSHPfile, "SHP"))
            iSHXhandle = OpenSHX(CompanionFile(sSHPfile, "SHX"))

            Dim iFileCnt As Integer = 0
            For i = 0 To iRecCnt - 1
                iLineNo = i
                If iLineNo = 144025 Then
                    iLineNo = iLineNo
                End If
                ' Load DBF details
                Dim s, t As String
                ' The buffer holds exactly one record, including its deletion flag, so each read
                ' advances by one record.
                s = Space(iReclen)
                FileGet(iDBFhandle, s, , False)  'no pading or delimating
                t = ""
                LoadDBFentryintoJSON(s, myDBFATP, sFoidField, t, sFoid)

                ' Load SHP details
                Dim slSameFoids As List(Of String)


                ' The shape is read even for deleted records, so the SHX position stays in step
                ' with the DBF record just read.
                slSameFoids = ReadSHPGeom(iSHPhandle, iSHXhandle)
                ' "*" is the dBASE deletion flag.
                If s.StartsWith("*") Then Continue For   ' a record marked deleted

                ' find the feature type, the file's own unless this record names one
                sFeature = sFileFeature
                sStyle = sFileStyle
                If sFeatureTypeAsAttributeField <> "NA" Then
                    UpdateFeatureType(t, sFeatureTypeAsAttributeField, sFeature, sStyle)
                End If

                Dim iOccurrence As Integer = 0

                For Each sIndividualGeom As String In slSameFoids

                    sGeom = sIndividualGeom


                    ' A geometry without a FOID gets "ESRI-" plus the starting FOID plus the
                    ' number of lines already written, with the company capitals inserted when a
                    ' prefix is set; for example, start 5000 after 3 lines gives "ESRI-5003".
                    If sFoid = "" Then
                        sFoid = "ESRI-" & (iFOID + iFileCnt)
                        If _sFoidCompanyPrefix <> "" Then
                            sFoid = "ESRI-" & JustCaps(_sFoidCompanyPrefix) & "-" & (iFOID + iFileCnt)
                        End If
                    End If
                    ' In duplicate mode, a FOID taken from the data is prefixed with the shortened
                    ' class; for example, class "LampPost" and FOID "77" give "LampPost-77".
                    If _bDuplicateFOIDonImport = True And sFoid.StartsWith("ESRI-") = False Then
                        sFoid = Shortened(sFeature) + "-" + sFoid
                        ' if there are an array of items that were createdfor the same line
                        If iOccurrence > 0 Then
                            sFoid = sFoid + "-" + iOccurrence.ToString()
                        End If
                    End If

                    ' coonstruct the JSON for this entity ,sGeom, sStyle, sJSON
                    sJSON = "{" + ExportHelper.mkJSONpair("_CLASS", sFeature) + "," +
                            ExportHelper.mkJSONpair("_FOID", sFoid) + "," +
                            ExportHelper.mkJSONpair("_GEOM", sGeom) + "," +
                            ExportHelper.mkJSONpair("_STYLE", sStyle) + "," + t + "},"

                    If sRestyleAttributeField <> "" Then
                        ExportHelper.RestyleOnAttribute(sJSON, sRestyleAttributeField, sFeature)
                    End If

                    myWriter.WriteLine(sJSON)
                    ' The data FOID serves only the record's first geometry; later geometries of
                    ' the same record fall back to generated ESRI- ids.
                    sFoid = ""   ' just once
                    iFileCnt = iFileCnt + 1
                    iOccurrence = iOccurrence + 1
                Next

                FireProgress(i, iRecCnt)
            Next

            If iDBFhandle <> -1 Then
                FileClose(iDBFhandle)
                iDBFhandle = -1
            End If
            If iSHPhandle <> -1 Then
                FileClose(iSHPhandle)
                iSHPhandle = -1
            End If
            If iSHXhandle <> -1 Then
                FileClose(iSHXhandle)
                iSHXhandle = -1
            End If
            iChecked = iChecked + iRecCnt
            myWriter.Close()
            Return True
        Catch ex As Exception
            ' iLineNo is the zero-based index of the record being read when the error happened.
            pelritoUtils.ShowError(ex.Message + " at line " & iLineNo)
            If iDBFhandle <> -1 Then FileClose(iDBFhandle)
            If iSHPhandle <> -1 Then FileClose(iSHPhandle)
            If iSHXhandle <> -1 Then FileClose(iSHXhandle)
            myWriter.Close()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes a form definition for the DBF beside sSHPfile: a default Point header line, then one
    ''' Text field per DBF field with its width, skipping names that start with "_". Field names
    ''' pass through any mappings that an earlier import on this object left in _sAttributeMapping.
    ''' Returns True.
    ''' </summary>
    Public Function ConvertDBFtoFormDefinition(ByVal sSHPfile As String, ByVal sForm As String) As Boolean

        ' Marks the DBF file and writes the fields in the format of a definition file that can be dropped into Forms directory
        Dim myDBFATP As New List(Of ExportHelper.FieldDefEntry) 'containing the list of fields in the SHP file
        Dim iDBFhandle As Integer = -1                          ' the dbf handle containing th CSV file
        Dim iRecLen, iEntity As Integer                         ' stuff for the dbf read but not used

        'open the file to receive the field definitions
        Dim myWriter As New System.IO.StreamWriter(sForm)

        ' Gte a list of fields we can expect in the DBF
        iDBFhandle = OpenDBF(CompanionFile(sSHPfile, "DBF"), myDBFATP, iEntity, iRecLen)
        ' Only the field list is needed, so the DBF is closed at once.
        If iDBFhandle <> -1 Then
            FileClose(iDBFhandle)
            iDBFhandle = -1
        End If

        ' Write the default form definition lines
        myWriter.WriteLine("{FeatureType:""Point"",FeatureStyling:""Yellow,1"",Preview:"""",FeatureShortName:""""},")
        myWriter.WriteLine("[")

        ' List all the fields, but ignore those preceded with an underscore
        For Each mField As ExportHelper.FieldDefEntry In myDBFATP
            If mField.sFieldName.StartsWith("_") Then Continue For
            Dim sLine As String = "{FieldName:""" + mField.sFieldName + """,FieldType:""Text"",FieldLength:""" & mField.iFieldLength & """},"
            myWriter.WriteLine(sLine)
        Next
        myWriter.WriteLine("]")
        myWriter.Close()
        Return True

    End Function

    ''' <summary>
    ''' Set a setting followed by true or false and see if we recognuse the setting and call the rigth procedure
    ''' </summary>
    Public Function SetSetting(ByVal sSetting As String, ByVal sTo As String)


        ' Only three keys are recognised, compared exactly and case-sensitively. CREATEINSUBFOLDER
        ' can only switch subfolder creation off, with "False". DUPLICATEFOIDONIMOPRT can only
        ' switch FOID duplication on, with "True". COMPANYNAME sets the FOID prefix. Any other key
        ' is ignored.
        If sSetting = "CREATEINSUBFOLDER" Then
            If sTo = "False" Then
                _bCreateInSubFolder = False
            End If
        End If

        If sSetting = "DUPLICATEFOIDONIMOPRT" Then
            If sTo = "True" Then
                _bDuplicateFOIDonImport = True
            End If
        End If
        If sSetting = "COMPANYNAME" Then
            _sFoidCompanyPrefix = sTo
        End If

    End Function

End Class
