''' <summary>
''' An attribute class to add meta information for documentation.
''' </summary>
<AttributeUsage(AttributeTargets.All)> _
Public Class DocumentationAttribute
    Inherits Attribute

    ''' <summary>
    ''' Fields left unset stay Nothing, so code reading the attribute must handle missing values.
    ''' </summary>
    Private m_sAuthor As String
    Private m_sDate As String
    Private m_sComment As String
    Private m_sRevision As String

    ''' <summary>
    ''' Values come only through named arguments such as Documentation(Author:=..., Revision:=...),
    ''' so each property needs a public setter.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The author of the component
    ''' </summary>
    Public Property Author() As String
        Get
            Return m_sAuthor
        End Get
        Set(ByVal Value As String)
            m_sAuthor = Value
        End Set
    End Property

    ''' <summary>
    ''' The creation date of the component
    ''' </summary>
    Public Property CreationDate() As String
        Get
            Return m_sDate
        End Get
        Set(ByVal Value As String)
            ' Kept as free text; no date format is parsed or checked.
            m_sDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The revision history of the component
    ''' </summary>
    Public Property Revision() As String
        Get
            Return m_sRevision
        End Get
        Set(ByVal Value As String)
            m_sRevision = Value
        End Set
    End Property

    ''' <summary>
    ''' Additional comment like "Gamma version"
    ''' </summary>
    Public Property Comment() As String
        Get
            Return m_sComment
        End Get
        Set(ByVal Value As String)
            m_sComment = Value
        End Set
    End Property


End Class
