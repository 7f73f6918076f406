' Stand-in for the host application's record object: the rows of a query run by SqliteConnect.
Imports Mellaria.SAF.SAFTypeLibNET

Friend Class SqliteObject
    Implements ISAFObject

    Private ReadOnly Connect As ISAFConnect
    Private ReadOnly Rows As DataView
    Private Position As Integer

    Friend Sub New(ByVal Connect As ISAFConnect, ByVal Table As DataTable)
        Me.Connect = Connect
        Rows = New DataView(Table)
    End Sub

    Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return Connect
        End Get
    End Property

    ''' <summary>The named field of the current row; past the last row this raises.</summary>
    Default Public ReadOnly Property Item(ByVal Name As String) As Object Implements ISAFObject.Item
        Get
            Dim Value As Object = Rows(Position)(Name)
            Return If(IsDBNull(Value), Nothing, Value)
        End Get
    End Property

    Public ReadOnly Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
        Get
            Return Item(Name)
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return Rows.Count
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return Position >= Rows.Count
        End Get
    End Property

    ''' <summary>A DataView row filter, which reads the host's filter expressions as written.</summary>
    Public Property Filter As String Implements ISAFObject.Filter
        Get
            Return Rows.RowFilter
        End Get
        Set(ByVal Value As String)
            Rows.RowFilter = Value
            Position = 0
        End Set
    End Property

    Public Sub FirstRec() Implements ISAFObject.FirstRec
        Position = 0
    End Sub

    Public Sub NextRec() Implements ISAFObject.NextRec
        Position += 1
    End Sub

End Class
