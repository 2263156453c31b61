''' <summary>
''' Copies each startup command-line argument into the shared command_line_args collection and
''' exposes metadata for the running assembly.
''' </summary>
Class Application
    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs)
        For Each arg In e.Args
            command_line_args.Add(arg)
        Next
    End Sub

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            ' A new wrapper is built on every read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
