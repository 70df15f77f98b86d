<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the program's own modal dialogs in turn, as a person would, from a timer that ticks in
''' their message loop: an answer is the button to press in a message box, the text to enter in an
''' input box, or the path to open in the file dialog. Shown keeps each dialog's caption and message;
''' a dialog left without an answer is closed.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly Answers As Queue(Of String)
    Private WithEvents Clock As New Timer With {.Interval = 50}

    Public Sub New(ParamArray Answers As String())
        Me.Answers = New Queue(Of String)(Answers)
        Clock.Start()
    End Sub

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles Clock.Tick
        Dim Box As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(F) F.Modal)
        If Box Is Nothing OrElse Box.Tag IsNot Nothing Then Return
        Box.Tag = Shown.Count
        ' Mono's message box paints its text itself and keeps it in this field.
        Dim Message = Box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Shown.Add(Box.Text & ":" & If(Message Is Nothing, "", Message.GetValue(Box)))
        If Answers.Count = 0 Then
            Box.Close()
            Return
        End If
        Dim Answer As String = Answers.Dequeue()
        Dim Controls = Box.Controls.Cast(Of Control)()
        Dim Entry = Controls.FirstOrDefault(Function(C) TypeOf C Is TextBox OrElse TypeOf C Is ComboBox AndAlso CType(C, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)
        If Entry IsNot Nothing Then
            Entry.Text = Answer
            Answer = If(Controls.Any(Function(C) C.Text = "Open"), "Open", "OK")
        End If
        CType(Controls.First(Function(C) TypeOf C Is Button AndAlso C.Text = Answer), Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub

End Class
