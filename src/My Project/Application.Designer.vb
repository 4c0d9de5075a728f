Namespace My

    ' The start: My.Application runs the application with Form1 as its main form.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.OrphanedAttachmentDeleter.Form1
        End Sub

    End Class

End Namespace
