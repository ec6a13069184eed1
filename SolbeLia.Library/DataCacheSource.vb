Imports System.IO

''' <summary>
''' Names the folder that the lists' caches go to: the local application data folder's
''' DataCache\[process name], by default for the current process.
''' </summary>
Public Class DataCacheSource

    Public Overridable ReadOnly Property BaseDirectoryName As String
        Get
            Return GetBaseDirectoryName(Process.GetCurrentProcess().ProcessName)
        End Get
    End Property

    Protected Shared Function GetBaseDirectoryName(processName As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DataCache", processName)
    End Function
End Class
