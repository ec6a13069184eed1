' Gives the WPF application class an accessor for its own assembly information and exposes the
' running application, cast to that class, as My.Application; both exist only when the project's
' My type is not Empty.
#If _MyType <> "Empty" Then

Partial Class Application

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

Namespace My
    ' My.Application is the running WPF Application.
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application() As Application
            Get
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
    End Module
End Namespace

#End If
