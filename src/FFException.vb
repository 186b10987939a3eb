''' <summary>
''' Exception raised through _Error.ThrowFFCustomError, which fills ErrorCode, ErrorNumber,
''' AlternateMessage and Language after construction; _Error.WriteToFile and WriteToDB read them
''' back when logging. Each property reads and writes its own field with no checks, and the three
''' constructors pass straight to ApplicationException.
''' </summary>
Public Class FFException
    Inherits ApplicationException

    ''' <summary>
    ''' Stays 0 when never set; ThrowFFCustomError stores -9999 here unless its caller passes a
    ''' number.
    ''' </summary>
    Dim m_ErrorNumber As Int32
    Dim m_ErrorCode As Int32
    Dim m_AlternateMessage As String
    Dim m_CurrentLanguage As String

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.new(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.new(message, inner)
    End Sub

    Public Property ErrorNumber() As Int32
        Get
            Return m_ErrorNumber
        End Get
        Set(ByVal Value As Int32)
            m_ErrorNumber = Value
        End Set
    End Property

    Public Property ErrorCode() As Int32
        Get
            Return m_ErrorCode
        End Get
        Set(ByVal Value As Int32)
            m_ErrorCode = Value
        End Set
    End Property

    Public Property AlternateMessage() As String
        Get
            Return m_AlternateMessage
        End Get
        Set(ByVal Value As String)
            m_AlternateMessage = Value
        End Set
    End Property

    Public Property Language() As String
        Get
            Return m_CurrentLanguage
        End Get
        Set(ByVal Value As String)
            m_CurrentLanguage = Value
        End Set
    End Property
End Class
