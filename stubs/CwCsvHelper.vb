' Stand-in for the CwCsvHelper library, the program maker's CSV reader and writer, which cannot be
' had here. It holds only the members that Module1 calls; TextFieldParser does the parsing.
Namespace CwCsvHelper

    ''' <summary>
    ''' Reads a delimited file whose first row holds the column names. Quoted fields may hold the
    ''' delimiter, doubled quotes and line breaks; white space is kept.
    ''' </summary>
    Public Class CwCsvReader
        Implements IDisposable

        Private ReadOnly _parser As TextFieldParser
        Private ReadOnly _headers As String()
        Private _fields As String()

        Public Sub New(ByVal path As String, ByVal delimiter As String)
            _parser = New TextFieldParser(path)
            _parser.SetDelimiters(delimiter)
            _parser.HasFieldsEnclosedInQuotes = True
            _parser.TrimWhiteSpace = False
            _headers = _parser.ReadFields()
        End Sub

        ''' <summary>
        ''' The column names in file order.
        ''' </summary>
        Public ReadOnly Property Headers As String()
            Get
                Return _headers
            End Get
        End Property

        ''' <summary>
        ''' Moves to the next record; False at the end of the file.
        ''' </summary>
        Public Function ReadRow() As Boolean
            _fields = _parser.ReadFields()
            Return _fields IsNot Nothing
        End Function

        Public Function GetField(ByVal name As String) As String
            Dim index As Integer = Array.IndexOf(_headers, name)
            If index < 0 Then Throw New ArgumentException("The CSV file has no column named " & name)
            Return _fields(index)
        End Function

        Public Sub Finish()
            _parser.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _parser.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Writes comma-separated rows to a file, made anew or appended to.
    ''' </summary>
    Public Class CwCsvDiskWriter
        Implements IDisposable

        Private ReadOnly _writer As StreamWriter
        Private _rowStarted As Boolean

        Public Sub New(ByVal path As String, ByVal bufferSize As Integer)
            Me.New(path, bufferSize, False)
        End Sub

        Public Sub New(ByVal path As String, ByVal bufferSize As Integer, ByVal append As Boolean)
            _writer = New StreamWriter(path, append, New UTF8Encoding(False), bufferSize)
        End Sub

        ''' <summary>
        ''' A value that holds a comma, a double quote or a line break is written in double quotes,
        ''' with its quotes doubled.
        ''' </summary>
        Public Sub WriteField(ByVal value As String)
            If _rowStarted Then _writer.Write(","c)
            If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                value = """" & value.Replace("""", """""") & """"
            End If
            _writer.Write(value)
            _rowStarted = True
        End Sub

        Public Sub NextRow()
            _writer.WriteLine()
            _rowStarted = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _writer.Dispose()
        End Sub
    End Class

End Namespace
