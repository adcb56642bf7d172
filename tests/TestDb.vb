Imports System.IO

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once for the test run, on a free loopback port, loaded with the
''' schema, procedures and seed of database/, and points the program's settings at it.
''' </summary>
Public Module TestDb
    Private _server As SqlServerStandIn

    Public ReadOnly Property RepoRoot As String
        Get
            Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "database", "schema.sql"))
                d = d.Parent
            End While
            Return d.FullName
        End Get
    End Property

    Public Sub EnsureStarted()
        If _server IsNot Nothing Then Return
        Dim db = Path.Combine(RepoRoot, "database")
        Dim userData = Path.Combine(Path.GetTempPath(), "velvatix-tests-" & Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(userData)
        Environment.SetEnvironmentVariable("VELVATIX_USERDATA", userData)
        Dim server As New SqlServerStandIn()
        server.Start(0, "", Path.Combine(db, "schema.sql"), Path.Combine(db, "procedures.sql"), Path.Combine(db, "seed.sql"))
        _server = server
        Environment.SetEnvironmentVariable("VELVATIX_CONNECTION",
            String.Format("Data Source=127.0.0.1,{0};Initial Catalog=LANLETEC;User ID=velvatix;Password=velvatix", server.Port))
    End Sub

    Public Sub Run(sql As String)
        EnsureStarted()
        _server.RunScript(sql)
    End Sub

    ''' <summary>Chart-of-accounts rows of DEM, "code=name" (made anew), and the chart cache reloaded.</summary>
    Public Sub Accounts(ParamArray codeNames() As String)
        Run(String.Join(";", codeNames.Select(Function(cn) String.Format("DELETE FROM SSRFACC WHERE SUN_DB = 'DEM' AND ACCNT_CODE = '{0}';INSERT INTO SSRFACC (SUN_DB, ACCNT_CODE, ACCNT_NAME) VALUES ('DEM', '{0}', '{1}')", cn.Split("="c)))))
        velvatix.BO.LA.CAInfoList.InvalidateCache()
    End Sub

    Private _n As Integer

    ''' <summary>A data key unique in the run: prefix, clock and a count.</summary>
    Public Function Key(prefix As String) As String
        _n += 1
        Return prefix & (Environment.TickCount Mod 100000).ToString("00000") & _n
    End Function
End Module
