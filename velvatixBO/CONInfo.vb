Imports System.Data.Common
Imports velvatix.Helper

''' <summary>
''' User-defined database connections: an id names a connection string stored for the entity
''' (velvatix_RFMSC, table code CON; plain or compressed). An empty id is the default connection.
''' </summary>
Public Class CONInfo
    Private Const TBL As String = "CON"

    ''' <summary>The connection string of the id; empty for the default connection. Text that is a
    ''' connection string already ("key=value;...") is returned as it is.</summary>
    Public Shared Function Get_Connection(ByVal conId As String) As String
        conId = If(conId, String.Empty).Trim
        If conId = String.Empty OrElse conId.Contains("=") Then Return conId
        Dim s As String = New RFMSCRepository(TBL).LoadFromRepository(conId).Trim
        If Compressor.IsCompressedString(s) Then s = Compressor.Decompress(s)
        If String.IsNullOrEmpty(s) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Connection {0} is not defined"), conId)
        Return s
    End Function

    ''' <summary>The parts of a connection string (SQL Server, OLE DB or ODBC keywords).</summary>
    Public Shared Sub BreakDownConString(ByVal conStr As String, ByRef server As String, ByRef database As String,
                                         ByRef user As String, ByRef password As String, ByRef integrated As Boolean, ByRef provider As String)
        Dim b As New DbConnectionStringBuilder With {.ConnectionString = If(conStr, String.Empty)}
        server = Part(b, "Data Source", "Server", "Address", "Addr", "Network Address", "DSN")
        database = Part(b, "Initial Catalog", "Database")
        user = Part(b, "User ID", "UID", "User")
        password = Part(b, "Password", "PWD")
        integrated = Part(b, "Integrated Security", "Trusted_Connection").MatchesRegExp("^(True|Yes|SSPI)$", True)
        provider = Part(b, "Provider", "Driver")
    End Sub

    Private Shared Function Part(ByVal b As DbConnectionStringBuilder, ByVal ParamArray keys() As String) As String
        For Each k In keys
            If b.ContainsKey(k) Then Return CStr(b(k))
        Next
        Return String.Empty
    End Function
End Class
