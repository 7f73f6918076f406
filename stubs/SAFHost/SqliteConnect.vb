' Stand-in for the host application's database connection, whose server (Microsoft SQL Server) is
' not to be had: the given SQL runs on a SQLite file through Mono's own provider, and options are
' kept in its table safoption.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET

Public Class SqliteConnect
    Implements ISAFConnect

    Private ReadOnly Connection As SqliteConnection

    ''' <summary>Opens the file, made when missing, and lays schema.sql in it when it holds none.</summary>
    Public Sub New(ByVal FileName As String)
        Connection = New SqliteConnection("Data Source=" & FileName)
        Connection.Open()
        Using Command = NewCommand("select count(*) from sqlite_master where name='fpreport'", {})
            If CLng(Command.ExecuteScalar()) = 0 Then
                Using Reader As New StreamReader(GetType(SqliteConnect).Assembly.GetManifestResourceStream("schema.sql"))
                    Execute(Reader.ReadToEnd())
                End Using
            End If
        End Using
    End Sub

    Public Property UserID As Integer = 1 Implements ISAFConnect.UserID

    Public ReadOnly Property Parent As ISAFConnect Implements ISAFConnect.Parent
        Get
            Return Me
        End Get
    End Property

    ''' <summary>Runs a statement whose "?" marks take Values in order.</summary>
    Public Sub Execute(ByVal SQL As String, ByVal ParamArray Values() As Object)
        Using Command = NewCommand(SQL, Values)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the rows of a data file: "@table col|col|..." names the table and columns of the
    ''' lines below it, each a row of "|"-separated values, \N for NULL; "#" starts a comment.
    ''' </summary>
    Public Sub LoadData(ByVal FileName As String)
        Dim Insert As String = ""
        For Each Line As String In File.ReadAllLines(FileName)
            If Line.StartsWith("@") Then
                Dim Parts() As String = Line.Substring(1).Split(" "c)
                Dim Columns() As String = Parts(1).Split("|"c)
                Insert = "insert into " & Parts(0) & " (" & String.Join(",", Columns) & ") values (" &
                    String.Join(",", Columns.Select(Function(Column) "?")) & ")"
            ElseIf Line.Trim() <> "" AndAlso Not Line.StartsWith("#") Then
                Execute(Insert, Line.Split("|"c).Select(Function(Value) If(Value = "\N", Nothing, Value)).ToArray())
            End If
        Next
    End Sub

    Public Function ExecuteSQL(ByVal SQL As String, ByVal Mode As SQLExecuteEnum) As Boolean Implements ISAFConnect.ExecuteSQL
        Execute(Adapt(SQL))
        Return True
    End Function

    Public Function InitObject(ByVal SQL As String, ByVal Table As String, ByVal Key As String, ByVal Order As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFConnect.InitObject
        Dim Rows As New DataTable
        Using Command = NewCommand(Adapt(SQL), {}), Reader = Command.ExecuteReader()
            For I As Integer = 0 To Reader.FieldCount - 1
                Rows.Columns.Add(Reader.GetName(I), GetType(Object))
            Next
            Dim Values(Reader.FieldCount - 1) As Object
            While Reader.Read()
                Reader.GetValues(Values)
                Rows.Rows.Add(Values)
            End While
        End Using
        Return New SqliteObject(Me, Rows)
    End Function

    Public Function GetOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Cached As Boolean) As Object Implements ISAFConnect.GetOption
        Using Command = NewCommand("select value from safoption where userid=? and section=? and name=?", {UserID, Section, Name})
            Dim Value As Object = Command.ExecuteScalar()
            Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Value)
        End Using
    End Function

    Public Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Cached As Boolean) As Object Implements ISAFConnect.GetUserOption
        Return GetOption(UserID, Section, Name, DefaultValue, Cached)
    End Function

    Private Function NewCommand(ByVal SQL As String, ByVal Values() As Object) As SqliteCommand
        Dim Command As New SqliteCommand(SQL, Connection)
        For Each Value As Object In Values
            Command.Parameters.Add(New SqliteParameter With {.Value = If(Value, DBNull.Value)})
        Next
        Return Command
    End Function

    ''' <summary>Rewrites the SQL Server forms that SQLite lacks, and nothing else.</summary>
    Private Shared Function Adapt(ByVal SQL As String) As String
        SQL = Regex.Replace(SQL, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        SQL = Regex.Replace(SQL, "\byear\s*\(([^()]*)\)", "cast(strftime('%Y',$1) as integer)", RegexOptions.IgnoreCase)
        ' delete x from t x where ... becomes delete from t as x where ...
        SQL = Regex.Replace(SQL, "^\s*delete\s+(\w+)\s+from\s+(\w+)\s+\1\b", "delete from $2 as $1", RegexOptions.IgnoreCase)
        ' update x set x.c=... from t x, u ... becomes update t as x set c=... from u ...
        Dim Found As Match = Regex.Match(SQL, "^\s*update\s+(\w+)\s+set\s+(.*?)\s+from\s+(\w+)\s+\1\s*,(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Found.Success Then
            Dim TableAlias As String = Found.Groups(1).Value
            SQL = "update " & Found.Groups(3).Value & " as " & TableAlias & " set " &
                Regex.Replace(Found.Groups(2).Value, "(^|,)\s*" & TableAlias & "\.", "$1", RegexOptions.IgnoreCase) &
                " from" & Found.Groups(4).Value
        End If
        Return SQL
    End Function

End Class
