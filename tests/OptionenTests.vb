' Drives the options window as the program creates it (My.Forms), with the options kept in My.Settings.
Public Class OptionenTests

    ''' <summary>
    ''' This is a folder that exists on the test machine. The trailing separator is trimmed so the
    ''' path compares exactly with the text box contents.
    ''' </summary>
    Private Shared ReadOnly Existing As String = IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar)
    ''' <summary>
    ''' This path is expected not to exist. It drives the window's missing-folder branches.
    ''' </summary>
    Private Const Missing As String = "/gibt/es/nicht"

    ''' <summary>
    ''' The settings are seeded before the window is created, so the window finds these values as
    ''' the stored options when it loads.
    ''' </summary>
    Private Shared Function Start(ByVal errorLog As Boolean, ByVal folder As String) As Optionen
        MySettings.Default.ErrorLog = errorLog
        MySettings.Default.ErrorLogFolder = folder
        Return Start()
    End Function

    Private Shared Function Start() As Optionen
        ' Assigning Nothing to a My.Forms entry disposes the current default instance. The next
        ' read then builds a fresh window that loads the settings just seeded.
        MyProject.Forms.Optionen = Nothing ' a window a failed test left open
        Dim form As Optionen = MyProject.Forms.Optionen
        form.Show()
        ' Pending window messages are processed here so the form has finished showing before the
        ' test inspects it.
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' This is the program's own folder, which the window is expected to fill in when the stored
    ''' folder is missing.
    ''' </summary>
    Private Shared ReadOnly Property ProgramFolder() As String
        Get
            Return MyProject.Application.Info.DirectoryPath
        End Get
    End Property

    ' Clicks the button with the given text in the next modal window that opens; returns that window's title.
    Private Shared Function Answer(ByVal button As String) As Func(Of String)
        Dim title As String = Nothing
        ' A Windows Forms timer ticks on the message loop, so it still fires while a modal dialog
        ' runs its own loop and PerformClick is blocked inside it.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       Dim target As Button = FindButton(open, button)
                                       ' The options window is skipped because its own OK button
                                       ' would otherwise match first.
                                       If TypeOf open IsNot Optionen AndAlso target IsNot Nothing Then
                                           ' The timer stops before the click so that closing the
                                           ' dialog cannot trigger a second answer.
                                           timer.Stop()
                                           title = open.Text
                                           target.PerformClick()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        ' Call the returned function after the modal call has come back. It returns Nothing if no
        ' window was answered, which lets callers assert that a dialog actually opened.
        Return Function()
                   timer.Dispose()
                   Return title
               End Function
    End Function

    ''' <summary>
    ''' The search is depth-first through nested containers, and the first button in Controls order
    ''' with that exact text wins.
    ''' </summary>
    Private Shared Function FindButton(ByVal parent As Control, ByVal text As String) As Button
        For Each child As Control In parent.Controls
            If TypeOf child Is Button AndAlso child.Text = text Then Return CType(child, Button)
            Dim found As Button = FindButton(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub ShowsTheStoredOptions()
        Dim form As Optionen = Start(True, Existing)
        Assert.True(form.CheckBoxNoErrorStop.Checked)
        Assert.True(form.TextBoxErrorLog.Enabled And form.LabelErrorLog.Enabled)
        Assert.Equal(Existing, form.TextBoxErrorLog.Text)
        form.Close()

        form = Start(False, Missing)
        Assert.False(form.CheckBoxNoErrorStop.Checked)
        ' When logging is off, the folder controls are disabled but the stored text is still
        ' shown.
        Assert.False(form.TextBoxErrorLog.Enabled Or form.LabelErrorLog.Enabled)
        Assert.Equal(Missing, form.TextBoxErrorLog.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub TickingEnablesTheFolderAndFillsInAMissingOne()
        Dim form As Optionen = Start(False, Missing)
        ' Ticking the box with a missing folder replaces the text with the program folder. An
        ' existing folder typed in stays as it is.
        form.CheckBoxNoErrorStop.Checked = True
        Assert.True(form.TextBoxErrorLog.Enabled And form.LabelErrorLog.Enabled)
        Assert.Equal(ProgramFolder, form.TextBoxErrorLog.Text)

        form.TextBoxErrorLog.Text = Existing
        form.CheckBoxNoErrorStop.Checked = False
        Assert.False(form.TextBoxErrorLog.Enabled Or form.LabelErrorLog.Enabled)
        form.CheckBoxNoErrorStop.Checked = True
        Assert.Equal(Existing, form.TextBoxErrorLog.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub ClickingTheFolderOpensThePicker()
        Dim form As Optionen = Start(True, Existing)
        Dim pick = Sub(ByVal button As String)
                       Dim picker = Answer(button)
                       ' The protected OnMouseClick is invoked through reflection to raise
                       ' MouseClick as a real left click would. The picker is modal, so Answer
                       ' must be armed before this call.
                       GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.TextBoxErrorLog, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                       Assert.NotNull(picker())
                   End Sub
        pick("OK")
        Assert.Equal(Existing, form.TextBoxErrorLog.Text)

        form.TextBoxErrorLog.Text = Missing
        pick("OK")
        ' Confirming the picker while the text names a missing folder yields the program folder;
        ' cancelling leaves the text untouched.
        Assert.Equal(ProgramFolder, form.TextBoxErrorLog.Text)

        form.TextBoxErrorLog.Text = Missing
        pick("Cancel")
        Assert.Equal(Missing, form.TextBoxErrorLog.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub OkStoresTheOptionsOnlyWithAnExistingFolder()
        Dim form As Optionen = Start(False, Missing)
        form.CheckBoxNoErrorStop.Checked = True
        form.TextBoxErrorLog.Text = Existing
        form.OK_Button.PerformClick()
        Assert.True(form.IsDisposed)
        Assert.True(MySettings.Default.ErrorLog)
        Assert.Equal(Existing, MySettings.Default.ErrorLogFolder)
        form = Start()
        Assert.True(form.CheckBoxNoErrorStop.Checked)
        Assert.Equal(Existing, form.TextBoxErrorLog.Text)
        form.Close()

        form = Start(False, Existing)
        form.CheckBoxNoErrorStop.Checked = True
        form.TextBoxErrorLog.Text = Missing
        ' The error box is modal and blocks PerformClick until dismissed, so the answer is armed
        ' first.
        Dim errorBox = Answer("OK")
        form.OK_Button.PerformClick()
        Assert.Equal("Fehler", errorBox())
        Assert.False(form.IsDisposed)
        ' A missing folder with logging ticked stores neither setting and keeps the window open.
        Assert.False(MySettings.Default.ErrorLog)
        Assert.Equal(Existing, MySettings.Default.ErrorLogFolder)
        form.Close()

        form = Start(True, Existing)
        form.CheckBoxNoErrorStop.Checked = False
        form.TextBoxErrorLog.Text = Missing
        form.OK_Button.PerformClick()
        Assert.True(form.IsDisposed)
        Assert.False(MySettings.Default.ErrorLog)
        ' With the box unticked, OK saves the flag but leaves the stored folder unchanged, even
        ' though the text names a missing folder.
        Assert.Equal(Existing, MySettings.Default.ErrorLogFolder)
    End Sub

    <Fact>
    Public Sub AbbrechenStoresNothing()
        Dim form As Optionen = Start(True, Existing)
        form.CheckBoxNoErrorStop.Checked = False
        form.Cancel_Button.PerformClick()
        Assert.True(form.IsDisposed)
        Assert.True(MySettings.Default.ErrorLog)
        Assert.Equal(Existing, MySettings.Default.ErrorLogFolder)
    End Sub

    <Fact>
    Public Sub ProgramStartsWithTheOptionsWindow()
        Dim main As Form = New StartProbe().CreateMainForm()
        Assert.IsType(Of Optionen)(main)
        ' The form was created but never shown, so it is disposed here directly.
        main.Dispose()
    End Sub

    ''' <summary>
    ''' The subclass exposes the protected OnCreateMainForm, which assigns MainForm the way program
    ''' startup does.
    ''' </summary>
    Private Class StartProbe
        Inherits MyApplication
        Public Function CreateMainForm() As Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class
End Class
