Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Routing
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Practices.ServiceLocation

''' <summary>
''' What the Produce tests set up. Copies of Produce's web root, each with an ASP.NET application domain over it, and
''' form sessions of the tests' forms; in each application domain that asks, the SQL Server stand-in (stubs/SqlServer,
''' an empty database) run once on a free port with its packet dump (-v) kept, and Produce's own services on it behind
''' the service locator.
''' </summary>
Public NotInheritable Class ProduceWebRoot
    Public Shared ReadOnly Source As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../Cybevex.Produce/src"))

    ''' <summary>
    ''' A copy of the web root's bin, views and Web.config in the folder of this name beside the tests, with the tests'
    ''' own assembly and those of the given types in its bin; the copy's path.
    ''' </summary>
    Public Shared Function Copy(folder As String, ParamArray assemblies As Type()) As String
        Dim root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder)
        If Directory.Exists(root) Then Directory.Delete(root, True)
        For Each file In Directory.GetFiles(Path.Combine(Source, "bin")).Concat(Directory.GetFiles(Path.Combine(Source, "Views"), "*", SearchOption.AllDirectories))
            Dim target = Path.Combine(root, file.Substring(Source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        IO.File.Copy(Path.Combine(Source, "Web.config"), Path.Combine(root, "Web.config"))
        For Each assembly In {GetType(ProduceWebRoot).Assembly.Location}.Concat(assemblies.Select(Function(t) t.Assembly.Location))
            IO.File.Copy(assembly, Path.Combine(root, "bin", Path.GetFileName(assembly)), True)
        Next
        Return root
    End Function

    ''' <summary>The ASP.NET application domain over a copy, with a host of type T made in it.</summary>
    Public Shared Function Host(Of T)(root As String) As T
        ' One at a time: Mono's remoting can fail (NullReferenceException in ObjRef) when test classes create domains at once.
        SyncLock Creating
            Return DirectCast(ApplicationHost.CreateApplicationHost(GetType(T), "/", root), T)
        End SyncLock
    End Function

    Private Shared ReadOnly Creating As New Object()

    ''' <summary>
    ''' In the application domain of a copy: a first request starts the application (its pre-start code registers the
    ''' Razor build provider), then Produce's routes and services.
    ''' </summary>
    Public Shared Sub StartApplication(page As String)
        HttpRuntime.ProcessRequest(New SimpleWorkerRequest(page, "", New StringWriter()))
        Cybevex.Produce.RouteConfig.RegisterRoutes(RouteTable.Routes)
        UseServices()
    End Sub

    ''' <summary>Points this domain's service locator at Produce's own services.</summary>
    Public Shared Sub UseServices()
        Dim locator = StandIn.Services
        ServiceLocator.SetLocatorProvider(Function() locator)
    End Sub

    ''' <summary>A form session of the form in the tests' resource of this name, with a new project log guid.</summary>
    Public Shared Function FormSession(resource As String) As WizardSession
        Dim xtf As String
        Using reader As New StreamReader(GetType(ProduceWebRoot).Assembly.GetManifestResourceStream(resource))
            xtf = reader.ReadToEnd()
        End Using
#Disable Warning BC40000
        Dim wizard As New WizardSession(New Cybevex.QAWizard.Design.WizardController(Guid.Empty).CreateFromXTF(xtf, False), New WizardLoadProperties())
#Enable Warning BC40000
        wizard.ProjectLog = Guid.NewGuid()
        Return wizard
    End Function

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>This domain's stand-in, started once, and Produce's services with their data layer on it.</summary>
    Public NotInheritable Class StandIn
        Private Shared ReadOnly Text As New StringWriter()
        Private Shared ReadOnly Writer As TextWriter = TextWriter.Synchronized(Text)
        ''' <summary>The stand-in's packet dump so far: all that is written to the console in this domain (read under the writer's lock).</summary>
        Public Shared ReadOnly Property Dump As String
            Get
                SyncLock Writer
                    Return Text.ToString()
                End SyncLock
            End Get
        End Property
        Public Shared ReadOnly Port As Integer = Start()
        Friend Shared ReadOnly Services As New BasicIocLocator(New Kernel())

        Private Shared Function Start() As Integer
            Dim port = FreePort()
            Console.SetOut(Writer)
            Dim sql As New Threading.Thread(Sub() SqlServer.Program.Main({port.ToString(), "-v"})) With {.IsBackground = True}
            sql.Start()
            Threading.Thread.Sleep(300)
            Return port
        End Function
    End Class

    ''' <summary>Produce's own services, with its data layer on the SQL Server stand-in.</summary>
    Private Class Kernel
        Inherits Cybevex.Produce.ProduceServiceModule

        Public Overrides Sub Load()
            MyBase.Load()
            BindSingleton(GetType(IConfigurationRoot), New ConfigurationBuilder().AddInMemoryCollection(
                New Dictionary(Of String, String) From {{"ConnectionStrings:DefaultConnection", "Server=127.0.0.1," & StandIn.Port & ";Database=Cybevex;User Id=sa;Password=x;"}}).Build())
        End Sub
    End Class
End Class
