''' <summary>
''' Asks for the ACC Admin Pack account and checks it with the SelvaLix service. It closes with OK
''' only when the service's answer grants a version, which MaxVer then holds.
''' </summary>
Public Class frmSelvaLix
    Inherits System.Windows.Forms.Form

    Public AlwaysPrompt As Boolean = False
    Public MaxVer As Integer = 0

    Private ReadOnly txtUsername As New TextBox With {.Location = New Point(90, 12), .Width = 190}
    Private ReadOnly txtPassword As New TextBox With {.Location = New Point(90, 40), .Width = 190, .UseSystemPasswordChar = True}
    Private WithEvents cmdOK As New Button With {.Text = "&OK", .Location = New Point(124, 72)}
    ''' <summary>
    ''' Setting DialogResult on this button makes Cancel close the form without a handler, while OK
    ''' has none, so only the click handler can close the form with OK.
    ''' </summary>
    Private ReadOnly cmdCancel As New Button With {.Text = "&Cancel", .Location = New Point(205, 72), .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal ShortName As String)
        Me.Text = ShortName & " - ACC Admin Pack"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(292, 107)
        ' Pressing Enter runs the same click handler as the OK button.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.Controls.AddRange(New Control() {New Label With {.Text = "&Username:", .Location = New Point(12, 15), .AutoSize = True}, txtUsername,
                                            New Label With {.Text = "&Password:", .Location = New Point(12, 43), .AutoSize = True}, txtPassword, cmdOK, cmdCancel})
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Try
            Dim strAnswer As String = New SelvaLix.SelvaLix().Verify(txtUsername.Text, txtPassword.Text, Application.ProductVersion)
            ' TryParse writes straight into MaxVer. An answer of "3" gives MaxVer 3 and closes
            ' with OK, while "0" or any non-numeric text leaves the dialog open and shows that
            ' answer as the message.
            If Integer.TryParse(strAnswer, MaxVer) AndAlso MaxVer > 0 Then
                Me.DialogResult = DialogResult.OK
            Else
                MsgBox(strAnswer, MsgBoxStyle.Exclamation, Me.Text)
            End If
        Catch ex As Exception
            ' An exception from Verify is shown, and the dialog stays open for another try.
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub
End Class
