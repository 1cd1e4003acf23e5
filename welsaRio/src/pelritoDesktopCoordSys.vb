Namespace Global.pelritoDesktopCoordSys

    Public Class DesktopCoordSysConverter
        Inherits pelrito.UKCoordSys

        ' The .DAT file's name gives the system; for OSTN the file is the shift grid itself.
        Public Sub New(ByVal sDatFile As String)
            Dim sName As String = System.IO.Path.GetFileName(sDatFile)
            Dim iSystem As Integer = 4
            If sName.Contains("OSTN") Then
                iSystem = 1
            ElseIf sName.Contains("Irish Grid") Then
                iSystem = 2
            ElseIf sName.Contains("ITM") Then
                iSystem = 3
            ElseIf sName.Contains("UTM") Then
                iSystem = 5
            End If
            SetCoordSystem(iSystem, sDatFile)
        End Sub
    End Class

    Public Module modCoordSys
        ' The converter for the GPSCOORDSYS setting's .DAT file; Nothing when the setting is empty.
        Private Function NewGPSCoordSysConverter() As DesktopCoordSysConverter
            Dim sGPSPROJ As String = pelritoUtils.GetConfigSetting("GPSCOORDSYS")
            If sGPSPROJ = "" Then Return Nothing
            Return New DesktopCoordSysConverter(pelritoUtils.GetMyDaldarixFolder() + "\Resources\" + sGPSPROJ + ".DAT")
        End Function

        Public Function quickENtoLatLng(ByVal dENZ As pelritoMaths.dPT3d) As pelritoMaths.dPT3d
            'used to do conversion bit at a time
            Static myENLLCoordSysConverter As DesktopCoordSysConverter = Nothing
            Dim dLong As Double
            Dim dLat As Double
            Dim dAlt As Double
            Dim dReturn As New pelritoMaths.dPT3d(0, 0, 0)

            If myENLLCoordSysConverter Is Nothing Then
                myENLLCoordSysConverter = NewGPSCoordSysConverter()
                If (myENLLCoordSysConverter Is Nothing) Then
                    Return dReturn
                End If
            End If
            myENLLCoordSysConverter.ENZtoLatLngAlt(dENZ.X, dENZ.Y, dENZ.Z, dLat, dLong, dAlt)
            dReturn.X = dLong
            dReturn.Y = dLat
            dReturn.Z = dAlt
            Return dReturn
        End Function

        ' The reverse of quickENtoLatLng: X = longitude, Y = latitude, Z = altitude in; grid E, N, Z
        ' out. With a WGS84 GPSCOORDSYS the point is returned unchanged.
        Public Function quickLatLngtoEN(ByVal dLLZ As pelritoMaths.dPT3d) As pelritoMaths.dPT3d
            Static myLLENCoordSysConverter As DesktopCoordSysConverter = Nothing
            Dim dEasting As Double
            Dim dNorthing As Double
            Dim dAlt As Double
            Dim dReturn As New pelritoMaths.dPT3d(0, 0, 0)

            If myLLENCoordSysConverter Is Nothing Then
                If pelritoUtils.GetConfigSetting("GPSCOORDSYS").Contains("WGS84") Then
                    'dont change lat/lng
                    Return dLLZ
                End If
                myLLENCoordSysConverter = NewGPSCoordSysConverter()
                If (myLLENCoordSysConverter Is Nothing) Then
                    Return dReturn
                End If
            End If
            myLLENCoordSysConverter.LatLngAlttoENZ(dLLZ.Y, dLLZ.X, dLLZ.Z, dEasting, dNorthing, dAlt)
            dReturn.X = dEasting
            dReturn.Y = dNorthing
            dReturn.Z = dAlt
            Return dReturn
        End Function
    End Module

    Public Module MapFile
        ' Form fields from data-dictionary lines "FieldName",type,... for ConvertTXTtoFormDefinition.

        ' "FieldName",text,length,...
        Public Function DDFTextField(ByVal sLine As String, ByVal sFieldName As String) As String
            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
            sFieldDefn = sFieldDefn & "FieldType:""" & "Text" & ""","
            sFieldDefn = sFieldDefn & "FieldLength:""" & pelritoUtils.getCSVField(2, sLine, ",").Trim & ""","
            Return sFieldDefn
        End Function

        ' "FieldName",numeric,decimals,...; the dictionary gives no width, so 10 is used.
        Public Function DDFNumericField(ByVal sLine As String, ByVal sFieldName As String) As String
            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
            sFieldDefn = sFieldDefn & "FieldType:""" & "Numeric" & ""","
            sFieldDefn = sFieldDefn & "FieldLength:""" & "10" & ""","
            sFieldDefn = sFieldDefn & "FieldDecimals:""" & pelritoUtils.getCSVField(2, sLine, ",").Trim & ""","
            Return sFieldDefn
        End Function

        ' Dates default to today ("!D"), as ConvertSPREADSHEETtoFormDefinition writes them.
        Public Function DDFDateField(ByVal sLine As String, ByVal sFieldName As String) As String
            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
            sFieldDefn = sFieldDefn & "FieldType:""" & "Date/Time" & ""","
            sFieldDefn = sFieldDefn & "FieldDefault:""" & "!D" & ""","
            Return sFieldDefn
        End Function

        Public Function DDFSectionField(ByVal sLine As String, ByVal sFieldName As String) As String
            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
            sFieldDefn = sFieldDefn & "FieldType:""" & "Section" & ""","
            Return sFieldDefn
        End Function

        Public Function DDFPhotoField(ByVal sLine As String, ByVal sFieldName As String) As String
            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
            sFieldDefn = sFieldDefn & "FieldType:""" & "Photo" & ""","
            Return sFieldDefn
        End Function

        ' The menu's items are the lines after lines(0), the menu line itself. They are removed
        ' here up to a blank line or a line whose second column is a field or geometry type,
        ' which are left for the caller.
        Public Function DDFListField(ByVal sLine As String, ByVal sFieldName As String, ByVal lines As List(Of String)) As String
            Dim sEntries As String = ""
            While lines.Count > 1
                Dim sItem As String = lines(1).Trim
                Dim sType As String = pelritoUtils.getCSVField(1, sItem, ",").Replace("""", "").Trim
                If sItem = "" Then Exit While
                If {"text", "numeric", "date", "caption", "menu", "filename", "point", "line", "area"}.Contains(sType) Then Exit While
                sEntries = sEntries & pelritoUtils.getCSVField(0, sItem, ",").Replace("""", "").Trim & ","
                lines.RemoveAt(1)
            End While
            Dim sFieldDefn As String = "FieldName:""" & sFieldName & ""","
            sFieldDefn = sFieldDefn & "FieldType:""" & "List" & ""","
            sFieldDefn = sFieldDefn & "ListEntries:""" & sEntries.Trim(","c) & ""","
            Return sFieldDefn
        End Function
    End Module

End Namespace
