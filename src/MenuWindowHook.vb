' Subclasses a menu window through NativeWindow to paint a custom frame in colours taken from a
' DotNetColourManager. Both non-client paints and WM_PRINT requests end in DrawBorder. DrawBorder
' draws a dark outer line, two rings in the background colour and a margin strip at the left. A
' nonzero topItemWidth also repaints part of the top edge in the background colour.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class MenuWindowHook
    Inherits NativeWindow
    Dim colours As DotNetColourManager
    Dim topItemWidth As Integer

    Public Sub New(ByVal colours As DotNetColourManager, ByVal topItemWidth As Integer)
        Me.colours = colours
        Me.topItemWidth = topItemWidth
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case &H85 'WM_NCPAINT
                ' GetWindowDC covers the whole window, including its frame. The base handler is
                ' not called, so this drawing replaces the default frame.
                Dim h As IntPtr = Win32.GetWindowDC(m.HWnd)
                Dim g As Graphics = Graphics.FromHdc(h)
                DrawBorder(g)
                Win32.ReleaseDC(m.HWnd, h)
                g.Dispose()
                m.Result = IntPtr.Zero
            Case &H317 'WM_PRINT
                ' For WM_PRINT the base renders first, then the frame is drawn over that
                ' output into the supplied DC, which stays the caller's to release.
                MyBase.WndProc(m)
                Dim hdc As IntPtr = m.WParam
                Dim g As Graphics = Graphics.FromHdc(hdc)
                DrawBorder(g)
                g.Dispose()
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Sub DrawBorder(ByVal g As Graphics)
        ' For a 200x100 area the outer rectangle is (0,0,199,99). After the two insets it is
        ' (2,2,195,95), and shifting back by one gives X=1, Y=1 and a bottom of 98. The margin
        ' lines below therefore run down columns 1 and 2 and span x=1 to 25 at the top and bottom.
        Dim shiftRect As Rectangle = New Rectangle(0, 0, CType(g.VisibleClipBounds.Width, Integer) - 1, CInt(g.VisibleClipBounds.Height) - 1)
        Dim colour As Pen = New Pen(colours.MenuBackground.Color)
        Dim margin As Pen = New Pen(colours.MenuMargin.Color)
        g.DrawRectangle(SystemPens.ControlDarkDark, shiftRect)
        shiftRect.Inflate(-1, -1)
        g.DrawRectangle(colour, shiftRect)
        shiftRect.Inflate(-1, -1)
        g.DrawRectangle(colour, shiftRect)

        shiftRect.X = shiftRect.X - 1
        shiftRect.Y = shiftRect.Y - 1
        shiftRect.Height = shiftRect.Height + 2
        g.DrawLine(margin, shiftRect.X, shiftRect.Y, shiftRect.X, shiftRect.Bottom)
        g.DrawLine(margin, shiftRect.X + 1, shiftRect.Y, shiftRect.X + 1, shiftRect.Bottom)
        g.DrawLine(margin, shiftRect.X, shiftRect.Y, shiftRect.X + 24, shiftRect.Y)
        g.DrawLine(margin, shiftRect.X, shiftRect.Y + 1, shiftRect.X + 24, shiftRect.Y + 1)
        g.DrawLine(margin, shiftRect.X, shiftRect.Bottom, shiftRect.X + 24, shiftRect.Bottom)
        g.DrawLine(margin, shiftRect.X, shiftRect.Bottom - 1, shiftRect.X + 24, shiftRect.Bottom - 1)
        ' With topItemWidth 60, the top edge from x=1 to x=58 is redrawn in the background colour
        ' over the dark outline.
        If topItemWidth <> 0 Then g.DrawLine(colour, 1, 0, topItemWidth - 2, 0)
        margin.Dispose()
        colour.Dispose()
    End Sub

End Class
