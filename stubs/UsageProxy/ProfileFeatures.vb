' A stand-in for the usage-recording service, which can't be had here. It writes one line
' through WriteToLog as a session begins and ends; it records nothing anywhere else and
' writes no registry.
Imports Microsoft.VisualBasic.ApplicationServices

Public Class ProfileFeatures

    Private Shared _session As String

    Public Shared Sub BeginSession(entryPoint As String, version As Version, hostName As String, hostVersion As String)
        _session = String.Format("{0} {1} on host {2} {3}", entryPoint, version, hostName, hostVersion)
        UsageRecorder.WriteToLog?.Invoke("Usage session begun: " + _session)
    End Sub

    Public Shared Sub EndSession()
        UsageRecorder.WriteToLog?.Invoke("Usage session ended: " + _session)
    End Sub

    Public Class UsageRecorder

        Public Shared WriteToLog As Action(Of String)

        ' The registry key and the assembly's info would tell the real service where to record;
        ' this stand-in records nowhere, so it keeps neither.
        Public Shared Sub Initialize(registryKey As String, info As AssemblyInfo)
        End Sub
    End Class
End Class
