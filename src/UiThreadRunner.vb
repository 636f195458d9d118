''' <summary>
''' Runs an action on the thread that owns a control, marshalling when needed.
''' </summary>
Module UiThreadRunner

Public Sub runUI(control As Control, runnable As Action)
    Try
        If control.InvokeRequired Then
            ' Invoke waits until the action has finished on the owning thread.
            control.Invoke(runnable)
        Else
            runnable.Invoke()
        End If
    Catch
    End Try
End Sub
End Module
