Imports MySqlConnector

''' <summary>
''' Runs stored procedures and reads tables in the MariaDB database named by the connection string.
''' </summary>
Public Class DatabaseWrapper
    Dim m_ConnectionString As String

    Public Sub New(ByVal connectionString As String)
        m_ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' Runs the procedure with each FFParameter as a command parameter and returns its result sets
    ''' as tables. MariaDB procedures have no return status, so returnValue is left as it is.
    ''' </summary>
    Public Function ExecuteSPWithResults(ByVal spName As String, _
                                         ByVal parameters As FFParameterCollection, _
                                         ByRef returnValue As Int32, _
                                         ByVal behavior As CommandBehavior) As DataSet
        Dim ds As New DataSet
        Using conn As New MySqlConnection(m_ConnectionString)
            conn.Open()
            Dim cmd As New MySqlCommand(spName, conn)
            cmd.CommandType = CommandType.StoredProcedure
            For Each param As FFParameter In parameters
                cmd.Parameters.AddWithValue(param.Name, param.Value)
            Next
            ' Each Load reads one result set and moves on; the reader closes after the last one.
            Dim reader As MySqlDataReader = cmd.ExecuteReader(behavior)
            Do Until reader.IsClosed
                Dim dt As New DataTable
                dt.Load(reader)
                ds.Tables.Add(dt)
            Loop
        End Using
        Return ds
    End Function

    ''' <summary>
    ''' Returns the given columns of the rows of tableName that meet whereClause.
    ''' </summary>
    Public Function GetTable(ByVal tableName As String, ByVal whereClause As String, ByVal columns As String) As DataTable
        Dim dt As New DataTable
        Using conn As New MySqlConnection(m_ConnectionString)
            conn.Open()
            Dim cmd As New MySqlCommand("SELECT " & columns & " FROM " & tableName & " WHERE " & whereClause, conn)
            dt.Load(cmd.ExecuteReader())
        End Using
        Return dt
    End Function

End Class
