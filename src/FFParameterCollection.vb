''' <summary>
''' Narrows the inherited Add overloads to FFParameter so callers add typed parameters; keys and
''' insertion order are kept by ffCollectionBase.
''' </summary>
Public Class FFParameterCollection
    Inherits ffCollectionBase

#Region "Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Methods overloading"
    Public Function Add(ByVal key As String, ByVal value As FFParameter) As FFParameter
        Return MyBase.Add(key, value)
    End Function
    Public Function Add(ByVal value As FFParameter) As FFParameter
        Return MyBase.Add(value)
    End Function
#End Region

End Class
