' Looks up error messages, reports errors through two events and logs them to a text file or a
' database table. CacheErrors loads the error-code rows, and the two message lookups call it on
' first use. ThrowFFCustomError builds an FFException from those lookups and raises FFCustomError,
' sending its own failures to FFRunTimeError. WriteToFile calls ArchiveLogFile to rotate or create
' the log, appends the entry, then appends a checksum line from GetCheckSum. Both logging paths do
' nothing until their Enable property is set, and both swallow their own exceptions.
Imports System.IO
Imports System.Text

Public Class _Error

#Region "Variable Definition"
    'Events
    Public Event FFRunTimeError(ByVal ex As Exception)
    Public Event FFCustomError(ByVal ex As FFException)

    ''' <summary>
    ''' Used both to load the error codes and to write log rows; set by the constructor and never
    ''' replaced.
    ''' </summary>
    Dim m_db As DatabaseWrapper
    ''' <summary>
    ''' Nothing until CacheErrors succeeds; afterwards holds the current language's rows plus, when
    ''' that language is not ENG, the English rows.
    ''' </summary>
    Dim m_ErrorCodes As DataTable

    ''' <summary>
    ''' Both logging flags start False, so WriteToFile and WriteToDB return at once until enabled.
    ''' </summary>
    Dim m_isTextLoggingOn As Boolean
    Dim m_isDBLoggingOn As Boolean
    ''' <summary>
    ''' Taken from the first cached row; keeps its previous value when the procedure returns no
    ''' rows.
    ''' </summary>
    Dim m_CurrentLanguage As String = ""

    ''' <summary>
    ''' Size in bytes (5 × 1024 × 1024) above which ArchiveLogFile moves the log aside.
    ''' </summary>
    Const FIVEMB As Long = 5242880 '5mb
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Does not touch the database; the error codes load lazily on the first message lookup.
    ''' </summary>
    Public Sub New(ByVal db As DatabaseWrapper)
        m_db = db
    End Sub
#End Region

#Region "Public Properties"
    Public Property EnableTextLogging() As Boolean
        Get
            Return m_isTextLoggingOn
        End Get
        Set(ByVal Value As Boolean)
            m_isTextLoggingOn = Value
        End Set
    End Property

    Public Property EnableDBLogging() As Boolean
        Get
            Return m_isDBLoggingOn
        End Get
        Set(ByVal Value As Boolean)
            m_isDBLoggingOn = Value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Fetch all error codes from the table.
    ''' </summary>
    Public Sub CacheErrors()
        Try
            Dim dt As DataTable
            Dim selectedCriteria = New FFParameterCollection()
            selectedCriteria.Add("@Type", New FFParameter("@Type", "Error"))
            Dim iReturnValue As Int32

            ' Only the first result table is kept, and the lookups below filter it by its Code,
            ' Type and Language columns.
            m_ErrorCodes = m_db.ExecuteSPWithResults("objUTLGetFromfsLanguage", selectedCriteria, iReturnValue, CommandBehavior.Default).Tables(0)

            If m_ErrorCodes.Rows.Count > 0 Then
                ' The first row decides the current language; a DBNull language becomes "" through
                ' StripNull.
                m_CurrentLanguage = StripNull(m_ErrorCodes.Rows(0)("Language"))
            End If

            ' English rows are appended so GetEnglishErrorMsg finds a description when the
            ' procedure returned another language; for ENG in any letter case nothing is appended.
            If m_CurrentLanguage.ToUpper <> "ENG" Then
                dt = m_db.GetTable("fsLanguage", "Type = 'Error' AND Language = 'ENG'", "*")
                For Each dr As DataRow In dt.Rows
                    m_ErrorCodes.ImportRow(dr)
                Next
            End If

        Catch ex As Exception
            ' A partial cache would report defined codes as undefined, so it is dropped and loaded
            ' again on the next lookup. The caller gets the cause.
            m_ErrorCodes = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Write exception to text file
    ''' </summary>
    Public Sub WriteToFile(ByVal ex As String, _
                            Optional ByVal fileName As String = "FFErrorLog.log", _
                            Optional ByVal errorExists As String = "")

        ' Checked before any file work, so with logging off the log file is never created or
        ' rotated.
        If m_isTextLoggingOn = False Then Exit Sub

        Try
            Dim log As String

            ' Runs first so the size check sees the file before this entry is added; a newly
            ' created log starts with the do-not-modify header.
            ArchiveLogFile(fileName)
            If TypeOf (ex) Is String Then
                log = "Time       : " & Now.ToString & vbCrLf & _
                      "Message    : " & ex & vbCrLf & _
                      "Stack Trace: " & errorExists & vbCrLf
            End If


            Dim fs As FileStream
            ' Covers a failure that ArchiveLogFile swallowed; a file created here has no header.
            If File.Exists(Environment.CurrentDirectory & "\" & fileName) = False Then
                fs = File.Create(Environment.CurrentDirectory & "\" & fileName)
                fs.Close()
            End If

            ' Each write leaves the log read-only, so the attribute is cleared before opening it
            ' for append.
            File.SetAttributes(Environment.CurrentDirectory & "\" & fileName, FileAttributes.Normal)
            fs = File.Open(Environment.CurrentDirectory & "\" & fileName, FileMode.Append)
            Dim content() As Byte = New UTF8Encoding(True).GetBytes(log)
            fs.Write(content, 0, content.Length)

            ' Computed after the entry is written, so the checksum reflects the stream length
            ' including this entry.
            content = New UTF8Encoding(True).GetBytes(GetCheckSum(fs))
            fs.Write(content, 0, content.Length)

            fs.Close()
            File.SetAttributes(Environment.CurrentDirectory & "\" & fileName, FileAttributes.ReadOnly)

        Catch ex2 As Exception
            'Eat it.. there is no sense in throwing exception here.
        End Try
    End Sub

    ''' <summary>
    ''' Write exception to text file
    ''' </summary>
    Public Sub WriteToFile(ByVal ex As Exception, _
                            Optional ByVal fileName As String = "FFErrorLog.log", _
                            Optional ByVal errorExists As String = "")

        If m_isTextLoggingOn = False Then Exit Sub

        Try
            Dim eCast As FFException
            Dim log As String

            ArchiveLogFile(fileName)
            ' FFException entries record the code, both messages and the number, with errorExists
            ' on the Stack Trace line; other exceptions use their own message and stack trace and
            ' ignore errorExists.
            If TypeOf (ex) Is FFException Then
                eCast = DirectCast(ex, FFException)
                log = "Time           : " & Now.ToString & vbCrLf & _
                      "Error code     : " & eCast.ErrorCode.ToString & vbCrLf & _
                      "English        : " & eCast.Message & vbCrLf & _
                      "Foreign        : " & eCast.AlternateMessage & vbCrLf & _
                      "Error Number   : " & eCast.ErrorNumber.ToString & vbCrLf & _
                      "Stack Trace    : " & errorExists & vbCrLf
            Else
                log = "Time       : " & Now.ToString & vbCrLf & _
                      "Message    : " & ex.Message & vbCrLf & _
                      "Stack Trace: " & ex.StackTrace & vbCrLf

            End If

            Dim fs As FileStream
            If File.Exists(Environment.CurrentDirectory & "\" & fileName) = False Then
                fs = File.Create(Environment.CurrentDirectory & "\" & fileName)
                fs.Close()
            End If

            File.SetAttributes(Environment.CurrentDirectory & "\" & fileName, FileAttributes.Normal)
            fs = File.Open(Environment.CurrentDirectory & "\" & fileName, FileMode.Append)
            Dim content() As Byte = New UTF8Encoding(True).GetBytes(log)
            fs.Write(content, 0, content.Length)

            ' Same trailer as the string overload: "####", the encoded length, then a blank line.
            content = New UTF8Encoding(True).GetBytes(GetCheckSum(fs))
            fs.Write(content, 0, content.Length)

            fs.Close()
            File.SetAttributes(Environment.CurrentDirectory & "\" & fileName, FileAttributes.ReadOnly)

        Catch ex2 As Exception
            'Eat it.. there is no sense in throwing exception here.
        End Try
    End Sub
    ''' <summary>
    ''' gets the checksum of logged file
    ''' </summary>
    Private Function GetCheckSum(ByVal fs As FileStream) As String
        Dim length As String = fs.Length.ToString
        Dim checkSum As Object
        ' Numeric addition stored back as text: the digit count plus 4 for the "####" prefix. A
        ' 1234-byte stream gives 1234 + 4 + 4 = 1242, the length once "####" and four letters
        ' follow.
        length = CInt(length) + length.Length + 4
        For i As Integer = 0 To length.Length - 1
            ' checkSum starts as Nothing, and the first concatenation treats it as "".
            checkSum += ReplaceNumberByCharacter(length.Chars(i))
        Next
        ' For 1242 the trailer is "####wuqu" followed by two line breaks.
        checkSum = "####" + checkSum
        checkSum = checkSum + vbCrLf + vbCrLf

        Return CStr(checkSum)
    End Function
    ''' <summary>
    ''' Replaces a number with corresponding character
    ''' </summary>
    Private Function ReplaceNumberByCharacter(ByVal c As Char) As String
        ' Maps each decimal digit to a lowercase letter, 0 to y down to 9 to g, stepping back two
        ' letters each time; only digits reach it, since its input is the text of a non-negative
        ' length.
        Select Case c
            Case "0"
                Return "y"
            Case "1"
                Return "w"
            Case "2"
                Return "u"
            Case "3"
                Return "s"
            Case "4"
                Return "q"
            Case "5"
                Return "o"
            Case "6"
                Return "m"
            Case "7"
                Return "k"
            Case "8"
                Return "i"
            Case "9"
                Return "g"
        End Select
    End Function
    ''' <summary>
    ''' archives logfile if size exceeds the specified limit
    ''' </summary>
    Private Sub ArchiveLogFile(ByVal filename As String)
        ' Any failure is swallowed, and WriteToFile carries on with whatever file exists.
        Try
            Dim info As New FileInfo(Environment.CurrentDirectory & "\" & filename)
            If info.Exists Then
                ' A 6,000,000-byte log is over 5,242,880 and is rotated; a log of exactly
                ' 5,242,880 bytes is not.
                If info.Length > FIVEMB Then
                    ' Only one archive is kept, and an older one is replaced. It kept the read-only
                    ' attribute of the log it was moved from, which File.Delete refuses on Windows.
                    If File.Exists(Environment.CurrentDirectory & "\" & filename + ".Archive") Then
                        File.SetAttributes(Environment.CurrentDirectory & "\" & filename + ".Archive", FileAttributes.Normal)
                        File.Delete(Environment.CurrentDirectory & "\" & filename + ".Archive")
                    End If
                    ' FileInfo.MoveTo throws when the destination exists, which is why any old
                    ' archive is deleted first.
                    info.MoveTo(Environment.CurrentDirectory & "\" & filename + ".Archive")

                    Dim fs As FileStream = File.Create(Environment.CurrentDirectory & "\" & filename)
                    Dim byteArray() As Byte = Text.Encoding.UTF8.GetBytes("DO NOT MODIFY THE CONTENTS OF THIS FILE!!" + _
                                            vbCrLf + "------------------------------------------" + vbCrLf + vbCrLf)
                    fs.Write(byteArray, 0, byteArray.Length)
                    fs.Close()
                End If
            Else
                ' A missing log is created here with the header, so WriteToFile's own create step
                ' normally finds it present.
                Dim fs As FileStream = info.Create
                Dim byteArray() As Byte = Text.Encoding.UTF8.GetBytes("DO NOT MODIFY THE CONTENTS OF THIS FILE!!" + _
                                            vbCrLf + "------------------------------------------" + vbCrLf + vbCrLf)
                fs.Write(byteArray, 0, byteArray.Length)
                fs.Close()
            End If
        Catch ex As Exception
            'Eat it
        End Try
    End Sub

    ''' <summary>
    ''' Write exception to sys log table
    ''' </summary>
    Public Sub WriteToDB(ByVal ex As Exception)

        If m_isDBLoggingOn = False Then Exit Sub

        Try
            Dim params As New FFParameterCollection()
            Dim iReturnValue As Int32

            ' The same fields as WriteToFile; those an exception lacks are stored as NULL.
            If TypeOf (ex) Is FFException Then
                Dim eCast As FFException = DirectCast(ex, FFException)
                params.Add("@ErrorCode", New FFParameter("@ErrorCode", eCast.ErrorCode))
                params.Add("@ForeignMessage", New FFParameter("@ForeignMessage", eCast.AlternateMessage))
                params.Add("@ErrorNumber", New FFParameter("@ErrorNumber", eCast.ErrorNumber))
            Else
                params.Add("@ErrorCode", New FFParameter("@ErrorCode", DBNull.Value))
                params.Add("@ForeignMessage", New FFParameter("@ForeignMessage", DBNull.Value))
                params.Add("@ErrorNumber", New FFParameter("@ErrorNumber", DBNull.Value))
            End If
            ' Added for every exception; StackTrace is Nothing for an exception that was never
            ' thrown.
            params.Add("@Message", New FFParameter("@Message", ex.Message))
            params.Add("@StackTrace", New FFParameter("@StackTrace", ex.StackTrace))

            ' The returned data and iReturnValue are ignored; any database failure is swallowed
            ' below.
            m_db.ExecuteSPWithResults("objUTLInsertfsErrorLog", params, iReturnValue, CommandBehavior.Default)

        Catch ex2 As Exception
            'Eat it.. there is no sense in throwing exception here.
        End Try
    End Sub

    ''' <summary>
    ''' Throw a runtime error event, mainly for system related exception 
    ''' </summary>
    Public Sub ThrowFFRunTimeError(ByVal ex As Exception)
        ' With no handler attached the call does nothing.
        RaiseEvent FFRunTimeError(ex)
    End Sub

    ''' <summary>
    ''' Throw a custom error event, mainly for data related exception.
    ''' </summary>
    Public Sub ThrowFFCustomError(ByVal errorCode As Int32, _
                                  Optional ByVal errorNumber As Int32 = -9999, _
                                  Optional ByVal message As String = "", _
                                  Optional ByVal innerEx As Exception = Nothing)

        Dim custEx As FFException
        Dim flgCustomErrorIsThrown As Boolean
        Try
            ' An empty message is replaced by the English description, which runs CacheErrors on
            ' first use.
            If message = "" Then message = GetEnglishErrorMsg(errorCode)

            If innerEx IsNot Nothing Then
                custEx = New FFException(message, innerEx)
            Else
                custEx = New FFException(message)
            End If
            custEx.ErrorCode = errorCode
            custEx.ErrorNumber = errorNumber
            ' Looked up in the current language; under ENG it equals the English description
            ' unless the caller supplied its own message.
            custEx.AlternateMessage = GetAlternateErrorMsg(errorCode)
            custEx.Language = m_CurrentLanguage

            Try
                ' Nothing is thrown here unless a handler throws; with no handler the method
                ' simply returns. An FFException from a handler is flagged so the outer Catch
                ' rethrows it to the caller.
                RaiseEvent FFCustomError(custEx)
            Catch ex As FFException
                flgCustomErrorIsThrown = True
                Throw ex
            End Try
        Catch ex2 As Exception
            ' Any other failure, such as a cache load error or a handler throwing another
            ' exception type, goes to FFRunTimeError instead of reaching the caller.
            If flgCustomErrorIsThrown Then
                Throw ex2
            Else
                RaiseEvent FFRunTimeError(ex2)
            End If
        End Try
    End Sub
#End Region

#Region "Private Methods"
    Private Function GetEnglishErrorMsg(ByVal errorCode As Int32) As String
        Dim dr As DataRow
        ' Loads the cache on first use. If loading fails, its exception reaches ThrowFFCustomError.
        If m_ErrorCodes Is Nothing Then CacheErrors()
        ' Only the first matching row is used; the code is inserted as plain digits, so the filter
        ' is well formed for any Int32, negatives included.
        For Each dr In m_ErrorCodes.Select("Code = " & errorCode.ToString & " and Type = 'ERROR' and Language = 'ENG'")
            Return dr("Description")
        Next

        ' For code 42 with no English row this returns "Undefined error code 42" plus a hint
        ' naming the current language.
        Return "Undefined error code " & errorCode.ToString & vbCrLf & _
                "Check if Error code is populated in fsLanguage for Language = '" _
                & m_CurrentLanguage & "'"
    End Function

    ''' <summary>
    ''' Same lookup as GetEnglishErrorMsg but for m_CurrentLanguage; with no declared return type
    ''' the Description comes back as Object.
    ''' </summary>
    Private Function GetAlternateErrorMsg(ByVal errorCode As Int32)
        Dim dr As DataRow
        If m_ErrorCodes Is Nothing Then CacheErrors()
        For Each dr In m_ErrorCodes.Select("Code = " & errorCode.ToString & " and Type = 'ERROR' and Language = '" & m_CurrentLanguage & "'")
            Return dr("Description")
        Next

        Return "Undefined error code." & errorCode.ToString & vbCrLf & _
               "Check if Error code is populated in fsLanguage for the current language setting(" & m_CurrentLanguage & ")"
    End Function

    ''' <summary>
    ''' Only DBNull is replaced; Nothing and every other value come back unchanged.
    ''' </summary>
    Private Function StripNull(ByVal content As Object, _
                                Optional ByVal ReplaceWith As Object = "") As Object
        If content Is DBNull.Value Then
            Return ReplaceWith
        Else
            Return content
        End If
    End Function
#End Region

End Class
