''' <summary>
''' Orders records by their four unsigned key words, K0 first, which is the order the chunk sort and
''' the merge rely on; SameKey tests whether all four words are equal.
''' </summary>
Public NotInheritable Class HashRecComparer
    Implements IComparer(Of HashRec)

    Public Shared ReadOnly Instance As New HashRecComparer

    Public Function Compare(ByVal a As HashRec, ByVal b As HashRec) As Integer _
        Implements IComparer(Of HashRec).Compare

        If a.K0 <> b.K0 Then Return If(a.K0 < b.K0, -1, 1)
        If a.K1 <> b.K1 Then Return If(a.K1 < b.K1, -1, 1)
        If a.K2 <> b.K2 Then Return If(a.K2 < b.K2, -1, 1)
        If a.K3 <> b.K3 Then Return If(a.K3 < b.K3, -1, 1)
        Return 0
    End Function

    Public Shared Function SameKey(ByVal a As HashRec, ByVal b As HashRec) As Boolean
        Return a.K0 = b.K0 AndAlso a.K1 = b.K1 AndAlso a.K2 = b.K2 AndAlso a.K3 = b.K3
    End Function

End Class
