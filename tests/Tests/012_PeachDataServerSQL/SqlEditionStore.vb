Imports System.IO

' 012's engine as 013 starts it when SQLConnection.ini names oledb, on a data folder made like 011's (QuasaNoStore).
' The ini is read from the application's base folder, so the engine runs in an application domain of its own whose
' base folder holds it; put beside the tests, it would turn every other part's engine to its SQL branches.
' Each store has its own, so its first request is the first the engine has had, as on a web host just started.
' Its settings are the RPC site's web.config, as webhost.sh writes it.
Public Class SqlEditionStore
    Inherits QuasaNoStore

    Private engine As SqlEditionEngine
    Public ReadOnly Property WebRun As String
        Get
            Return If(Environment.GetEnvironmentVariable("PEACH_RUN"), Path.Combine(Root, "run/web"))
        End Get
    End Property

    ' The SQL edition's getFunction on this store's data.
    Public Function S(ParamArray rp() As String) As String
        SyncLock GetType(SqlEditionStore)
            If engine Is Nothing Then
                Dim appBase As String = Path.Combine(Path.GetTempPath(), "peachsql-" & Guid.NewGuid().ToString("N"))
                Directory.CreateDirectory(appBase)
                File.WriteAllText(Path.Combine(appBase, "SQLConnection.ini"), "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=c:\pbsvb\pbs.mdb;Persist Security Info=False;" & vbLf)
                Dim dom As AppDomain = AppDomain.CreateDomain("PeachDataServerSQL", Nothing, New AppDomainSetup With {.ApplicationBase = appBase & "/", .ConfigurationFile = Path.Combine(WebRun, "sites/peachonline/web.config")})
                engine = CType(dom.CreateInstanceFromAndUnwrap(GetType(SqlEditionEngine).Assembly.Location, GetType(SqlEditionEngine).FullName), SqlEditionEngine)
            End If
        End SyncLock
        Return engine.F(rp)
    End Function

    ' The SQL edition's GetPBSDataDS, as 013's GetPBSDataDSObj calls it; the first request starts the engine.
    Public Function DS(sql As String, lcn As String, db As String, server As String) As DataSet
        S("getversion")
        Return engine.DS(sql, lcn, db, server)
    End Function
End Class

Public Class SqlEditionEngine
    Inherits MarshalByRefObject

    Public Sub New()
        Dim bin As String = Path.GetDirectoryName(GetType(SqlEditionEngine).Assembly.Location)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(o, e)
                Dim f As String = Path.Combine(bin, New Reflection.AssemblyName(e.Name).Name & ".dll")
                Return If(File.Exists(f), Reflection.Assembly.LoadFrom(f), Nothing)
            End Function
    End Sub

    ' Engines are kept: a connection a job leaves open would otherwise be closed by the OleDb stand-in's
    ' finalizer, on the finalizer thread, while later jobs use the same file.
    Private ReadOnly engines As New List(Of Object)

    Public Function F(rp() As String) As String
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Dim w As New PeachDataServerSQL.WelriNia()
        engines.Add(w)
        Return w.getFunction(rp)
    End Function

    Public Function DS(sql As String, lcn As String, db As String, server As String) As DataSet
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Return New PeachDataServerSQL.WelriNia().GetPBSDataDS(sql, lcn, db, 0, False, server)
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
