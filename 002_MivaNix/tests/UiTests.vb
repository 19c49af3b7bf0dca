Imports System.Drawing
Imports System.Reflection

' Controls and listeners of a program's windows, made on the tests' UI thread (under Xvfb).
Public Class UiTests
    ' A left click, as the control's message handling passes it on.
    Private Shared Sub Click(control As Control, location As Point)
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {New MouseEventArgs(MouseButtons.Left, 1, location.X, location.Y, 0)})
    End Sub

    <Fact>
    Public Sub TabControlReportsCloseButtonClicks()
        ' Its message handling asks user32 for child window class names, which Mono lacks; a
        ' program's thread exception handler takes those errors.
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(sender, e) Debug.WriteLine(e.Exception.Message)
        UiThread.Invoke(
            Sub()
                AddHandler Application.ThreadException, onError
                Using form As New Form With {.ClientSize = New Size(400, 200)}
                    Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
                    tabs.TabPages.Add(New TabPageEx("Alpha") With {.Name = "a", .CloseButtonVisible = True})
                    tabs.TabPages.Add(New TabPageEx("Beta") With {.Name = "b"})
                    tabs.TabPages.Add(New TabPageEx("Gamma") With {.Name = "c", .CloseButtonVisible = True})
                    form.Controls.Add(tabs)
                    form.Show()
                    Dim closed As New List(Of String)
                    AddHandler tabs.TabClosed, Sub(sender, e) closed.Add(e.TabPage.Name & e.TabPageIndex)
                    tabs.SelectedIndex = 2
                    tabs.Refresh()
                    Application.DoEvents()
                    ' The close button lies inside its tab, selected or not; Beta has none.
                    For i As Integer = 2 To 0 Step -1
                        Dim button As Rectangle = tabs.GetTabCloseButtonRect(i)
                        Assert.True(tabs.GetTabRect(i).Contains(button), "button " & i)
                        Click(tabs, New Point(button.X + 6, button.Y + 6))
                    Next
                    ' The page is left to the handler to remove.
                    Assert.Equal({"c2", "a0"}, closed.ToArray)
                    Assert.Equal(3, tabs.TabCount)
                    ' A page taken out may still change its text.
                    Dim removed As TabPage = tabs.TabPages(1)
                    tabs.TabPages.Remove(removed)
                    removed.Text = "Beta 2"
                End Using
                RemoveHandler Application.ThreadException, onError
            End Sub)
    End Sub

    <Fact>
    Public Sub TextBoxTraceListenerAppendsFromAnyThread()
        Dim box As TextBox = UiThread.Invoke(Function() New TextBox With {.Multiline = True})
        UiThread.Invoke(Function() box.Handle)
        Dim source As New TraceSource("TextBoxTest", SourceLevels.All)
        source.Listeners.Add(New TextBoxTraceListener(box, "box"))
        ' From another thread the text is posted to the box's thread, in order.
        source.TraceEvent(TraceEventType.Information, 1, "first")
        UiThread.Invoke(Sub() source.TraceEvent(TraceEventType.Warning, 2, "second"))
        Dim text As String = UiThread.Invoke(Function() box.Text)
        Assert.Matches("^TextBoxTest Information: 1 : first\r?\nTextBoxTest Warning: 2 : second\r?\n$", text)
        ' Once the box is gone, writes are dropped.
        UiThread.Invoke(Sub()
                            box.Dispose()
                            source.TraceEvent(TraceEventType.Information, 3, "late")
                        End Sub)
    End Sub

    <Fact>
    Public Sub WebAutomationRaisesPlayChannel()
        Dim automation As New amcWebAutomation
        automation.PlayChannel(1, "stop", "none")
        Dim played As String = Nothing
        AddHandler automation.OnPlayChannel, Sub(channel, state, name) played = channel & " " & state & " " & name
        automation.PlayChannel(5, "play", "News")
        Assert.Equal("5 play News", played)
    End Sub
End Class
