' Runs a WPF application that loads a profile named on the command line and fully synchronizes its
' lists, logging progress to the console. Startup hooks assembly resolution and opens a usage
' session before parsing arguments, and Exit closes that session. The application is also the
' service container given to the profile, offering the cache source built for the calling process.
' Exit codes are 0 for success, 1 for a wrong argument count, 2 for a missing profile and 3 for a
' synchronization error.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library

Class Application
    Inherits System.Windows.Application
    Implements IServiceContainer

    ''' <summary>
    ''' Cache of resolved assemblies keyed by simple name; an entry may hold Nothing, which is then
    ''' returned as the answer for that name.
    ''' </summary>
    Private Shared _assemblies As New ConcurrentDictionary(Of String, Assembly)()
    ''' <summary>
    ''' Nesting depth of ResolveAssembly on the current thread, used to detect a resolution
    ''' triggered while another is still loading.
    ''' </summary>
    <ThreadStatic> Private Shared _resolveLevel As Integer = 0
    Private _dataCacheSource As DataCacheSource

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        Me.TerminateUsageProxy()
    End Sub

    ''' <summary>
    ''' Initialize runs first so the resolve handler is in place before synchronization needs
    ''' assemblies that only ResolveAssembly can locate.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Me.Initialize()
        Me.ParseArgsAndSynchronize(e)
    End Sub

    Public Sub Initialize()
        Console.WriteLine("Adding handler for AssemblyResolve...")
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
        Me.InitUsage()
    End Sub

    Private Sub InitUsage()
        ' The entry point is the last dotted segment of the assembly name, e.g.
        ' SolbeLia.CustomWorks.ListSynchronizer gives ListSynchronizer.
        Me.InitializeUsageProxy(Me.GetType().Assembly.GetName().Name.Split("."c).Last(), My.Application.Info.Version, "ListSynchronizer")
    End Sub

    ''' <summary>
    ''' Sets up the usage recorder with this assembly's information and routes its log messages to
    ''' Trace, then begins the session that TerminateUsageProxy ends on exit.
    ''' </summary>
    Public Sub InitializeUsageProxy(entryPoint As String, version As Version, Optional hostName As String = Nothing, Optional hostVersion As String = Nothing)
        UsageProxy.ProfileFeatures.UsageRecorder.Initialize("Software\CadWorks Software\CustomWorks 6\UsageRecorder", My.Application.Info)
        UsageProxy.ProfileFeatures.UsageRecorder.WriteToLog = Sub(message) Trace.TraceInformation(message)
        UsageProxy.ProfileFeatures.BeginSession(entryPoint, version, hostName, hostVersion)
    End Sub

    Public Sub TerminateUsageProxy()
        UsageProxy.ProfileFeatures.EndSession()
    End Sub

    Public Sub ParseArgsAndSynchronize(e As StartupEventArgs)
        Console.WriteLine("Parsing args...")
        ' Exactly two arguments are required: the profile path, then the calling process name,
        ' which feeds the cache source's base directory name.
        If (e.Args.Count() <> 2) Then
            Console.WriteLine("Invalid number of arguments.")
            Me.OutputUsage()
            My.Application.Shutdown(1)
            Return
        End If

        Dim profilePath As String = e.Args(0)
        If File.Exists(profilePath) = False Then
            Console.WriteLine("Error: Profile file not found: " + profilePath)
            My.Application.Shutdown(2)
            Return
        End If

        Dim processName As String = e.Args(1)

        Try
            ' Do the synchronization.
            Me.SyncronizeCache(profilePath, processName)
            My.Application.Shutdown()
        Catch ex As Exception
            Console.WriteLine("Error occured while syncronizing lists:")
            Console.WriteLine(ex.ToString)
            My.Application.Shutdown(3)
        End Try

    End Sub

    ''' <summary>
    ''' A top-level request looks for the simple name plus .dll in the parent of this assembly's
    ''' folder: with this program in base\bin, a request for Foo.Core of any version checks
    ''' base\Foo.Core.dll. If that file is absent, it loads the simple name through the normal load
    ''' context. Whatever the cache then holds for the name is returned; otherwise the result is
    ''' Nothing.
    ''' </summary>
    Private Shared Function ResolveAssembly(sender As Object, e As ResolveEventArgs) As Assembly
        Try
            Application._resolveLevel += 1


            Dim assemblyToResolve As New AssemblyName(e.Name)

            ' A resolution triggered on this thread while another is still in progress, such as
            ' one for a dependency of the assembly being loaded, records Nothing for the name
            ' instead of recursing.
            If _resolveLevel > 1 Then
                Console.WriteLine("-- Re-entrant call - giving up")
                Application._assemblies.AddOrUpdate(assemblyToResolve.Name, Function(an) Nothing, Function(an, a1) Nothing)
            Else
                Console.WriteLine("-- Trying to resolve assembly " + assemblyToResolve.Name)

                Dim parentDirectory As DirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(GetType(Application).Assembly.Location)).Parent
                Dim FilePath = String.Format("{0}\{1}.dll", parentDirectory.FullName, assemblyToResolve.Name)
                If (File.Exists(FilePath)) Then
                    Console.WriteLine("-- Loading assembly: " + assemblyToResolve.Name)
                    ' The update function keeps the cached assembly, so the first one stored for a
                    ' name is reused by later requests. A Nothing stored by a nested call is loaded
                    ' again.
                    Application._assemblies.AddOrUpdate(assemblyToResolve.Name, Function(an) Assembly.LoadFile(FilePath), Function(an, a1) If(a1, Assembly.LoadFile(FilePath)))
                Else
                    Console.WriteLine(String.Format("-- File not found: {0}", FilePath))

                    ' Try to resolve from GAC.
                    Try
                        Console.WriteLine("-- Loading assembly from GAC: " + assemblyToResolve.Name)
                        ' The load uses only the simple name, so the version, culture and key in
                        ' the request are dropped; a failure is logged and adds no new cache
                        ' entry.
                        Application._assemblies.AddOrUpdate(assemblyToResolve.Name, Function(an As String) Assembly.Load(an), Function(an, a1) If(a1, Assembly.Load(an)))
                    Catch f As Exception
                        Console.WriteLine("-- Failed to load assembly: " + f.Message)
                    End Try
                End If
            End If

            If Application._assemblies.ContainsKey(assemblyToResolve.Name) Then
                Console.WriteLine("-- Assembly already loaded: " + assemblyToResolve.Name)
                Return Application._assemblies(assemblyToResolve.Name)
            End If

            Console.WriteLine("-- Assembly not found: " + assemblyToResolve.Name)
            Return Nothing
        Finally
            ' Runs even when loading throws, so the depth returns to its previous value for the
            ' next request on this thread.
            Application._resolveLevel = _resolveLevel - 1
        End Try
    End Function

    Private Sub OutputUsage()
        Console.WriteLine("Usage:")
        Console.WriteLine(String.Format("{0} [Path to profile] [Calling process name]", Path.GetFileName(Me.GetType().Assembly.Location)))
    End Sub

    Private Sub SyncronizeCache(profilePath As String, processName As String)
        Console.WriteLine("Syncronizing lists in profile " + profilePath)
        ' The source is created before the profile so that the profile, which receives Me as its
        ' service container, can obtain it through GetService.
        Me._dataCacheSource = New ListSynchronizerDataCacheSource(processName)
        Dim syncProfile As New Profile(Me)
        syncProfile.Load(profilePath)

        Using cancellationTokenSource As New System.Threading.CancellationTokenSource()
            ' Errors from Synchronize are shown in a message box, then rethrown, so the run exits
            ' with code 3.
            Try
                ' Full mode is requested, and the two callbacks print a line before and after each
                ' list; the token is never cancelled here.
                syncProfile.Root.Lists.Synchronize(cancellationTokenSource.Token, Me, Sub(list)
                                                                                          Console.WriteLine("Synchronizing list " + list.Name + "...")
                                                                                      End Sub, Sub(list)
                                                                                                   Console.WriteLine("Finished synchronizing list " + list.Name + ".")
                                                                                               End Sub, ListSynchronizationMode.Full)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Throw
            End Try
        End Using
        Console.WriteLine("Successfully synchronized lists.")
    End Sub

    ''' <summary>
    ''' Returns the first offered service whose runtime type is assignable to T, otherwise Nothing;
    ''' the only candidate is the cache source, so this is meaningful once SyncronizeCache has set
    ''' it.
    ''' </summary>
    Public Function GetService(Of T As Class)() As T Implements IServiceContainer.GetService
        For Each service As Object In New Object() {Me._dataCacheSource}
            If GetType(T).IsAssignableFrom(service.GetType()) Then
                Return CType(service, T)
            End If
        Next
        Return Nothing
    End Function
End Class

 ''' <summary>
 ''' Cache source tied to one calling process; its base directory name is derived from that name on
 ''' first read and kept, and it is recomputed only while the result is Nothing.
 ''' </summary>
 Public Class ListSynchronizerDataCacheSource
     Inherits DataCacheSource

     Private _processName As String
     Private _baseDirectoryName As String = Nothing

     Public Sub New(processName As String)
         MyBase.New()
         Me._processName = processName
     End Sub

     Public Overrides ReadOnly Property BaseDirectoryName As String
         Get
             If Me._baseDirectoryName Is Nothing Then
                 Me._baseDirectoryName = GetBaseDirectoryName(Me._processName)
             End If
             Return Me._baseDirectoryName
         End Get
     End Property
 End Class
