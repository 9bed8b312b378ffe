Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program's forms on one UI thread, as the program does, and answers its modal dialogs
''' as a user would, from a timer on that thread while a dialog is up. Message boxes are answered
''' with their first button and their texts kept in Messages; every other dialog takes the next
''' answer queued with Answer.
''' </summary>
Module Ui
    Private ui_thread As Thread
    Private invoker As Control
    Private answers As New Queue(Of Action(Of Form))
    Private answered As New HashSet(Of Form)
    Public Messages As New List(Of String)
    Public Unexpected As New List(Of String)
    Private failures As New List(Of Exception)

    Private Sub Start()
        Dim ready As New ManualResetEvent(False)
        ui_thread = New Thread(Sub()
                                   invoker = New Control
                                   invoker.CreateControl()
                                   Dim t As New Windows.Forms.Timer With {.Interval = 100}
                                   AddHandler t.Tick, AddressOf Answer_Dialogs
                                   t.Start()
                                   ready.Set()
                                   Application.Run()
                               End Sub)
        ui_thread.SetApartmentState(ApartmentState.STA)
        ui_thread.IsBackground = True
        ui_thread.Start()
        ready.WaitOne()
    End Sub

    ''' <summary>Starts work on the UI thread, for a dialog that the test then uses itself.</summary>
    Public Function Begin(ByVal work As Action) As IAsyncResult
        If ui_thread Is Nothing Then Start()
        Return invoker.BeginInvoke(Sub()
                                       Try
                                           work()
                                       Catch ex As Exception
                                           failures.Add(ex)
                                       End Try
                                   End Sub)
    End Function

    ''' <summary>Waits for work begun on the UI thread, dialogs and all.</summary>
    Public Sub Wait(ByVal started As IAsyncResult, Optional ByVal seconds As Integer = 60)
        If Not started.AsyncWaitHandle.WaitOne(seconds * 1000) Then Throw New TimeoutException("the UI did not finish")
        If failures.Count > 0 Then Throw New Exception("UI work failed", failures(0))
        Assert.Empty(Unexpected)
    End Sub

    Public Sub Run(ByVal work As Action, Optional ByVal seconds As Integer = 60)
        Wait(Begin(work), seconds)
    End Sub

    Public Function Run(Of T)(ByVal work As Func(Of T)) As T
        Dim value As T
        Run(Sub() value = work())
        Return value
    End Function

    Public Sub Forget()
        SyncLock answers
            answers.Clear()
        End SyncLock
        Messages.Clear()
        Unexpected.Clear()
        failures.Clear()
    End Sub

    Public Sub Answer(ByVal ParamArray steps() As Action(Of Form))
        SyncLock answers
            For Each s In steps
                answers.Enqueue(s)
            Next
        End SyncLock
    End Sub

    ''' <summary>Clicks a button later from the message loop, so a dialog that it opens is answered too.</summary>
    Public Sub Click(ByVal button As Button)
        button.BeginInvoke(Sub() button.PerformClick())
    End Sub

    ''' <summary>Types a path into a file dialog, picks a filter and presses Open or Save.</summary>
    Public Function Choose(ByVal path As String, Optional ByVal filter As Integer = 1) As Action(Of Form)
        Return Sub(f)
                   Dim dialog = Field(f, "owner")
                   CType(Field(dialog, "fileTypeComboBox"), ComboBox).SelectedIndex = filter - 1
                   CType(Field(dialog, "fileNameComboBox"), ComboBox).Text = path
                   Click(Field(dialog, "openSaveButton"))
               End Sub
    End Function

    ''' <summary>Lets the next queued answer go to a dialog that stayed open after its last one.</summary>
    Public Sub Again(ByVal dialog As Form)
        answered.Remove(dialog)
    End Sub

    Public Function Field(ByVal o As Object, ByVal name As String) As Object
        Dim t As Type = o.GetType
        While t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing
            t = t.BaseType
        End While
        Return t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(o)
    End Function

    Private Sub Answer_Dialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If Not f.Modal OrElse Not f.Visible OrElse answered.Contains(f) Then Continue For
            answered.Add(f)
            Dim closed As EventHandler = Nothing
            closed = Sub()
                         answered.Remove(f)
                         RemoveHandler f.VisibleChanged, closed
                     End Sub
            AddHandler f.VisibleChanged, closed
            If f.GetType.Name = "MessageBoxForm" Then
                Messages.Add(Field(f, "msgbox_text"))
                Click(CType(Field(f, "buttons"), Button())(0))
            ElseIf answers.Count > 0 Then
                ' A failed answer closes its dialog, so the program goes on and the test reports it.
                Try
                    SyncLock answers
                        answers.Dequeue()(f)
                    End SyncLock
                Catch ex As Exception
                    failures.Add(ex)
                    f.DialogResult = DialogResult.Cancel
                End Try
            Else
                Unexpected.Add(f.Text)
                f.DialogResult = DialogResult.Cancel
            End If
            Exit For
        Next
    End Sub
End Module
