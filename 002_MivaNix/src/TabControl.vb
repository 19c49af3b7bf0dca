' Draws a tab strip with rounded, gradient-filled tabs, optional close boxes and a framed page
' area, and keeps a context menu that lists every tab so a hidden tab can be selected. Mouse moves
' repaint only the close boxes whose hover state changed, and a mouse down on a close box raises
' TabClosed without removing the page itself. WndProc watches for the native scroll arrows being
' created and wraps them in NativeUpDown, whose right click opens the same menu. The menu is
' filled as pages are added and renamed, and menu position i is taken to be tab position i
' throughout.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text

Public Class TabControl
    Inherits System.Windows.Forms.TabControl

#Region "Variables"

    ''' <summary>
    ''' oldMouseLocation holds the last mouse position seen by OnMouseMove, or (-1,-1) before any
    ''' move and after the mouse leaves, so the next move compares against a point left of and above
    ''' the client area.
    ''' </summary>
    Private oldMouseLocation As New Point(-1, -1), upDown As NativeUpDown, tabMenu As ContextMenuStrip
    Private tabNamesFixed As Boolean, upDownTip As ToolTip

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised with action Deselected when a close box is clicked; a handler must remove the page
    ''' itself if the tab is to go away.
    ''' </summary>
    Public Event TabClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs)

    Public Sub New()
        ' Enable double buffering to virtually eliminate flickering
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)

        tabMenu = New ContextMenuStrip()
        AddHandler tabMenu.ItemClicked, AddressOf tabMenu_ItemClicked

        upDownTip = New ToolTip()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns a 12x12 box whose right edge sits 4 px inside the drawn tab and which is centred
    ''' vertically. For a tab whose draw rect is (100,2,79,20), X = 179-16 = 163 and Y = 2+10-6 = 6.
    ''' </summary>
    Public Function GetTabCloseButtonRect(ByVal index As Integer) As Rectangle

        Dim closeButtonRect As New Rectangle(), tabDrawRect As Rectangle = GetTabDrawRect(index)

        closeButtonRect.X = tabDrawRect.Right - 16
        closeButtonRect.Y = tabDrawRect.Y + tabDrawRect.Height \ 2 - 6
        closeButtonRect.Width = 12
        closeButtonRect.Height = 12

        Return closeButtonRect

    End Function

    Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)

        ' Subscribe to the new TabPages TextChanged event
        AddHandler e.Control.TextChanged, AddressOf tabPage_TextChanged

        ' Add the name of new TabPage to the menu
        tabMenu.Items.Add(New ToolStripMenuItem(e.Control.Text, Nothing, Nothing, e.Control.Name))

        MyBase.OnControlAdded(e)

    End Sub

    Protected Overrides Sub OnControlRemoved(ByVal e As System.Windows.Forms.ControlEventArgs)

        RemoveHandler e.Control.TextChanged, AddressOf tabPage_TextChanged
        tabMenu.Items.RemoveByKey(e.Control.Name)
        MyBase.OnControlRemoved(e)

    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        oldMouseLocation.X = -1
        oldMouseLocation.Y = -1
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)

        ' Compare tab close buttons and invalidate if needed
        For i As Integer = 0 To TabCount - 1
            Dim page As TabPageEx = TryCast(TabPages(i), TabPageEx)
            If page IsNot Nothing AndAlso page.CloseButtonVisible Then
                Dim closeButtonRect As Rectangle = GetTabCloseButtonRect(i)
                Dim containsMouseLocation As Boolean = closeButtonRect.Contains(e.Location)
                Dim containsMouseOldLoc As Boolean = closeButtonRect.Contains(oldMouseLocation)
                ' Only a box the mouse has just entered or left is repainted, so hover
                ' highlighting avoids a full repaint on every move.
                If containsMouseLocation <> containsMouseOldLoc Then
                    Invalidate(closeButtonRect)
                End If
            End If
        Next
        oldMouseLocation = e.Location

        MyBase.OnMouseMove(e)

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)

        ' Close the TabPage if the close button was clicked
        For i As Integer = 0 To TabCount - 1
            Dim page As TabPageEx = TryCast(TabPages(i), TabPageEx)
            If page IsNot Nothing AndAlso page.CloseButtonVisible Then
                Dim closeButtonRect As Rectangle = GetTabCloseButtonRect(i)
                ' At most one page is reported per click, because of the Exit For below.
                If closeButtonRect.Contains(e.Location) Then
                    OnTabClosed(New TabControlEventArgs(page, i, TabControlAction.Deselected))
                    Exit For
                End If
            End If
        Next

        ' Show menu when dropdown is clicked
        Dim tabListRect As Rectangle = GetTabDropDownRect()
        ' The drop-down area is tested on every click, after any close box, so one click can both
        ' report a close and open the menu.
        If tabListRect.Contains(e.Location) Then
            tabMenu.Show(Me, tabListRect.Location)
        End If

        MyBase.OnMouseDown(e)

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        ' MousePosition is in screen coordinates; converting it lets hover colours match the hit
        ' tests in the mouse handlers.
        Dim cursorPosition As Point = PointToClient(MousePosition)

        ' Draw each tab
        For i As Integer = 0 To TabCount - 1

            Dim tabRect As Rectangle = GetTabRect(i)

            ' Dont paint tabs outside cliprectangle
            If tabRect.Right < e.ClipRectangle.X Then
                Continue For
            ElseIf tabRect.X > e.ClipRectangle.Right Then
                Exit For
            End If

            Dim drawRect As Rectangle = GetTabDrawRect(i)

            ' Background
            Dim hoverTab As Boolean = tabRect.Contains(cursorPosition)
            Using path As GraphicsPath = New GraphicsPath()
                ' The outline runs up the left side, across two 6x6 corner arcs (radius 3) and
                ' down the right side; the bottom is left open so the tab merges with the page
                ' area.
                path.AddLine(drawRect.X, drawRect.Bottom, drawRect.X, drawRect.Y + 3)
                path.AddArc(drawRect.X, drawRect.Y, 6, 6, 180, 90)
                path.AddArc(drawRect.Right - 7, drawRect.Y, 6, 6, 270, 90)
                path.AddLine(drawRect.Right - 1, drawRect.Y + 3, drawRect.Right - 1, drawRect.Bottom)
                ' Selected tabs fade from light gray to white, hovered tabs from light gray to a
                ' darker gray, and other tabs start darker.
                Using fillBrush As LinearGradientBrush = If(i = SelectedIndex, New LinearGradientBrush(drawRect, Color.FromArgb(220, 220, 220), Color.White, LinearGradientMode.Vertical), If(hoverTab, New LinearGradientBrush(drawRect, Color.FromArgb(220, 220, 220), Color.FromArgb(165, 165, 165), LinearGradientMode.Vertical), New LinearGradientBrush(drawRect, Color.FromArgb(192, 192, 192), Color.FromArgb(165, 165, 165), LinearGradientMode.Vertical)))
                    e.Graphics.FillPath(fillBrush, path)
                End Using

                ' Border Edge
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                ' Anti-aliasing is switched on for the outline only and put back to None in
                ' Finally, so later boxes and rectangles stay crisp even if drawing throws.
                Try
                    Using edgeBrush As LinearGradientBrush = If(i = SelectedIndex, New LinearGradientBrush(drawRect, Color.FromArgb(228, 228, 228), Color.White, LinearGradientMode.Vertical), If(hoverTab, New LinearGradientBrush(drawRect, Color.FromArgb(228, 228, 228), Color.FromArgb(190, 190, 190), LinearGradientMode.Vertical), New LinearGradientBrush(drawRect, Color.FromArgb(210, 210, 210), Color.FromArgb(190, 190, 190), LinearGradientMode.Vertical)))
                        Using edgePen As Pen = New Pen(edgeBrush)
                            e.Graphics.DrawPath(edgePen, path)
                        End Using
                    End Using
                Finally
                    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                End Try
            End Using

            ' Close button
            Dim page As TabPageEx = TryCast(TabPages(i), TabPageEx)
            If page IsNot Nothing AndAlso page.CloseButtonVisible Then
                Dim closeButtonRect As Rectangle = GetTabCloseButtonRect(i)
                Dim hoverButton As Boolean = closeButtonRect.Contains(cursorPosition)

                ' Box
                closeButtonRect.Width -= 1
                closeButtonRect.Height -= 1
                Using boxPen As Pen = If(hoverButton, New Pen(Color.Black), If(i = SelectedIndex, New Pen(Color.DarkGray), New Pen(Color.Gray)))
                    e.Graphics.DrawRectangle(boxPen, closeButtonRect)
                End Using

                ' Cross
                closeButtonRect.Inflate(-2, -2)
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Try
                    Using crossPen As Pen = If(hoverButton, New Pen(Color.Black, 2), If(i = SelectedIndex, New Pen(Color.DarkGray, 2), New Pen(Color.Gray, 2)))
                        e.Graphics.DrawLine(crossPen, closeButtonRect.X, closeButtonRect.Y, closeButtonRect.Right, closeButtonRect.Bottom)
                        e.Graphics.DrawLine(crossPen, closeButtonRect.Right, closeButtonRect.Y, closeButtonRect.X, closeButtonRect.Bottom)
                    End Using
                Finally
                    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                End Try
            End If

            ' Title
            Dim title As String = TabPages(i).Text
            ' Blank or whitespace titles are skipped; text is nudged 2 px right and centred
            ' vertically in the tab.
            If title IsNot Nothing AndAlso title.Trim().Length > 0 Then
                drawRect.X += 2
                Using sf As StringFormat = New StringFormat()
                    sf.LineAlignment = StringAlignment.Center
                    Using textBrush As SolidBrush = New SolidBrush(Parent.ForeColor)
                        e.Graphics.DrawString(title, Font, textBrush, drawRect, sf)
                    End Using
                End Using
            End If

        Next

        ' Border
        Dim borderRect As Rectangle = Me.ClientRectangle
        ' The page frame starts 3 px below the tab row and is drawn only if the clip region
        ' reaches that far. With a 300x200 client area and ItemSize.Height 20 it becomes
        ' (3,23,294,174).
        borderRect.Y += ItemSize.Height + 3
        If e.ClipRectangle.Bottom >= borderRect.Y Then
            borderRect.X += 3
            borderRect.Width -= 6
            borderRect.Height -= ItemSize.Height + 6
            If SelectedTab IsNot Nothing Then
                ' The 2 px frame takes the selected page's BackColor, so the tab and its page read
                ' as one surface.
                Using borderPen As Pen = New Pen(SelectedTab.BackColor, 2)
                    e.Graphics.DrawRectangle(borderPen, borderRect)
                End Using
            End If
        End If

        ' Called after the custom drawing so Paint subscribers draw on top of it.
        MyBase.OnPaint(e)

    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        ' Make the backcolor transparent
        e.Graphics.TranslateTransform(-Left, -Top)
        InvokePaintBackground(Parent, e)

    End Sub

    Protected Overridable Sub OnTabClosed(ByVal e As TabControlEventArgs)
        RaiseEvent TabClosed(Me, e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)

        ' Intercept native UpDown creation to prevent the control from flickering
        If m.Msg = &H210 AndAlso (m.WParam.ToInt32() And &HFFFF) = 1 Then
            Dim sb As StringBuilder = New StringBuilder(160)
            GetClassName(m.LParam, sb, sb.Capacity)
            If sb.ToString() = "msctls_updown32" Then
                ' The earlier wrapper is released first, so only the newest arrow window is
                ' subclassed.
                If upDown IsNot Nothing Then
                    upDown.ReleaseHandle()
                End If
                upDown = New NativeUpDown(m.LParam)
                AddHandler upDown.MouseClick, AddressOf upDown_MouseClick
                AddHandler upDown.MouseEnter, AddressOf upDown_MouseEnter
                AddHandler upDown.MouseLeave, AddressOf upDown_MouseLeave
                ' The first time the UpDown is created set the TabPage names in the menu
                If Not tabNamesFixed Then
                    For i As Integer = 0 To TabCount - 1
                        tabMenu.Items(i).Text = TabPages(i).Text
                    Next
                    tabNamesFixed = True
                End If
            End If
        End If

        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Width loses one pixel to leave a gap between neighbouring tabs; the selected tab is raised 2
    ''' px and grown 2 px so its bottom stays level. A selected tab at (100,2,80,20) draws at
    ''' (100,0,79,22).
    ''' </summary>
    Private Function GetTabDrawRect(ByVal index As Integer) As Rectangle

        Dim drawRect As Rectangle = GetTabRect(index)
        drawRect.Width -= 1

        If index = SelectedIndex Then
            drawRect.Y -= 2
            drawRect.Height += 2
        End If

        Return drawRect

    End Function

    Private Function GetTabDropDownRect() As Rectangle
        ' A 17x19 area 2 px from the top and right edges of the client area.
        Dim dropDownRect As Rectangle = New Rectangle(ClientSize.Width - 19, 2, 17, 19)
        Return dropDownRect
    End Function

    Private Sub tabMenu_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
        ' Menu position is used directly as the tab index.
        SelectedIndex = tabMenu.Items.IndexOf(e.ClickedItem)
    End Sub

    Private Sub tabPage_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Update tab name in menu
        Dim page As TabPage = CType(sender, TabPage)
        ' The page's position among TabPages picks the menu item to rename.
        tabMenu.Items(TabPages.IndexOf(page)).Text = page.Text
    End Sub

    Private Sub upDown_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The event location is in screen coordinates, from GetMouseLocation, so it is converted
        ' before the menu opens below and to the left.
        tabMenu.Show(Me, PointToClient(e.Location), ToolStripDropDownDirection.BelowLeft)
    End Sub

    Private Sub upDown_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim pt As Point = PointToClient(MousePosition)
        ' The tip appears 18 px below the cursor and stays until MouseLeave hides it.
        upDownTip.Show("Right click to see all tabs", Me, pt.X, pt.Y + 18)
    End Sub

    Private Sub upDown_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        upDownTip.Hide(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Writes the window's class name into lpClassName, at most nMaxCount characters.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32")> Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

#Region "UpDown class"

    ''' <summary>
    ''' Subclasses the native arrow window by handle and turns its raw mouse messages into .NET
    ''' events.
    ''' </summary>
    Private Class NativeUpDown
        Inherits NativeWindow

#Region "Win32 structs"

        ''' <summary>
        ''' Fields follow the Win32 layout so the message's LParam can be read and written back as
        ''' this structure.
        ''' </summary>
        Private Structure WINDOWPOS
            Public hwnd As IntPtr
            Public hwndInsertAfter As IntPtr
            Public x As Integer
            Public y As Integer
            Public cx As Integer
            Public cy As Integer
            Public flags As Integer
        End Structure

#End Region

        ''' <summary>
        ''' The RECT is written into a Rectangle, so X and Y get the left and top screen edges while
        ''' Width and Height get right and bottom; only X and Y are read.
        ''' </summary>
        <DllImport("user32")>
        Private Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As Rectangle) As Boolean
        End Function

#Region "Variables"

        ''' <summary>
        ''' True between the first mouse move after entry and the next leave, so MouseEnter fires
        ''' once per visit.
        ''' </summary>
        Private mouseInside As Boolean

#End Region

#Region "Events"

        Public Shadows Event MouseClick As MouseEventHandler

        Public Shadows Event MouseEnter As EventHandler

        Public Shadows Event MouseLeave As EventHandler

        Public Shadows Event MouseMove As MouseEventHandler
#End Region

#Region "Methods"

        Public Sub New(ByVal handle As IntPtr)
            Me.AssignHandle(handle)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case &H46
                    ' Modify the WINDOWPOS structure to draw on top of the existing visible control. This solves an ugly flicker when more tabs are added
                    ' than can be shown at once. This flicker is more prominent if there is more than one updown control, but they have somehow managed
                    ' to ajust themselve using this mechanism
                    Dim t As WINDOWPOS = CType(m.GetLParam(GetType(WINDOWPOS)), WINDOWPOS)
                    ' The offset is applied to the position proposed in each message before the
                    ' base procedure acts on it.
                    t.x -= 1
                    t.y += 2
                    Marshal.StructureToPtr(t, m.LParam, True)
                Case &H200
                    ' Mouse enter
                    If mouseInside = False Then
                        RaiseEvent MouseEnter(Me, EventArgs.Empty)
                        mouseInside = True
                    End If
                    ' MouseMove is raised on every move, after any MouseEnter, with a screen
                    ' location.
                    Dim loc As Point = GetMouseLocation(m.LParam)
                    RaiseEvent MouseMove(Me, New MouseEventArgs(MouseButtons.None, 0, loc.X, loc.Y, 0))
                Case &H205
                    ' Right click
                    Dim loc As Point = GetMouseLocation(m.LParam)
                    ' Reported as a single right-button click at the pointer's screen location.
                    RaiseEvent MouseClick(Me, New MouseEventArgs(MouseButtons.Right, 1, loc.X, loc.Y, 0))
                Case &H2A3
                    ' Mouse leave
                    RaiseEvent MouseLeave(Me, EventArgs.Empty)
                    mouseInside = False
            End Select
            ' Every message still reaches the native procedure, so the arrows keep scrolling tabs
            ' as normal.
            MyBase.WndProc(m)
        End Sub

        Private Function GetMouseLocation(ByVal lParam As IntPtr) As Point

            Dim co As Integer = lParam.ToInt32(), rect As Rectangle
            GetWindowRect(Me.Handle, rect)

            ' The low 16 bits give x and the high bits y, both added to the window's top-left
            ' screen corner. With the window at (500,30) and LParam &H000A0005 the result is
            ' (505,40).
            Dim location As Point = New Point(rect.X + (co And &HFFFF), rect.Y + (co >> 16))
            Return location
        End Function

#End Region

    End Class

#End Region

End Class
