''' <summary>
''' Reads a delimited file whose first row is its header; fields are read by header name.
''' </summary>
Public Class CwCsvReader
    Implements IDisposable
    Private ReadOnly mReader As CsvHelper.CsvReader

    Public Sub New(path As String, delimiter As String)
        Dim config As New CsvHelper.Configuration.CsvConfiguration(CultureInfo.InvariantCulture) With {.Delimiter = delimiter}
        mReader = New CsvHelper.CsvReader(New IO.StreamReader(path), config)
        mReader.Read()
        mReader.ReadHeader()
    End Sub

    ''' <summary>
    ''' Moves to the next data row; False past the last one.
    ''' </summary>
    Public Function ReadRow() As Boolean
        Return mReader.Read()
    End Function

    Public Function GetField(headerName As String) As String
        Return mReader.GetField(headerName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mReader.Dispose()
    End Sub
End Class

''' <summary>
''' Writes a CSV file row by row, quoting fields per RFC 4180 where needed. Finish flushes and
''' closes the file; a Dispose after it does nothing more.
''' </summary>
Public Class CwCsvDiskWriter
    Implements IDisposable
    Private ReadOnly mWriter As CsvHelper.CsvWriter

    Public Sub New(path As String, bufferSize As Integer, append As Boolean)
        mWriter = New CsvHelper.CsvWriter(New IO.StreamWriter(path, append, New Text.UTF8Encoding(False), bufferSize), CultureInfo.InvariantCulture)
    End Sub

    Public Sub WriteField(field As String)
        mWriter.WriteField(field)
    End Sub

    Public Sub NextRow()
        mWriter.NextRecord()
    End Sub

    Public Sub Finish()
        mWriter.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mWriter.Dispose()
    End Sub
End Class
