<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A toolbar whose protected mouse and message handlers a test can reach, standing in for the
''' window messages a user's mouse would send.
''' </summary>
Public Class TestToolbar
    Inherits DotNetToolbar

    ''' <summary>
    ''' These helpers call the protected handlers directly with built MouseEventArgs. No window
    ''' messages are involved, so nothing depends on the real cursor or on focus.
    ''' </summary>
    Public Sub MoveTo(ByVal x As Integer, ByVal y As Integer)
        OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
    End Sub

    Public Sub Press(ByVal x As Integer, ByVal y As Integer)
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Public Sub Release(ByVal x As Integer, ByVal y As Integer)
        OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>
    ''' The move comes before the press and the release, so the toolbar sees the hover at that point
    ''' first, as it would during a real click.
    ''' </summary>
    Public Sub ClickAt(ByVal x As Integer, ByVal y As Integer)
        MoveTo(x, y)
        Press(x, y)
        Release(x, y)
    End Sub

    Public Sub LeaveToolbar()
        OnMouseLeave(EventArgs.Empty)
    End Sub

    Public Sub Send(ByRef m As Message)
        WndProc(m)
    End Sub

    ''' <summary>
    ''' Paints the whole client rectangle into any Graphics, such as one drawing onto a bitmap, so
    ''' tests can read the resulting pixels.
    ''' </summary>
    Public Sub PaintTo(ByVal g As Graphics)
        OnPaint(New PaintEventArgs(g, ClientRectangle))
    End Sub
End Class

Friend Module Helpers

    ''' <summary>
    ''' Shows the toolbar on a form of the given client width, as a program would.
    ''' </summary>
    Function Show(ByVal toolbar As DotNetToolbar, Optional ByVal width As Integer = 600) As Form
        ' The client area is 120 pixels high. DoEvents processes the pending messages so that
        ' layout and handle creation are finished before the caller asserts anything.
        Dim form As New Form()
        form.ClientSize = New Size(width, 120)
        form.Controls.Add(toolbar)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Each call builds three solid squares of the given size: Red at index 0, Lime at 1 and Blue
    ''' at 2. Tests check for these exact colours in the painted pixels.
    ''' </summary>
    Function Images(ByVal size As Integer) As ImageList
        Dim list As New ImageList()
        list.ImageSize = New Size(size, size)
        For Each c As Color In New Color() {Color.Red, Color.Lime, Color.Blue}
            Dim b As New Bitmap(size, size)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(c)
            End Using
            list.Images.Add(b)
        Next
        Return list
    End Function

    Function Button(ByVal toolbar As DotNetToolbar, ByVal text As String, Optional ByVal imageIndex As Integer = 0) As DotNetToolbarButtonItem
        Dim item As New DotNetToolbarButtonItem()
        item.Text = text
        item.ImageIndex = imageIndex
        toolbar.Buttons.Add(item)
        Return item
    End Function

    Function Centre(ByVal item As DotNetToolbarItem) As Point
        Dim r As Rectangle = item.ButtonBounds
        ' Integer division rounds down. For example, bounds (10, 2, 23, 22) give the point (21,
        ' 13).
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    Function Same(ByVal a As Color, ByVal b As Color) As Boolean
        ' Compares only the ARGB values, because Color equality also compares names. Color.Red and
        ' FromArgb(255, 0, 0) are unequal under that equality but the same here.
        Return a.ToArgb() = b.ToArgb()
    End Function

    ''' <summary>
    ''' The area's Right and Bottom are exclusive. A pixel counts as dark when its brightness is
    ''' below 0.3.
    ''' </summary>
    Function HasDarkPixels(ByVal b As Bitmap, ByVal area As Rectangle) As Boolean
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If b.GetPixel(x, y).GetBrightness() < 0.3 Then Return True
            Next
        Next
        Return False
    End Function

End Module
