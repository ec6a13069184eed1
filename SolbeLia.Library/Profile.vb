Imports SolbeLia.Interfaces.Application

''' <summary>
''' A profile file: &lt;Profile&gt;&lt;List Name="..." Source="..." /&gt;...&lt;/Profile&gt;, each Source a
''' text file of one item a line, relative to the profile's folder.
''' </summary>
Public Class Profile

    ' The lists are handed their services again by Synchronize, so none is kept here.
    Public Sub New(services As IServiceContainer)
    End Sub

    Public ReadOnly Property Root As New ProfileRoot()

    Public Sub Load(path As String)
        Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
        Me.Root.Lists.Clear()
        For Each element As XElement In XDocument.Load(path).Root.Elements("List")
            Me.Root.Lists.Add(New ProfileList(CStr(element.Attribute("Name")), IO.Path.Combine(folder, CStr(element.Attribute("Source")))))
        Next
    End Sub
End Class

Public Class ProfileRoot
    Public ReadOnly Property Lists As New ProfileListCollection()
End Class
