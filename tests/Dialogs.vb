Imports System.Windows.Forms

''' <summary>Answers the modal windows (message boxes, dialogs) that the code under test opens, as a user would.</summary>
Friend Module Dialogs

    ''' <summary>
    ''' Runs body; every modal window that opens meanwhile is handed to answer (which clicks or
    ''' closes it) and its caption and text are returned in order of appearance.
    ''' </summary>
    Function Answering(answer As Action(Of Form), body As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f.Visible AndAlso f.Modal AndAlso handled.Add(f) Then
                        seen.Add(Shown(f))
                        answer(f)
                    End If
                Next
            End Sub
        timer.Start()
        Try
            body()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>Closes each window, as the close box or the OK of a message box does.</summary>
    Sub CloseIt(f As Form)
        f.Close()
    End Sub

    ''' <summary>The window's text: a message box's message (Mono keeps it in msgbox_text), else the texts of its controls.</summary>
    Private Function Shown(f As Form) As String
        Dim msg As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If msg IsNot Nothing Then Return CStr(msg.GetValue(f))
        Return String.Join(" ", AllTexts(f))
    End Function

    Private Iterator Function AllTexts(c As Control) As IEnumerable(Of String)
        For Each child As Control In c.Controls
            If Not String.IsNullOrEmpty(child.Text) Then Yield child.Text
            For Each t As String In AllTexts(child)
                Yield t
            Next
        Next
    End Function

End Module
