Imports System.Reflection

''' <summary>
''' Drives the program as a player would: the main window starts it, the controls get the mouse
''' events a player's pointer sends, and each modal dialog that opens is handed to the next queued
''' answer.
''' </summary>
Friend Module Play

    Friend Window As MainWindow
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private WithEvents Watcher As Timer
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly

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
    ''' 「始めから」 on the title and いいえ to the opening, which leaves the kingdom screen of a new game.
    ''' </summary>
    Friend Function NewGame() As KingdomScreen
        Start()
        Answer(False)
        Run(Field(Window, "cTitle"), "lblStart_Click", Nothing, EventArgs.Empty)
        Return Kingdom()
    End Function

    Friend Function Kingdom() As KingdomScreen
        Return CType(Field(Window, "cMain"), KingdomScreen)
    End Function

    ''' <summary>
    ''' A private field of the object or its base classes; a WithEvents field is read through the
    ''' property Visual Basic puts in front of it.
    ''' </summary>
    Friend Function Field(ByVal owner As Object, ByVal name As String) As Object
        Dim t As Type = owner.GetType()
        Do While t IsNot Nothing
            Dim p As PropertyInfo = t.GetProperty(name, Flags)
            If p IsNot Nothing Then Return p.GetValue(owner)
            Dim f As FieldInfo = t.GetField(name, Flags)
            If f IsNot Nothing Then Return f.GetValue(owner)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(owner.GetType().Name, name)
    End Function

    ''' <summary>
    ''' Runs a private method of the object or its base classes, such as an event handler.
    ''' </summary>
    Friend Function Run(ByVal owner As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim t As Type = owner.GetType()
        Do While t IsNot Nothing
            For Each m As MethodInfo In t.GetMethods(Flags)
                If m.Name = name AndAlso m.GetParameters().Length = args.Length Then Return m.Invoke(owner, args)
            Next
            t = t.BaseType
        Loop
        Throw New MissingMethodException(owner.GetType().Name, name)
    End Function

    Private Function Mouse(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.None) As MouseEventArgs
        Return New MouseEventArgs(button, If(button = MouseButtons.None, 0, 1), x, y, 0)
    End Function

    ''' <summary>
    ''' Points at the middle of a button and clicks it.
    ''' </summary>
    Friend Sub Press(ByVal button As GraphicalButton)
        Run(button, "DisplayBox_MouseMove", Nothing, Mouse(button.Width \ 2, button.Height \ 2))
        Run(button, "DisplayBox_Click", Nothing, EventArgs.Empty)
    End Sub

    Friend Sub Press(ByVal label As GraphicalLabel, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Run(label, "Disp_MouseUp", Nothing, Mouse(5, 5, button))
    End Sub

    ''' <summary>
    ''' Clicks the OK label of a dialog.
    ''' </summary>
    Friend Sub Confirm(ByVal dialog As Form)
        Press(CType(Field(dialog, "cmdOK"), GraphicalLabel))
    End Sub

    ''' <summary>
    ''' Points at a data row of a list (row 0 is the first under the header) and clicks it.
    ''' </summary>
    Friend Sub PickRow(ByVal grid As GraphicalGrid, ByVal row As Integer)
        Dim height As Integer = grid.RowHeight
        Run(grid, "DisplayBox_MouseMove", Nothing, Mouse(30, (row + 1) * height + height \ 2))
        Run(grid, "DisplayBox_Click", Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Points at a map cell (row 1-5, column 1-8) of the area on screen and clicks it.
    ''' </summary>
    Friend Sub ClickCell(ByVal row As Integer, ByVal col As Integer)
        Dim x As Integer = 400 + (col - 1) * 80 + 40
        Dim y As Integer = 180 + (row - 1) * 80 + 40
        ' DispMouseUp runs Application.DoEvents, which delivers the real pointer's queued moves, so
        ' the pointer is put on this cell and its move waited for first.
        Run(Kingdom(), "DispMouseMove", Nothing, Mouse(0, 0))
        Cursor.Position = CType(Field(Kingdom(), "Disp"), Control).PointToScreen(New Point(x, y))
        For i As Integer = 1 To 100
            Application.DoEvents()
            If CInt(Field(Kingdom(), "hoverTileRow")) = row AndAlso CInt(Field(Kingdom(), "hoverTileCol")) = col Then Exit For
            Threading.Thread.Sleep(10)
        Next
        Run(Kingdom(), "DispMouseMove", Nothing, Mouse(x, y))
        Run(Kingdom(), "DispMouseUp", Nothing, Mouse(x, y, MouseButtons.Left))
    End Sub

    ''' <summary>
    ''' 次のターン; the messages of the turn are answered as queued, and the rest cancelled.
    ''' </summary>
    Friend Sub NextTurn()
        Press(CType(Field(Kingdom(), "cmdNextTurn"), GraphicalButton))
    End Sub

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
