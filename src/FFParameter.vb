''' <summary>
''' Holds one name/value pair for a parameter list. The default constructor leaves both Nothing.
''' </summary>
Public Class FFParameter
    Dim m_Name As String
    Dim m_Value As Object

    Public Sub New()
        'default constructor
    End Sub
    Public Sub New(ByVal name As String, ByVal value As Object)
        m_Name = name
        m_Value = value
    End Sub

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object so any value can be carried, including Nothing.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return m_Value
        End Get
        Set(ByVal Value As Object)
            m_Value = Value
        End Set
    End Property

End Class
