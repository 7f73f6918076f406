' Serves as the plugin entry point that advertises and builds one export plugin, FPExp:
' construction loads the SAF strings, PluginTypes describes FPExp, and CreatePlugin builds it by
' name while setting the global language.
Option Compare Text
Option Explicit On
Option Strict On

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class DefaultPlugin
    Implements ISAFPluginNET

    Private Sub Class_Initialize_Renamed()
        LoadSAFStrings
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Function ISAFPluginNET_CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.lngEnglish) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        ' The shared language is set before the name is checked, so a call with an unknown name
        ' still changes it.
        gSAFLanguage = Language
        Dim Plugin As ISAFImportExportNET = Nothing
        ' Option Compare Text makes this match case-insensitive, so "fpexp" also builds FPExp; any
        ' other name returns Nothing.
        Select Case Name
            Case NameOf(FPExp)
                Plugin = New FPExp
        End Select
        Return Plugin
    End Function
    Private Function ISAFPluginNET_PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        ' Each call builds a fresh set holding the single FPExp entry.
        Dim ret As New HashSet(Of IPluginTypeInfoNET)
        Dim FPExpInfo As IPluginTypeInfoNET = New PluginTypeInfoNET
        With FPExpInfo
            .ClassName = "SAFFPReportExpNET.FPExp"
            .ClassToReplace = "SAFFPImpExp.FPExp"
            .PluginType = SAFPluginTypeEnum.lngSAFExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("FPReport")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.lngEnglish, "SAF XBLR export (ZIP)")
            .Description.Add(SAFLanguageEnum.lngLatvian, "SAF e-aruande eksport (ZIP)")
            .Description.Add(SAFLanguageEnum.lngLithuanian, "SAF XBLR export (ZIP)")
        End With
        ret.Add(FPExpInfo)
        Return ret
    End Function
End Class
