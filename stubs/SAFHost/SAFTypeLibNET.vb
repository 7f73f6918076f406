' Stand-in for the host application's type library SAFTypeLibNET, which is not to be had: the
' members that the plug-in calls, declared from their callers.
Namespace SAFTypeLibNET

    ''' <summary>lng* name the host's plug-in languages; saflng* index UIstrings' text columns.</summary>
    Public Enum SAFLanguageEnum
        lngEnglish = 0
        lngLatvian = 1
        lngLithuanian = 2
        saflngENG = 3
        saflngEST = 4
        saflngRUS = 5
    End Enum

    Public Enum MsgBoxStyleEnum
        vbOKOnly = 0
        vbYesNo = 4
        vbQuestion = 32
        vbExclamation = 48
    End Enum

    Public Enum SAFMsgBoxResult
        safOK = 1
        safYes = 6
        safNo = 7
    End Enum

    ''' <summary>Progress notices; the plug-in also passes 1 by number when an export ends.</summary>
    Public Enum enuSAFNotifies
        safNotifyForward = 2
        safNotifyMax = 3
        safNotifyStep = 4
    End Enum

    Public Enum SAFRecordSetType
        safReadOnly = 1
        safForwardOnly = 8
    End Enum

    Public Enum SQLExecuteEnum
        safSQLReply = 1
    End Enum

    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As MsgBoxStyleEnum, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As SAFMsgBoxResult
        Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Text As String, ByVal Value As Object)
    End Interface

    ''' <summary>A connection to the company database.</summary>
    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFConnect
        ReadOnly Property UserID As Integer
        ''' <summary>Runs a query; its rows are read through the returned object.</summary>
        Function InitObject(ByVal SQL As String, ByVal Table As String, ByVal Key As String, ByVal Order As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject
        ''' <summary>Runs a statement; an SQL error raises.</summary>
        Function ExecuteSQL(ByVal SQL As String, ByVal Mode As SQLExecuteEnum) As Boolean
        Function GetOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Cached As Boolean) As Object
        Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Cached As Boolean) As Object
    End Interface

    ''' <summary>The rows of a query, read one at a time. A NULL field reads as Nothing.</summary>
    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        Default ReadOnly Property Item(ByVal Name As String) As Object
        ReadOnly Property Field(ByVal Name As String) As Object
        ReadOnly Property Count As Integer
        ReadOnly Property EOF As Boolean
        ''' <summary>Narrows the rows to those matching the expression.</summary>
        Property Filter As String
        Sub FirstRec()
        Sub NextRec()
    End Interface

End Namespace
