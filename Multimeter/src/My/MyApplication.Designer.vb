Namespace My

    Partial Friend Class MyApplication

        Public Sub New()
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Project1.MainForm
        End Sub

        ' An exception that escapes an event handler shows the framework's dialog, where Ignore
        ' keeps the program running and Abort ends it (Mono's WinForms would end at once).
        Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf ShowThreadException
            Return MyBase.OnInitialize(commandLineArgs)
        End Function

        Private Sub ShowThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
            Using dialog As New ThreadExceptionDialog(e.Exception)
                If dialog.ShowDialog() = DialogResult.Abort Then System.Windows.Forms.Application.Exit()
            End Using
        End Sub
    End Class
End Namespace
