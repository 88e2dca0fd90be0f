Imports System.Reflection

''' <summary>
''' Drives the program as a player would: the main window starts it, private handlers are run by
''' name, and each modal dialog that opens is handed to the next queued answer.
''' </summary>
Friend Module Play

    Friend Window As MainWindow
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private WithEvents Watcher As Timer

    ''' <summary>
    ''' Loads the program once through MainWindow's Load, as My.Application does, and leaves it on
    ''' the title menu.
    ''' </summary>
    Friend Sub Start()
        If Window IsNot Nothing Then Exit Sub
        Window = New MainWindow()
        Window.Show()
        Watcher = New Timer With {.Interval = 50, .Enabled = True}
    End Sub

    ''' <summary>
    ''' 「始めから」 on the title, いいえ to the opening, as a new player does.
    ''' </summary>
    Friend Sub NewGame()
        Start()
        Answer(Sub(f) f.DialogResult = DialogResult.Cancel)
        Run(Field(Window, "cTitle"), "lblStart_Click", Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A private field, or a WithEvents field, which Visual Basic keeps behind a property.
    ''' </summary>
    Friend Function Field(ByVal owner As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim f As FieldInfo = owner.GetType().GetField(name, flags)
        If f IsNot Nothing Then Return f.GetValue(owner)
        Return owner.GetType().GetProperty(name, flags).GetValue(owner)
    End Function

    Friend Function Run(ByVal owner As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim m As MethodInfo = owner.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(owner, args)
    End Function

    ''' <summary>
    ''' The next modal dialog is passed to this answer; without one it is cancelled.
    ''' </summary>
    Friend Sub Answer(ByVal action As Action(Of Form))
        Answers.Enqueue(action)
    End Sub

    Friend Sub Answer(ByVal ok As Boolean)
        Answer(Sub(f) f.DialogResult = If(ok, DialogResult.OK, DialogResult.Cancel))
    End Sub

    Private Sub Watcher_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watcher.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal AndAlso f.Visible Then
                Watcher.Enabled = False
                If Answers.Count > 0 Then Answers.Dequeue()(f) Else f.DialogResult = DialogResult.Cancel
                Watcher.Enabled = True
                Exit For
            End If
        Next
    End Sub

End Module
