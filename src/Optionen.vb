''' <summary>
''' Lets the user turn error logging on or off and choose the folder for the Error.log file, using
''' the shared values My_ErrorLog and My_ErrorLogFolder. On Shown the controls are filled from those
''' values. The check box enables or disables the folder field, and clicking the field opens a
''' folder browser. Only OK writes the values back; Cancel closes without changing them.
''' </summary>
Public Class Optionen

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Logging is switched on only if the folder exists. Otherwise the dialog stays open so the
        ' path can be corrected, and neither value changes.
        If CheckBoxNoErrorStop.Checked Then
            If System.IO.Directory.Exists(TextBoxErrorLog.Text) Then
                My_ErrorLogFolder = TextBoxErrorLog.Text
                My_ErrorLog = True
            Else
                MsgBox("Der angegebene Pfad """ & TextBoxErrorLog.Text & """ für die Error.log Datei konnte nicht gefunden werden!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Fehler")
                Exit Sub
            End If
        Else
            ' My_ErrorLogFolder is left as it was, so the old folder shows again the next time the
            ' dialog opens.
            My_ErrorLog = False
        End If
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.Close()
    End Sub

    Private Sub Optionen_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        If My_ErrorLog Then
            CheckBoxNoErrorStop.Checked = True
            TextBoxErrorLog.Enabled = True
            LabelErrorLog.Enabled = True
        Else
            CheckBoxNoErrorStop.Checked = False
            TextBoxErrorLog.Enabled = False
            LabelErrorLog.Enabled = False
        End If
        ' Setting Checked above can fire CheckedChanged, which may put the application folder in
        ' the field. This line runs afterwards and restores the stored folder.
        TextBoxErrorLog.Text = My_ErrorLogFolder
    End Sub

    Private Sub TextBoxErrorLog_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBoxErrorLog.MouseClick
        Dim SelectErrorFolder As New FolderBrowserDialog
        If System.IO.Directory.Exists(TextBoxErrorLog.Text) Then
            SelectErrorFolder.SelectedPath = TextBoxErrorLog.Text
        Else
            ' Browsing starts in the application folder when the current text is not an existing
            ' folder.
            SelectErrorFolder.SelectedPath = My.Application.Info.DirectoryPath
        End If
        If SelectErrorFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBoxErrorLog.Text = SelectErrorFolder.SelectedPath
        Else
            Exit Sub
        End If
    End Sub

    Private Sub CheckBoxNoErrorStop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxNoErrorStop.CheckedChanged
        If CheckBoxNoErrorStop.Checked Then
            TextBoxErrorLog.Enabled = True
            LabelErrorLog.Enabled = True
            If Not System.IO.Directory.Exists(TextBoxErrorLog.Text) Then
                ' The application folder is filled in as a default, so enabling logging starts
                ' from a path that exists.
                TextBoxErrorLog.Text = My.Application.Info.DirectoryPath
            End If
        Else
            TextBoxErrorLog.Enabled = False
            LabelErrorLog.Enabled = False
        End If

    End Sub
End Class
