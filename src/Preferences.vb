''' <summary>
''' Shows the data file name and remote port taken from mainForm when the form loads, and lets the
''' user browse for the file; OK rejects an empty field or a non-numeric port.
''' </summary>
Public Class Preferences

    Private Sub Preferences_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbFilename.Text = mainForm.dataFileName
        tbPort.Text = mainForm.remotePort
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If tbFilename.Text = "" OrElse tbPort.Text = "" Then
            MsgBox("All fields are mandatory")
            ' Resetting DialogResult to None keeps the dialog open so the user can correct the
            ' input.
            Me.DialogResult = Windows.Forms.DialogResult.None
        ElseIf Not IsNumeric(tbPort.Text) Then
            MsgBox(tbPort.Text & " is not numeric")
            Me.DialogResult = Windows.Forms.DialogResult.None
        End If
    End Sub

    Private Sub btnFilename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFilename.Click
        Dim dlg As New OpenFileDialog

        dlg.AddExtension = True
        dlg.DefaultExt = "mldroid"
        ' Starts the browser at the current name; cancelling leaves the text box unchanged.
        dlg.FileName = tbFilename.Text
        dlg.Multiselect = False
        dlg.Title = "Select MLViewer database"

        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            tbFilename.Text = dlg.FileName
        End If
    End Sub
End Class
