Imports System.IO
Imports Xunit

' The log tests change the process's current directory, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs against the database of scripts/db.sh, which loads tests/TestData.sql (ENG and FRA rows).
''' </summary>
Public Class ErrorTests
    Implements IDisposable

    Shared ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("SELDANIX_DB")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random temporary
    ''' directory and its own log path.
    ''' </summary>
    ReadOnly m_OldDirectory As String = Environment.CurrentDirectory
    ReadOnly m_Directory As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly m_Log As String = Path.Combine(m_Directory, "FFErrorLog.log")

    ''' <summary>
    ''' WithEvents wires the Handles methods below, and that wiring follows the field when a test
    ''' assigns a new _Error to it.
    ''' </summary>
    WithEvents m_Error As New _Error(New DatabaseWrapper(ConnectionString))
    Dim m_Custom As FFException
    Dim m_RunTime As Exception

    Public Sub New()
        Directory.CreateDirectory(m_Directory)
        Environment.CurrentDirectory = m_Directory
    End Sub

    ''' <summary>
    ''' The old directory is restored before the temporary one is deleted. Attributes are reset
    ''' because the log is left read-only, which would stop the delete.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_OldDirectory
        For Each file As String In Directory.GetFiles(m_Directory)
            IO.File.SetAttributes(file, FileAttributes.Normal)
        Next
        Directory.Delete(m_Directory, True)
    End Sub

    ''' <summary>
    ''' These fields stay Nothing unless the matching event fires, and the tests assert on that.
    ''' </summary>
    Private Sub OnCustomError(ByVal ex As FFException) Handles m_Error.FFCustomError
        m_Custom = ex
    End Sub

    Private Sub OnRunTimeError(ByVal ex As Exception) Handles m_Error.FFRunTimeError
        m_RunTime = ex
    End Sub

    ''' <summary>
    ''' The last checksum line must encode the file's length up to its end, as _Error writes it.
    ''' </summary>
    Private Function LastEntryHasChecksum() As Boolean
        ' The expected checksum is computed from the file length minus 4.
        Dim length As Long = New FileInfo(m_Log).Length - 4
        ' Each decimal digit of that length picks the character at that position in the ten-letter
        ' string, so a length of 1234 uses positions 1, 2, 3 and 4.
        Dim code As String = String.Concat(length.ToString().Select(Function(c) "ywusqomkig"(AscW(c) - AscW("0"c))))
        ' The last non-blank line must equal "####" followed by that code.
        Return File.ReadAllLines(m_Log).Last(Function(line) line <> "") = "####" & code
    End Function

    <Fact>
    Public Sub CacheErrorsTakesTheFirstRowsLanguageAndAddsEnglish()
        ' After caching, the first row sets the language (French in the test data), and the
        ' English text is still carried as Message.
        m_Error.CacheErrors()
        m_Error.ThrowFFCustomError(1001)
        Assert.Equal("FRA", m_Custom.Language)
        Assert.Equal("Customer not found", m_Custom.Message)
        Assert.Equal("Client introuvable", m_Custom.AlternateMessage)
    End Sub

    <Fact>
    Public Sub CustomErrorCarriesCodeNumberMessageAndInner()
        ' When no error number is passed, ErrorNumber is -9999.
        m_Error.ThrowFFCustomError(1002)
        Assert.Equal(1002, m_Custom.ErrorCode)
        Assert.Equal(-9999, m_Custom.ErrorNumber)
        Assert.Equal("La commande est close", m_Custom.AlternateMessage)

        Dim inner As New InvalidOperationException("inner")
        ' This overload replaces the number and the English message and keeps the inner exception
        ' as InnerException.
        m_Error.ThrowFFCustomError(1002, 7, "Own text", inner)
        Assert.Equal(7, m_Custom.ErrorNumber)
        Assert.Equal("Own text", m_Custom.Message)
        Assert.Same(inner, m_Custom.InnerException)
        ' Raising a custom error does not also raise the run-time event.
        Assert.Null(m_RunTime)
    End Sub

    <Fact>
    Public Sub UnknownCodeGivesUndefinedTexts()
        m_Error.ThrowFFCustomError(4711)
        Assert.StartsWith("Undefined error code 4711", m_Custom.Message)
        ' Both texts contain the unknown code after the "Undefined error code" wording, with a
        ' different separator in each.
        Assert.StartsWith("Undefined error code.4711", m_Custom.AlternateMessage)
    End Sub

    <Fact>
    Public Sub UnknownDatabaseIsRaisedAsRunTimeError()
        ' Because the database named here does not exist, the lookup fails, and that failure
        ' arrives as a run-time error instead of a custom error.
        m_Error = New _Error(New DatabaseWrapper(ConnectionString & ";Database=seldanix_missing"))
        m_Error.ThrowFFCustomError(1001)
        Assert.Null(m_Custom)
        Assert.NotNull(m_RunTime)
    End Sub

    <Fact>
    Public Sub OnlyAnFFExceptionFromAHandlerReachesTheCaller()
        ' A handler that rethrows the FFException lets it reach the caller. The handler is removed
        ' afterwards so that it does not rethrow in the second case.
        Dim handler As _Error.FFCustomErrorEventHandler = Sub(ex) Throw ex
        AddHandler m_Error.FFCustomError, handler
        Dim thrown = Assert.Throws(Of FFException)(Sub() m_Error.ThrowFFCustomError(1001))
        Assert.Equal(1001, thrown.ErrorCode)
        RemoveHandler m_Error.FFCustomError, handler

        Dim failure As New InvalidOperationException("handler failed")
        ' Any other exception thrown by a handler is caught and raised again as a run-time error.
        AddHandler m_Error.FFCustomError, Sub(ex) Throw failure
        m_Error.ThrowFFCustomError(1001)
        Assert.Same(failure, m_RunTime)
    End Sub

    <Fact>
    Public Sub RunTimeErrorIsRaised()
        Dim ex As New InvalidOperationException("broken")
        m_Error.ThrowFFRunTimeError(ex)
        Assert.Same(ex, m_RunTime)
    End Sub

    <Fact>
    Public Sub MessageIsLoggedUnderTheHeaderWithChecksumAndLeftReadOnly()
        ' Text logging starts off, as the next test relies on.
        m_Error.EnableTextLogging = True
        ' The empty middle argument keeps its default, so the stack trace text goes in as the
        ' third argument.
        m_Error.WriteToFile("first message", , "trace one")
        m_Error.WriteToFile("second message")
        Dim text As String = File.ReadAllText(m_Log)
        Assert.StartsWith("DO NOT MODIFY THE CONTENTS OF THIS FILE!!" & vbCrLf, text)
        Assert.Contains("Message    : first message" & vbCrLf & "Stack Trace: trace one" & vbCrLf & "####", text)
        Assert.Contains("Message    : second message", text)
        Assert.True(LastEntryHasChecksum())
        Assert.True(File.GetAttributes(m_Log).HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub NothingIsLoggedWhileTextLoggingIsOff()
        m_Error.WriteToFile("not logged")
        m_Error.WriteToFile(New Exception("not logged"))
        Assert.False(File.Exists(m_Log))
    End Sub

    <Fact>
    Public Sub LogOverFiveMegabytesIsArchived()
        ' New Byte(5242880) makes 5242881 bytes, one more than 5 × 1024 × 1024. That is enough to
        ' move the whole file to ".Archive" before the new entry is written.
        File.WriteAllBytes(m_Log, New Byte(5242880) {})
        m_Error.EnableTextLogging = True
        m_Error.WriteToFile("after archive")
        Assert.Equal(5242881, New FileInfo(m_Log & ".Archive").Length)
        Dim text As String = File.ReadAllText(m_Log)
        Assert.StartsWith("DO NOT MODIFY THE CONTENTS OF THIS FILE!!", text)
        Assert.Contains("Message    : after archive", text)
        Assert.True(LastEntryHasChecksum())
    End Sub

    <Fact>
    Public Sub ExceptionsAreLoggedInTheirLayouts()
        m_Error.EnableTextLogging = True
        m_Error.ThrowFFCustomError(1001, 12)
        m_Error.WriteToFile(m_Custom, , "custom trace")
        m_Error.WriteToFile(New InvalidOperationException("plain failure"))
        Dim text As String = File.ReadAllText(m_Log)
        Assert.Contains("Error code     : 1001" & vbCrLf & _
                        "English        : Customer not found" & vbCrLf & _
                        "Foreign        : Client introuvable" & vbCrLf & _
                        "Error Number   : 12" & vbCrLf & _
                        "Stack Trace    : custom trace" & vbCrLf, text)
        ' The exception was never thrown, so its stack trace is empty.
        Assert.Contains("Message    : plain failure" & vbCrLf & "Stack Trace: " & vbCrLf, text)
        Assert.True(LastEntryHasChecksum())
    End Sub

    <Fact>
    Public Sub ErrorIsWrittenToTheLogTableOnlyWhileDBLoggingIsOn()
        Dim db As New DatabaseWrapper(ConnectionString)
        ' The table keeps rows from earlier runs, so rows are counted before and after, using 4242
        ' as the error number to pick them out.
        Dim before As Integer = db.GetTable("fsErrorLog", "ErrorNumber = 4242", "*").Rows.Count
        m_Error.ThrowFFCustomError(1002, 4242)
        ' The error is raised before DB logging is turned on, because only WriteToDB depends on
        ' the flag.
        m_Error.EnableDBLogging = True
        m_Error.WriteToDB(m_Custom)
        Dim rows As DataTable = db.GetTable("fsErrorLog", "ErrorNumber = 4242", "ErrorCode, Message, ForeignMessage")
        Assert.Equal(before + 1, rows.Rows.Count)
        Assert.Equal(1002, rows.Rows(before)("ErrorCode"))
        Assert.Equal("Order is closed", rows.Rows(before)("Message"))
        Assert.Equal("La commande est close", rows.Rows(before)("ForeignMessage"))

        m_Error.EnableDBLogging = False
        m_Error.WriteToDB(m_Custom)
        Assert.Equal(before + 1, db.GetTable("fsErrorLog", "ErrorNumber = 4242", "*").Rows.Count)
    End Sub

    <Fact>
    Public Sub WrapperRunsProceduresAndReadsTables()
        Dim db As New DatabaseWrapper(ConnectionString)
        Dim params As New FFParameterCollection()
        params.Add("@Type", New FFParameter("@Type", "Error"))
        ' The literal 0 goes to the ByRef returnValue, and the procedure returns four error rows
        ' with a French row first.
        Dim rows As DataTable = db.ExecuteSPWithResults("objUTLGetFromfsLanguage", params, 0, CommandBehavior.Default).Tables(0)
        Assert.Equal(4, rows.Rows.Count)
        Assert.Equal("FRA", rows.Rows(0)("Language"))

        Dim table As DataTable = db.GetTable("fsLanguage", "Code = 1002 AND Language = 'ENG'", "Code, Description")
        Assert.Equal(2, table.Columns.Count)
        Assert.Equal("Order is closed", table.Rows.Cast(Of DataRow)().Single()("Description"))
    End Sub

End Class
