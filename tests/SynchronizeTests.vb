Imports System.IO
Imports System.Threading
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library

''' <summary>
''' Synchronizes a profile as Application.SyncronizeCache does, the test class offering the
''' ListSynchronizerDataCacheSource as Application.GetService offers it.
''' </summary>
Public Class SynchronizeTests
    Implements IServiceContainer, IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh folder under the temp path, so one test's profile and source
    ''' files never meet another's.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly _processName As String = "ListSynchronizerTests" + Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' This is built the same way GetBaseDirectoryName builds its path from the unique process name
    ''' above, so the asserts and Dispose look in a folder tied to this instance.
    ''' </summary>
    Private ReadOnly _cacheFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DataCache", _processName)
    Private ReadOnly _dataCacheSource As DataCacheSource = New ListSynchronizerDataCacheSource(_processName)

    Public Function GetService(Of T As Class)() As T Implements IServiceContainer.GetService
        ' TryCast gives Nothing for any requested type that the data cache source can't be cast
        ' to.
        Return TryCast(_dataCacheSource, T)
    End Function

    Private Function LoadProfile() As Profile
        Dim profilePath As String = Path.Combine(_folder, "profile.xml")
        ' Both sources are relative, so Load resolves them against _folder.
        File.WriteAllText(profilePath, "<Profile><List Name=""Colors"" Source=""colors.txt"" /><List Name=""Sizes"" Source=""sizes.txt"" /></Profile>")
        Dim profile As New Profile(Me)
        profile.Load(profilePath)
        Return profile
    End Function

    Private Sub Synchronize(profile As Profile, Optional reported As List(Of String) = Nothing)
        ' With reported left as Nothing, the null-conditional calls make both callbacks do
        ' nothing.
        profile.Root.Lists.Synchronize(CancellationToken.None, Me, Sub(list) reported?.Add("started " + list.Name), Sub(list) reported?.Add("finished " + list.Name), ListSynchronizationMode.Full)
    End Sub

    <Fact>
    Public Sub SynchronizesEachListIntoTheCallingProcessCache()
        File.WriteAllLines(Path.Combine(_folder, "colors.txt"), {"Red", "Green"})
        File.WriteAllLines(Path.Combine(_folder, "sizes.txt"), {"S", "M", "L"})
        Dim reported As New List(Of String)

        Synchronize(LoadProfile(), reported)

        ' Lists are reported in profile order, each started before it finishes.
        Assert.Equal({"started Colors", "finished Colors", "started Sizes", "finished Sizes"}, reported)
        Assert.Equal({"Red", "Green"}, File.ReadAllLines(Path.Combine(_cacheFolder, "Colors.txt")))
        Assert.Equal({"S", "M", "L"}, File.ReadAllLines(Path.Combine(_cacheFolder, "Sizes.txt")))
    End Sub

    <Fact>
    Public Sub MissingSourceFileRaises()
        File.WriteAllLines(Path.Combine(_folder, "colors.txt"), {"Red"})
        Dim profile As Profile = LoadProfile()

        ' Only colors.txt exists, so Colors is cached and then reading sizes.txt raises.
        Assert.Throws(Of FileNotFoundException)(Sub() Synchronize(profile))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
        ' The cache folder exists only if Synchronize reached a list, and deleting a missing
        ' folder would raise.
        If Directory.Exists(_cacheFolder) Then Directory.Delete(_cacheFolder, True)
    End Sub
End Class
