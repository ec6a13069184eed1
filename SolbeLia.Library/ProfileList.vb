Imports System.IO
Imports System.Threading
Imports SolbeLia.Interfaces.Application

Public Enum ListSynchronizationMode
    Full
End Enum

Public Class ProfileList

    Public Sub New(name As String, source As String)
        Me.Name = name
        Me.Source = source
    End Sub

    Public ReadOnly Property Name As String

    ''' <summary>The full path of the list's text file.</summary>
    Public ReadOnly Property Source As String
End Class

Public Class ProfileListCollection
    Inherits List(Of ProfileList)

    ''' <summary>
    ''' Writes each list's items, in order, to [list name].txt in the DataCacheSource's folder,
    ''' stopping when the token is cancelled. A missing source file raises.
    ''' </summary>
    Public Sub Synchronize(cancellationToken As CancellationToken, services As IServiceContainer, onStarted As Action(Of ProfileList), onFinished As Action(Of ProfileList), mode As ListSynchronizationMode)
        Dim folder As String = services.GetService(Of DataCacheSource)().BaseDirectoryName
        For Each list As ProfileList In Me
            If cancellationToken.IsCancellationRequested Then Return
            onStarted(list)
            Dim items As String() = File.ReadAllLines(list.Source)
            Directory.CreateDirectory(folder)
            File.WriteAllLines(Path.Combine(folder, list.Name + ".txt"), items)
            onFinished(list)
        Next
    End Sub
End Class
