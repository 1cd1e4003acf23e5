' Translates named conversion settings into private option flags and the FOID company prefix on
' the partial JFLtoASCII class, and declares the delegate type for progress messages.
Option Explicit On
Option Strict On

Imports pelritoDesktopCoordSys.modCoordSys
Imports System.Data.SQLite
Imports pelrito.MXD.modMXD
Imports Ionic.Zip
Imports pelrito.pelritoPostGIS.modPostGIS
Imports DBASEReaders.modDB

Partial Public Class JFLtoASCII

   ''' <summary>
   ''' Flags are only ever set to True, and only when the value is exactly "True" (case-sensitive),
   ''' so this method never switches an option back off; unrecognised setting names are ignored.
   ''' </summary>
   Public Sub SetConversionSetting(ByVal sSetting As String, ByVal sValue As String)
        If sSetting = "IGNOREDXFTEXT" Then
            If sValue = "True" Then _bIgnoreDXFText = True
        End If

        If sSetting = "EXPORTTOFORMSPEC" Then
            If sValue = "True" Then _bExportToFormSpec = True
        End If

        If sSetting = "APPENDDXFGEOMTYPE" Then
            If sValue = "True" Then _bAPPENDDXFGEOMTYPE = True
        End If

        If sSetting = "SINGLECADLAYER" Then
            If sValue = "True" Then _bUseSingleCADLayer = True
        End If

        If sSetting = "REMOVECSVSPACES" Then
            If sValue = "True" Then _bRemoveCSVFieldNameSpaces = True
        End If

        If sSetting = "DUPLICATEFOID" Then
            If sValue = "True" Then _bDuplicateFOIDonImport = True
        End If

        If sSetting = "TIDYLAYERNAME" Then
            If sValue = "True" Then _bRemove2DLayerPrefix = True
        End If

        ' "IIS" enables both FOID duplication and CSV name-space removal whatever its value, then
        ' stores the value as the prefix.
        If sSetting = "IIS" Then
            _bDuplicateFOIDonImport = True
            _bRemoveCSVFieldNameSpaces = True
            _sFoidCompanyPrefix = sValue
        End If

        ' Settings apply in call order, so the last COMPANYNAME or IIS call decides the prefix.
        If sSetting = "COMPANYNAME" Then
            _sFoidCompanyPrefix = sValue
        End If

    End Sub

    Public Delegate Sub eProgressEventHandler(ByVal sMSG As String)

End Class
