' Stand-in for the host application's plug-in type library SAFPluginNET, which is not to be had:
' the members that the plug-in implements and its host calls.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFPluginNET

    Public Enum SAFPluginTypeEnum
        lngSAFExportPlugin = 2
    End Enum

    ''' <summary>What a plug-in assembly offers and how its plug-ins are created.</summary>
    Public Interface ISAFPluginNET
        Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.lngEnglish) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

    Public Interface ISAFPlugin
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface

    Public Interface ISAFImportExportNET
        Inherits ISAFPlugin
        WriteOnly Property Callback As ISAFCallback
        Property Properties As ISAFParams
        ReadOnly Property ImportFileMask As String
        Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean
        Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object
    End Interface

End Namespace
