' Wraps a Microsoft.VisualBasic.Collection behind IFFCollection, giving derived collections keyed
' and positional storage. Positions are 1-based as in that Collection, and keys match without
' regard to letter case.
Imports SeldaNix.ffInterfaces

Public MustInherit Class ffCollectionBase
    Implements IFFCollection
    Dim m_oCol As Microsoft.VisualBasic.Collection

#Region "Generic methods"
    Public Sub New()
        m_oCol = New Microsoft.VisualBasic.Collection
    End Sub

    Public Function Add(ByVal Key As String, ByVal Value As Object) As Object Implements IFFCollection.Add
        ' A key already present throws ArgumentException; otherwise the value is appended, so the
        ' item at Count is the one just added.
        m_oCol.Add(Value, Key)
        Return m_oCol.Item(m_oCol.Count())
    End Function

    Public Function Add(ByVal Value As Object) As Object Implements IFFCollection.Add
        m_oCol.Add(Value)
        Return m_oCol.Item(m_oCol.Count())
    End Function

    Public Function Count() As Integer Implements IFFCollection.Count
        Return m_oCol.Count()
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IFFCollection.GetEnumerator
        Return m_oCol.GetEnumerator()
    End Function

    Public Function Item(ByVal index As Integer) As Object Implements IFFCollection.Item
        Return m_oCol.Item(index)
    End Function

    Public Function Item(ByVal key As String) As Object Implements IFFCollection.Item
        Return m_oCol.Item(key)
    End Function

    ''' <summary>
    ''' Both Remove overloads return Nothing; an unknown key or index throws from the underlying
    ''' Collection.
    ''' </summary>
    Public Function Remove(ByVal Key As String) As Object Implements IFFCollection.Remove
        m_oCol.Remove(Key)
    End Function

    Public Function Remove(ByVal index As Integer) As Object Implements IFFCollection.Remove
        m_oCol.Remove(index)
    End Function

    Public Sub Clear() Implements IFFCollection.Clear
        ' Walks backward so each index removed still exists as the count shrinks.
        For i As Integer = m_oCol.Count To 1 Step -1
            m_oCol.Remove(i)
        Next
    End Sub
#End Region

End Class
