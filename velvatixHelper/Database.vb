Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Where the data lives. The connection string is taken from the environment variable
''' VELVATIX_CONNECTION, else from the connection string "LanletecConnection" of the program's
''' config file, else the local default.
''' </summary>
Public Module Database

    Private Const LocalDefault As String = "Data Source=127.0.0.1,14330;Initial Catalog=LANLETEC;User ID=velvatix;Password=velvatix"

    Public ReadOnly Property LanletecConnection As String
        Get
            Dim env As String = Environment.GetEnvironmentVariable("VELVATIX_CONNECTION")
            If Not String.IsNullOrEmpty(env) Then Return env
            Dim cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("LanletecConnection")
            If cs IsNot Nothing AndAlso Not String.IsNullOrEmpty(cs.ConnectionString) Then Return cs.ConnectionString
            Return LocalDefault
        End Get
    End Property

    ''' <summary>The database (Initial Catalog) of LanletecConnection.</summary>
    Public ReadOnly Property DefaultDB As String
        Get
            Return New SqlConnectionStringBuilder(LanletecConnection).InitialCatalog
        End Get
    End Property

    ''' <summary>Command timeout in seconds.</summary>
    Public ReadOnly Property SqlTimeOut As Integer
        Get
            Return 300
        End Get
    End Property

End Module

''' <summary>
''' Runs SQL text on LanletecConnection (or the connection string given). A timeout of 0 means
''' Database.SqlTimeOut.
''' </summary>
Public NotInheritable Class SQLCommander

    Private Sub New()
    End Sub

    Private Shared Function Run(Of T)(sql As String, conStr As String, timeOut As Integer, work As Func(Of SqlCommand, T)) As T
        Using cn As New SqlConnection(If(String.IsNullOrEmpty(conStr), Database.LanletecConnection, conStr))
            cn.Open()
            Using cm As SqlCommand = cn.CreateCommand
                cm.CommandText = sql
                cm.CommandTimeout = If(timeOut > 0, timeOut, Database.SqlTimeOut)
                Return work(cm)
            End Using
        End Using
    End Function

    Private Shared Function Scalar(sql As String, conStr As String) As Object
        Dim v As Object = Run(sql, conStr, 0, Function(cm) cm.ExecuteScalar)
        Return If(Convert.IsDBNull(v), Nothing, v)
    End Function

    ''' <summary>Rows affected.</summary>
    Public Shared Function RunInsertUpdate(sql As String, Optional conStr As String = "", Optional timeOut As Integer = 0) As Integer
        Return Run(sql, conStr, timeOut, Function(cm) cm.ExecuteNonQuery)
    End Function

    Public Shared Function Extract(sql As String, Optional conStr As String = "", Optional timeOut As Integer = 0) As DataTable
        Return Run(sql, conStr, timeOut,
                   Function(cm)
                       Dim dt As New DataTable
                       Using da As New SqlDataAdapter(cm)
                           da.Fill(dt)
                       End Using
                       Return dt
                   End Function)
    End Function

    ''' <summary>First column of the first row; 0 for no row or NULL.</summary>
    Public Shared Function GetScalarInteger(sql As String, Optional conStr As String = "") As Integer
        Dim v As Object = Scalar(sql, conStr)
        Return If(v Is Nothing, 0, Convert.ToInt32(v))
    End Function

    Public Shared Function GetScalarDecimal(sql As String, Optional conStr As String = "") As Decimal
        Dim v As Object = Scalar(sql, conStr)
        Return If(v Is Nothing, 0D, Convert.ToDecimal(v))
    End Function

    ''' <summary>First column of the first row as text; "" for no row or NULL.</summary>
    Public Shared Function GetScalarString(sql As String, Optional conStr As String = "") As String
        Dim v As Object = Scalar(sql, conStr)
        Return If(v Is Nothing, "", v.ToString)
    End Function

    ''' <summary>A rowversion/timestamp value; Nothing for no row.</summary>
    Public Shared Function GetScalarRowStamp(sql As String, Optional conStr As String = "") As Byte()
        Return TryCast(Scalar(sql, conStr), Byte())
    End Function

End Class
