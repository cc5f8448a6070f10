' Stand-in for the host program's SDK (namespace Mellaria.SAF.SAFParamsTypeLib): the params tree.
' Each entry has a value and named children; keys ignore case and keep their order.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(Key As String) As Boolean
        Default Property Item(Key As String) As Object
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Public Value As Object
        Public ReadOnly Children As New List(Of KeyValuePair(Of String, SAFParams))

        ''' <summary>The child named Key, made when Create is set and it is missing.</summary>
        Public Function Child(Key As String, Create As Boolean) As SAFParams
            For Each kv In Children
                If String.Equals(kv.Key, Key, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
            Next
            If Not Create Then Return Nothing
            Dim c As New SAFParams
            Children.Add(New KeyValuePair(Of String, SAFParams)(Key, c))
            Return c
        End Function

        Public Function Exists(Key As String) As Boolean Implements ISAFParams.Exists
            Return Child(Key, False) IsNot Nothing
        End Function

        Default Public Property Item(Key As String) As Object Implements ISAFParams.Item
            Get
                Dim c = Child(Key, False)
                Return If(c Is Nothing, Nothing, c.Value)
            End Get
            Set(v As Object)
                Child(Key, True).Value = v
            End Set
        End Property
    End Class

End Namespace
