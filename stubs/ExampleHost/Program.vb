' Stand-in for the host application, which is not to be had: it loads the plug-in, hands it a
' callback and the company database, and runs the export, as the host does.
' Usage: ExampleHost database output [language], e.g. saflngEST. A database file that does not
' exist yet is made from SampleReport.txt.
Module Program

    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 2 Then
            Console.WriteLine("Usage: ExampleHost database output [language]")
            Return 1
        End If
        Dim Language As SAFLanguageEnum = SAFLanguageEnum.lngEnglish
        If Args.Length > 2 Then Language = CType([Enum].Parse(GetType(SAFLanguageEnum), Args(2), True), SAFLanguageEnum)

        Dim Factory As ISAFPluginNET = New Mellaria.SAF.SAFFPReportExpNET.DefaultPlugin
        Dim Info As IPluginTypeInfoNET = Factory.PluginTypes().First(Function(Offer) Offer.SupportedSAFTypes.Contains("FPReport"))
        Dim Plugin As ISAFImportExportNET = Factory.CreatePlugin(Info.ClassName.Substring(Info.ClassName.LastIndexOf("."c) + 1), Language)
        Console.WriteLine(ParamsValue(Plugin.Properties, {"FileMask"}))
        Plugin.Callback = New ConsoleCallback

        Dim NewDatabase As Boolean = Not File.Exists(Args(0))
        Dim Connect As New SqliteConnect(Args(0))
        If NewDatabase Then Connect.LoadData(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleReport.txt"))
        ' The plug-in works with Windows paths, as its Windows host hands them.
        Plugin.ExportData(Connect.InitObject("select * from fpreport", "", "", "", SAFRecordSetType.safReadOnly), Nothing, Path.GetFullPath(Args(1)).Replace("/", "\"))
        Return 0
    End Function

    ''' <summary>Shows messages and progress on the console; a Yes/No question reads its answer.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        Public Function MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As MsgBoxStyleEnum, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Text)
            If (Style And MsgBoxStyleEnum.vbYesNo) <> MsgBoxStyleEnum.vbYesNo Then Return SAFMsgBoxResult.safOK
            Console.Write("[y/N] ")
            Dim Answer As String = Console.ReadLine()
            Return If(Answer IsNot Nothing AndAlso Answer.Trim().StartsWith("y", StringComparison.OrdinalIgnoreCase), SAFMsgBoxResult.safYes, SAFMsgBoxResult.safNo)
        End Function

        Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) Implements ISAFCallback.Notify
            If Not String.IsNullOrWhiteSpace(Text) Then Console.WriteLine(Text)
        End Sub

    End Class

End Module
