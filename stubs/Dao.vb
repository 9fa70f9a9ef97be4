' Stand-in for DAO, the Access database engine's object library reached through COM, which does
' not exist here. It writes the file of StandInDatabase and holds only the members that Module1
' calls.
Namespace Microsoft.Office.Interop.Access.Dao

    Public Class DBEngine
        Private ReadOnly _opened As New List(Of Database)

        Public Function OpenDatabase(ByVal path As String) As Database
            Dim db As New Database(path)
            _opened.Add(db)
            Return db
        End Function

        ''' <summary>
        ''' Closes every database that this engine opened, so the rows already updated stay in the
        ''' file even when the caller's Close was never reached.
        ''' </summary>
        Public Sub FreeLocks()
            For Each db As Database In _opened
                db.Close()
            Next
        End Sub
    End Class

    Public Class Database
        Private ReadOnly _path As String
        Private ReadOnly _data As DataSet
        Private _closed As Boolean

        Friend Sub New(ByVal path As String)
            _path = path
            _data = StandInDatabase.Load(path)
        End Sub

        Public Function OpenRecordset(ByVal tableName As String) As Recordset
            Return New Recordset(StandInDatabase.Table(_data, tableName))
        End Function

        ''' <summary>
        ''' Writes the file; a database already closed is not written again.
        ''' </summary>
        Public Sub Close()
            If _closed Then Return
            StandInDatabase.Save(_data, _path)
            _closed = True
        End Sub
    End Class

    Public Class Recordset
        Private ReadOnly _table As DataTable
        Private _row As DataRow

        Friend Sub New(ByVal table As DataTable)
            _table = table
        End Sub

        Public Sub AddNew()
            _row = _table.NewRow()
        End Sub

        ''' <summary>
        ''' The named field of the new row; a field that the table lacks throws.
        ''' </summary>
        Public Function Fields(ByVal name As String) As Field
            Dim column As DataColumn = _table.Columns(name)
            If column Is Nothing Then Throw New ArgumentException("Item not found in this collection: " & name)
            Return New Field(_row, column)
        End Function

        Public Sub Update()
            _table.Rows.Add(_row)
        End Sub

        Public Sub Close()
            _row = Nothing
        End Sub
    End Class

    Public Class Field
        Private ReadOnly _row As DataRow
        Private ReadOnly _column As DataColumn

        Friend Sub New(ByVal row As DataRow, ByVal column As DataColumn)
            _row = row
            _column = column
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _column.ColumnName
            End Get
        End Property

        ''' <summary>
        ''' The DAO type number: 1 for Yes/No, 10 for text.
        ''' </summary>
        Public ReadOnly Property Type As Short
            Get
                Return If(_column.DataType Is GetType(Boolean), 1S, 10S)
            End Get
        End Property

        ''' <summary>
        ''' Setting stores the value in the column's type; one that does not convert throws.
        ''' </summary>
        Public Property Value As Object
            Get
                Return _row(_column)
            End Get
            Set(ByVal value As Object)
                _row(_column) = value
            End Set
        End Property
    End Class

End Namespace
