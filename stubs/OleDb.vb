' Stand-in for System.Data.OleDb with the Access database engine's provider (Microsoft.ACE.OLEDB),
' which work only on Windows. It reads the file of StandInDatabase, holds only the members that
' Module1 calls and runs only the SQL that its jobs send.
Namespace System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As Guid = Guid.NewGuid()
        Public Shared ReadOnly Columns As Guid = Guid.NewGuid()
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly _path As String
        Friend Data As DataSet

        ''' <summary>
        ''' Takes the database path from the Data Source of the connection string.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            _path = CStr(builder("Data Source"))
        End Sub

        Public Sub Open()
            Data = StandInDatabase.Load(_path)
        End Sub

        Public Sub Close()
            Data = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        ''' <summary>
        ''' Tables gives a TABLE_NAME row for each table; Columns gives COLUMN_NAME and the OLE DB
        ''' DATA_TYPE (11 for Yes/No, 130 for text) of the table named by the third restriction.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim result As New DataTable
            If schema = OleDbSchemaGuid.Tables Then
                result.Columns.Add("TABLE_NAME")
                For Each t As DataTable In Data.Tables
                    result.Rows.Add(t.TableName)
                Next
            Else
                result.Columns.Add("COLUMN_NAME")
                result.Columns.Add("DATA_TYPE", GetType(Integer))
                For Each c As DataColumn In StandInDatabase.Table(Data, CStr(restrictions(2))).Columns
                    result.Rows.Add(c.ColumnName, If(c.DataType Is GetType(Boolean), 11, 130))
                Next
            End If
            Return result
        End Function
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        ''' <summary>
        ''' Parameters bind by position, so the name is not used.
        ''' </summary>
        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly _connection As OleDbConnection

        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            CommandText = sql
            _connection = connection
        End Sub

        ''' <summary>
        ''' Runs SELECT * FROM [table], or SELECT * FROM table WHERE column = ? with the first
        ''' parameter; any other statement throws.
        ''' </summary>
        Public Function ExecuteReader() As OleDbDataReader
            Dim query As Match = Regex.Match(CommandText, "^SELECT \* FROM \[?(\w+)\]?(?: WHERE (\w+) = \?)?$", RegexOptions.IgnoreCase)
            If Not query.Success Then Throw New NotSupportedException("The stand-in database cannot run: " & CommandText)
            Dim table As DataTable = StandInDatabase.Table(_connection.Data, query.Groups(1).Value)
            If query.Groups(2).Success Then
                Dim matches As DataTable = table.Clone()
                For Each row As DataRow In table.Rows
                    If row(query.Groups(2).Value).Equals(Parameters(0)) Then matches.ImportRow(row)
                Next
                table = matches
            End If
            Return New OleDbDataReader(table.CreateDataReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly _reader As DataTableReader

        Friend Sub New(ByVal reader As DataTableReader)
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        ''' <summary>
        ''' The value of the named column in the current row, DBNull where it is Null.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal columnName As String) As Object
            Get
                Return _reader(columnName)
            End Get
        End Property

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return _reader.GetValue(ordinal)
        End Function

        Public Function GetSchemaTable() As DataTable
            Return _reader.GetSchemaTable()
        End Function

        Public Sub Close()
            _reader.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
        End Sub
    End Class

End Namespace
