Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Log lines are appended to velvatix.log in the user-data folder and kept in a buffer:
''' Text returns the lines logged since the last Flush, Flush empties the buffer. Debug lines are
''' logged only in debug mode.
''' </summary>
Public NotInheritable Class TextLogger

    Private Shared ReadOnly _buffer As New StringBuilder

    Private Sub New()
    End Sub

    Public Shared Sub Log(ex As Exception)
        If ex IsNot Nothing Then Write(ex.ToString)
    End Sub

    Public Shared Sub Log(dt As DataTable)
        Write(dt.Dump)
    End Sub

    ''' <summary>The message, formatted with args when there are any.</summary>
    Public Shared Sub Log(format As String, ParamArray args() As Object)
        Write(Compose(format, args))
    End Sub

    Public Shared Sub Debug(format As String, ParamArray args() As Object)
        If Context.velvatixContext.DebugMode Then Write(Compose(format, args))
    End Sub

    ''' <summary>A table, dictionary or list, one line per row or entry.</summary>
    Public Shared Sub Debug(value As Object)
        If Not Context.velvatixContext.DebugMode Then Return
        If TypeOf value Is DataTable Then
            Write(CType(value, DataTable).Dump)
        ElseIf TypeOf value Is IDictionary Then
            Write(String.Join(Environment.NewLine, CType(value, IDictionary).Cast(Of DictionaryEntry).Select(Function(e) e.Key.ToString & "=" & Convert.ToString(e.Value))))
        ElseIf TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then
            Write(String.Join(Environment.NewLine, CType(value, IEnumerable).Cast(Of Object).Select(Function(o) If(TypeOf o Is DataRow, String.Join(vbTab, CType(o, DataRow).ItemArray), Convert.ToString(o)))))
        Else
            Write(Convert.ToString(value))
        End If
    End Sub

    Public Shared Sub Flush()
        SyncLock _buffer
            _buffer.Clear()
        End SyncLock
    End Sub

    Public Shared ReadOnly Property Text As String
        Get
            SyncLock _buffer
                Return _buffer.ToString
            End SyncLock
        End Get
    End Property

    Private Shared Function Compose(format As String, args() As Object) As String
        If args Is Nothing OrElse args.Length = 0 Then Return format
        Return String.Format(format, args)
    End Function

    Private Shared Sub Write(message As String)
        SyncLock _buffer
            _buffer.AppendLine(message)
            Try
                File.AppendAllText(Path.Combine(FileRepository.RootFolder, "velvatix.log"),
                                   String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Now, message, Environment.NewLine))
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End SyncLock
    End Sub

End Class

''' <summary>Text compressed with GZip and written as Base64 (it then starts with "H4sI").</summary>
Public Module Compressor

    Public Function Compress(s As String) As String
        Return GZip.Compress(Encoding.UTF8.GetBytes(If(s, "")))
    End Function

    ''' <summary>File or image bytes compressed to Base64 text (Decompress2Bytes reverses it).</summary>
    Public Function Compress(data As Byte()) As String
        Return GZip.Compress(data)
    End Function

    Public Function Decompress(s As String) As String
        Return Encoding.UTF8.GetString(Decompress2Bytes(s))
    End Function

    Public Function Decompress2Bytes(s As String) As Byte()
        If String.IsNullOrEmpty(s) Then Return New Byte() {}
        Using input As New MemoryStream(Convert.FromBase64String(s.Trim)),
              gz As New GZipStream(input, CompressionMode.Decompress),
              output As New MemoryStream
            gz.CopyTo(output)
            Return output.ToArray
        End Using
    End Function

    Public Function IsCompressedString(s As String) As Boolean
        If s Is Nothing OrElse Not s.StartsWith("H4sI") Then Return False
        Try
            Decompress2Bytes(s)
            Return True
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidDataException
            Return False
        End Try
    End Function

End Module

Public NotInheritable Class GZip

    Private Sub New()
    End Sub

    ''' <summary>GZip-compressed bytes as Base64 text (Compressor.Decompress2Bytes reverses it).</summary>
    Public Shared Function Compress(data As Byte()) As String
        Using output As New MemoryStream
            Using gz As New GZipStream(output, CompressionMode.Compress)
                gz.Write(data, 0, data.Length)
            End Using
            Return Convert.ToBase64String(output.ToArray)
        End Using
    End Function

    ''' <summary>Reads length bytes from the stream.</summary>
    Public Shared Function Stream2ByteArray(s As Stream, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Dim read As Integer = 0
        While read < length
            Dim n As Integer = s.Read(data, read, length - read)
            If n = 0 Then Exit While
            read += n
        End While
        If read < length Then ReDim Preserve data(read - 1)
        Return data
    End Function

End Class

''' <summary>Stops an operation with a message for the user.</summary>
Public Module ExceptionThower

    ''' <summary>A broken business rule; message may be a format string for args.</summary>
    Public Sub BusinessRuleStop(message As String, ParamArray args() As Object)
        Throw New Csla.Validation.ValidationException(If(args Is Nothing OrElse args.Length = 0, message, String.Format(message, args)))
    End Sub

    Public Sub SecurityStop(format As String, ParamArray args() As Object)
        Throw New Security.SecurityException(If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args)))
    End Sub

    Public Sub Invalid(message As String)
        Throw New Csla.Validation.ValidationException(message)
    End Sub

    ''' <summary>Nothing to save in the object named by what.</summary>
    Public Sub NotDirty(what As String)
        Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("NOTDIRTY"), what))
    End Sub

    ''' <summary>The licence does not allow this (user limit, unknown entity); code is a message key.</summary>
    Public Sub OverUserLimitStop(code As String)
        Throw New Security.SecurityException(SatResourceProxy.ResStr(code))
    End Sub

End Module
