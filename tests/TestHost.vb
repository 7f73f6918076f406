''' <summary>
''' Plays the host's part in a test: a new database holding the sample report, the plug-in made
''' by DefaultPlugin, a callback that keeps the messages, and AllRoles.xsd beside the executable
''' for a packaged export only.
''' </summary>
Friend Class TestHost
    Implements ISAFCallback, IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Database As SqliteConnect
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The answer to a Yes/No question.</summary>
    Public Answer As SAFMsgBoxResult = SAFMsgBoxResult.safYes
    Public Shared ReadOnly AllRoles As String = Path.Combine(My.Application.Info.DirectoryPath, "AllRoles.xsd")

    Public Sub New(Optional ByVal Packaged As Boolean = False)
        Directory.CreateDirectory(Folder)
        Database = New SqliteConnect(FilePath("company.db"))
        Database.LoadData(Path.Combine(My.Application.Info.DirectoryPath, "stubs", "SampleReport.txt"))
        If Packaged Then
            File.Copy(Path.Combine(My.Application.Info.DirectoryPath, "stubs", "AllRoles.xsd"), AllRoles, True)
        Else
            File.Delete(AllRoles)
        End If
    End Sub

    Public Function FilePath(ByVal Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    ''' <summary>Exports to report.zip in Folder, handing the path with "\" as a Windows host does.</summary>
    Public Sub Export(Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.lngEnglish)
        Dim Plugin As ISAFImportExportNET = DirectCast(New DefaultPlugin, ISAFPluginNET).CreatePlugin("FPExp", Language)
        Plugin.Callback = Me
        Plugin.ExportData(Database.InitObject("select * from fpreport", "", "", "", SAFRecordSetType.safReadOnly), Nothing, FilePath("report.zip").Replace("/", "\"))
    End Sub

    Public Function MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As MsgBoxStyleEnum, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Text)
        Return If((Style And MsgBoxStyleEnum.vbYesNo) = MsgBoxStyleEnum.vbYesNo, Answer, SAFMsgBoxResult.safOK)
    End Function

    Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) Implements ISAFCallback.Notify
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(AllRoles)
        Directory.Delete(Folder, True)
    End Sub

End Class
