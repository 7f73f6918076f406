' Stand-in for the host application's parameter library SAFParamsTypeLib, which is not to be had:
' a set of values kept by path.
Namespace SAFParamsTypeLib

    Public Interface ISAFParams
    End Interface

    Public Module SAFParams

        Private Class ParamsSet
            Implements ISAFParams
            Public ReadOnly Values As New Dictionary(Of String, Object)
        End Class

        Public Function CreateParams() As ISAFParams
            Return New ParamsSet
        End Function

        ''' <summary>The value kept under Path; Nothing where none is.</summary>
        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Path As String()) As Object
            Get
                Dim Value As Object = Nothing
                DirectCast(Params, ParamsSet).Values.TryGetValue(String.Join("\", Path), Value)
                Return Value
            End Get
            Set(ByVal Value As Object)
                DirectCast(Params, ParamsSet).Values(String.Join("\", Path)) = Value
            End Set
        End Property

    End Module

End Namespace
