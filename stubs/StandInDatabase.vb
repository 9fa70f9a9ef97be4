' Part of the stand-in for the Access database engine, which does not run here: the database
' file that both System.Data.OleDb and DAO below open. A database is one file holding a DataSet
' written as XML with its schema inline, whatever its extension. No .ldb lock file is made.
Friend Module StandInDatabase

    Friend Function Load(ByVal path As String) As DataSet
        Dim data As New DataSet
        data.ReadXml(path, XmlReadMode.ReadSchema)
        Return data
    End Function

    Friend Sub Save(ByVal data As DataSet, ByVal path As String)
        data.WriteXml(path, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Finds a table ignoring case, as Access does, and throws when the file has none of that name.
    ''' </summary>
    Friend Function Table(ByVal data As DataSet, ByVal name As String) As DataTable
        Dim found As DataTable = data.Tables(name)
        If found Is Nothing Then Throw New ArgumentException("The database has no table named " & name)
        Return found
    End Function

End Module
