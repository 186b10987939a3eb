' Contract implemented by ffCollectionBase; inheriting IEnumerable lets For Each run over any
' implementer. Declared Friend, so it is visible only within this assembly.
Namespace ffInterfaces
Friend Interface IFFCollection
    Inherits System.Collections.IEnumerable

    Function Add(ByVal sKey As String, ByVal oValue As Object) As Object
    Function Add(ByVal oValue As Object) As Object
    Function Remove(ByVal index As Integer) As Object
    Function Remove(ByVal sKey As String) As Object
    Function Count() As Integer
    Sub Clear()
    Function Item(ByVal index As Integer) As Object
    Function Item(ByVal key As String) As Object

End Interface
End Namespace
