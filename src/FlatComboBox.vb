' Draws a flat look over a standard ComboBox and adds grey placeholder text for the editable
' drop-down style. Each time the native control paints, and whenever hover, focus or enabled state
' changes, DrawFlatCombo takes the window DC and repaints the border, the text-area edge and the
' arrow button on top of it. Hover comes from mouse enter and leave and from WM_SETCURSOR. Because
' the edit child takes mouse input, a subclassed edit window also starts a 20 ms timer on mouse
' moves, and the timer polls until the cursor has left both windows. The edit subclass is attached
' when the handle is created and released when it is destroyed.
#Region " Option Statements "

Option Strict On
Option Explicit On

#End Region

#Region " Imports "

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.ComboBox
Imports System.Windows.Forms.ComboBox.ObjectCollection
Imports System.Windows.Forms.Design


#End Region

#Region " FlatComboBox "

Public Class FlatComboBox
    Inherits ComboBox

#Region " Win32 "

    Private Class Win32

        Public Declare Function GetDC Lib "user32" _
            (ByVal hwnd As IntPtr) As IntPtr

        Public Declare Function ReleaseDC Lib "user32" _
            (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Boolean

        Public Declare Function GetWindow Lib "user32" _
            (ByVal hwnd As IntPtr, ByVal wCmd As Integer) As IntPtr

        Public Declare Function SetWindowText Lib "user32" Alias "SetWindowTextA" _
            (ByVal hwnd As IntPtr, ByVal lpString As String) As Boolean

        Public Declare Function GetWindowRect Lib "user32" _
            (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Boolean

        Public Declare Function PtInRect Lib "user32" _
            (ByRef lpRect As RECT, ByVal x As Integer, ByVal y As Integer) As Boolean

        ''' <summary>
        ''' Matches the Win32 RECT layout field for field, so GetWindowRect can fill it by
        ''' reference. Width and Height are plain differences: Left 10 and Right 30 give 20.
        ''' </summary>
        Public Structure RECT

            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer

            Public ReadOnly Property Width() As Integer
                Get
                    Return Right - Left
                End Get
            End Property

            Public ReadOnly Property Height() As Integer
                Get
                    Return Bottom - Top
                End Get
            End Property

        End Structure

        Public Const WM_CHAR As Integer = &H102
        Public Const WM_PAINT As Integer = &HF
        Public Const WM_SETCURSOR As Integer = &H20
        Public Const WM_MOUSEMOVE As Integer = &H200

    End Class

#End Region

    ' fields
    Private _textBoxWindow As ChildTextBoxWindow
    ''' <summary>
    ''' True while the cursor counts as over the control or its edit child; it selects the hot
    ''' border and button colours in DrawFlatComboBox.
    ''' </summary>
    Private _mouseHover As Boolean
    Private _initialText As String = ""

    'New Functionality
    Private _showInitialText As Boolean
    ''' <summary>
    ''' Pixel width kept for the drop-down button: the text area is narrowed by it, and the button
    ''' sits at the right edge, or at the left edge in right-to-left layout.
    ''' </summary>
    Private Const ARROWWIDTH As Integer = 13

    ''' <summary>
    ''' Supplies the HotBorder, HotBackground and PushedBackground brushes and pens used when
    ''' drawing.
    ''' </summary>
    Friend colours As DotNetColourManager
    Friend oldColours As DotNetColourManager

    '' Mouse Leave Timer ''
    Private mouseLeaveTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' ResizeRedraw makes every size change repaint the whole control. The leave timer is only
    ''' prepared here and stays off until the edit child reports a mouse move.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        colours = New DotNetColourManager()
        mouseLeaveTimer = New System.Windows.Forms.Timer
        mouseLeaveTimer.Interval = 20
        AddHandler mouseLeaveTimer.Tick, AddressOf OnMouseLeaveTimerTick
    End Sub

    Private Sub OnTextBoxMouseMove()
        mouseLeaveTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Runs while the cursor may be over the edit child. Leaving the edit window stops the timer,
    ''' but hover is cleared only if the cursor is also outside the combo's client area, so moving
    ''' from the text onto the arrow keeps the hot look. This tick reads the edit window's handle,
    ''' which is why OnHandleDestroyed turns the timer off first.
    ''' </summary>
    Private Sub OnMouseLeaveTimerTick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim rec As New Win32.RECT
        Win32.GetWindowRect(_textBoxWindow.Handle, rec)

        If Not Win32.PtInRect(rec, Cursor.Position.X, Cursor.Position.Y) Then
            mouseLeaveTimer.Enabled = False

            If (Not Me.ClientRectangle.Contains(Me.PointToClient(Cursor.Position))) Then

                _mouseHover = False
                DrawFlatCombo()

            End If

        End If

    End Sub

#Region " New Properties "

    ''' <summary>
    ''' Placeholder text. The display reacts only when Text is set, focus changes or the handle is
    ''' created, not when this value is assigned.
    ''' </summary>
    Public Property InitialText() As String
        Get
            Return _initialText
        End Get
        Set(ByVal Value As String)
            _initialText = Value
        End Set
    End Property

    ''' <summary>
    ''' Every assignment goes through UpdateShowInitialText, including the ones the placeholder
    ''' logic makes itself, so the placeholder is shown or removed to match the new text.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            UpdateShowInitialText()
        End Set
    End Property

#End Region

#Region " New Methods "

    ''' <summary>
    ''' Paints outside the normal paint cycle by taking the window's device context directly, so
    ''' state changes restyle the control at once. The Finally block frees both the Graphics and the
    ''' DC even if drawing throws.
    ''' </summary>
    Private Sub DrawFlatCombo()
        Dim hDC As IntPtr = Win32.GetDC(Me.Handle)
        Dim g As Graphics = Graphics.FromHdc(hDC)

        Try
            DrawFlatComboBox(g)
        Finally
            g.Dispose()
            Win32.ReleaseDC(Me.Handle, hDC)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the look on ClientRectangle in layers, each drawn over the last. For a 121x21 client
    ''' area the border covers 0,0 to 120,20. The inner ring starts at 1,1 and is 105 wide, stopping
    ''' short of the button. The button is X 107, Y 1, 13 wide and 19 high. Its face, inset by one,
    ''' is 108,2,11,17, and that rectangle is handed to the arrow drawing.
    ''' </summary>
    Private Sub DrawFlatComboBox(ByVal g As Graphics)
        Dim r As Rectangle = Me.ClientRectangle

        '' STEP1: draw the borders ''
        r.Width -= 1
        r.Height -= 1

        If (Enabled) Then
            If (_mouseHover = True) Or Me.ContainsFocus Then
                g.DrawRectangle(colours.HotBorder, r)
            Else
                g.DrawRectangle(SystemPens.Control, r)
            End If
        Else
            g.DrawRectangle(SystemPens.ControlDark, r)
        End If

        '' STEP2: draw the white background (when disabled, leave gray)''
        r.Inflate(-1, -1)
        r.Width -= ARROWWIDTH
        ' In right-to-left layout the button is on the left, so the ring also moves right by the
        ' button width instead of only getting narrower.
        If Me.RightToLeft = RightToLeft.Yes Then
            r.X += ARROWWIDTH
        End If
        If (Enabled) Then
            g.DrawRectangle(Pens.White, r)
        Else
            g.DrawRectangle(SystemPens.Control, r)
        End If

        '' STEP3: draw the dropdown button [base it on the real HorizontalScrollBarArrow metric] ''
        r = Me.ClientRectangle
        r.Inflate(-1, -1)
        If Me.RightToLeft = RightToLeft.Yes Then
            ' This works out to ARROWWIDTH + 1, so X is 14 whatever the system metric is; only the
            ' width below depends on the metric.
            r.X = SystemInformation.HorizontalScrollBarArrowWidth - (SystemInformation.HorizontalScrollBarArrowWidth - ARROWWIDTH) + 1
        Else
            ' Fills a strip between the text area and the button. With an arrow-width metric of 17
            ' in the 121-pixel example, X is 120 - 17 - 2 = 101 and the width is 17 - 13 + 2 = 6,
            ' covering pixels 101 to 106.
            r.X = r.Right - SystemInformation.HorizontalScrollBarArrowWidth - 2
        End If

        r.Width = SystemInformation.HorizontalScrollBarArrowWidth - ARROWWIDTH + 2
        If (Enabled) Then
            g.FillRectangle(SystemBrushes.Window, r)
        Else
            g.FillRectangle(SystemBrushes.Control, r)
        End If

        '' STEP3.5: draw dropdown button shading ''
        r = Me.ClientRectangle
        If Me.RightToLeft = RightToLeft.Yes Then
            r.X = 1
        Else
            ' X is 107 in the example, so the two hot-border lines below fall on X 106 and X 120
            ' and frame the button.
            r.X = r.Right - ARROWWIDTH - 1
        End If

        r.Width = ARROWWIDTH
        r.Inflate(0, -1)

        If (Enabled) Then
            ' Pushed comes before hot, so an open list keeps the pressed colour even when the
            ' mouse is elsewhere.
            If (Me.DroppedDown = True) Then
                'draw pushed dropdown button ''
                g.FillRectangle(colours.PushedBackground, r)
                g.DrawLine(colours.HotBorder, r.X - 1, r.Y, r.X - 1, r.Bottom)
                g.DrawLine(colours.HotBorder, r.Right, r.Y, r.Right, r.Bottom)

            ElseIf (_mouseHover = True) Or Me.ContainsFocus Then
                'draw hot dropdown button ''
                g.FillRectangle(colours.HotBackground, r)
                g.DrawLine(colours.HotBorder, r.X - 1, r.Y, r.X - 1, r.Bottom)
                g.DrawLine(colours.HotBorder, r.Right, r.Y, r.Right, r.Bottom)
            Else
                '' STEP4: draw non-hot dropdown button [same as background of cbo] ''
                g.FillRectangle(SystemBrushes.Window, r)
            End If
        Else
            '' STEP4b: draw non-hot dropdown button [same as background of cbo] ''
            g.FillRectangle(SystemBrushes.Control, r)
        End If


        '' STEP5: draw button background 2 pixels in [since the arrow is in the middle] ''
        r.Inflate(-1, -1)

        ' The face is inset one pixel so the hot or pushed frame drawn above stays visible. When
        ' disabled nothing is drawn here, and the Control fill from STEP4b remains.
        If (Enabled) Then
            If (Me.DroppedDown = True) Then
                '' draw pushed button background ''
                g.FillRectangle(colours.PushedBackground, r)
            ElseIf (_mouseHover = True) Or Me.ContainsFocus Then
                '' STEP6: draw hot button background [if hot] ''
                g.FillRectangle(colours.HotBackground, r)
            Else
                '' STEP7: or draw non-hot button background [if not so hot] [skip since default back]''
                g.FillRectangle(SystemBrushes.Control, r)
            End If
        End If

        '' STEP?: draw button image/arrow ''
        DrawComboDropdownButton(g, r)

    End Sub

    ''' <summary>
    ''' Draws a downward triangle with rows of 5, 3 and 1 pixels, centred in bounds. With the
    ''' 108,2,11,17 face, px = 108 + 5 - 2 = 111 and py = 2 + 8 - 1 = 9, so the rows are 111-115 at
    ''' y 9, 112-114 at y 10 and 113 at y 11.
    ''' </summary>
    Private Sub DrawComboDropdownButton(ByVal g As Graphics, ByVal bounds As Rectangle)
        Dim px As Integer = bounds.Left + (bounds.Width \ 2) - 2
        Dim py As Integer = bounds.Top + (bounds.Height \ 2) - 1

        Dim p As Pen
        Dim b As Brush

        If (Enabled) Then
            p = SystemPens.ControlText
            b = SystemBrushes.ControlText
        Else
            p = SystemPens.ControlDark
            b = SystemBrushes.ControlDark
        End If

        '' top line
        g.DrawLine(p, px, py, px + 4, py)

        px += 1
        py += 1
        g.DrawLine(p, px, py, px + 2, py)

        px += 1
        py += 1
        g.FillRectangle(b, New Rectangle(px, py, 1, 1))
    End Sub

#End Region

#Region " Control "

    ''' <summary>
    ''' Drops hover when the control becomes disabled so it does not stay hot, then redraws with the
    ''' enabled or disabled colours.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)

        If _mouseHover = True And Not Enabled Then
            _mouseHover = False
        End If

        DrawFlatCombo()
    End Sub

    ''' <summary>
    ''' Redraws with focus colours, then rechecks the placeholder. If it is showing, Text equals
    ''' InitialText and is not empty, so the recheck gives false and clears it.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        DrawFlatCombo()
        UpdateShowInitialText()
    End Sub

    ''' <summary>
    ''' Only the DropDown style has an edit child to subclass; GetWindow command 5 returns the first
    ''' child window. The placeholder is checked once the handle, and with it the edit subclass,
    ''' exists.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)

        If Me.DropDownStyle = ComboBoxStyle.DropDown Then

            Dim hwndEdit As IntPtr = Win32.GetWindow(Handle, 5)
            If Not hwndEdit.Equals(IntPtr.Zero) Then
                _textBoxWindow = New ChildTextBoxWindow(Me)
                _textBoxWindow.AssignHandle(hwndEdit)
            End If
        End If
        UpdateShowInitialText()
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
        ' The subclass is detached before the base destroys the handle, so it never stays attached
        ' to a dead window, and the leave timer stops polling it.
        mouseLeaveTimer.Enabled = False
        If Not _textBoxWindow Is Nothing Then
            _textBoxWindow.ReleaseHandle()
            _textBoxWindow = Nothing
        End If

        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>
    ''' Losing focus while Text is empty and InitialText is set brings the placeholder back.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        DrawFlatCombo()
        UpdateShowInitialText()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
        _mouseHover = True
        DrawFlatCombo()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        _mouseHover = False
        DrawFlatCombo()
    End Sub

    ''' <summary>
    ''' Overridable hook that the edit subclass calls for each WM_CHAR. Setting Handled keeps the
    ''' character from reaching the edit control.
    ''' </summary>
    Protected Overridable Sub OnTextBoxKeyPress(ByVal e As KeyPressEventArgs)
    End Sub

    ''' <summary>
    ''' Overridable hook raised from the reflected WM_COMMAND branch in WndProc when the WParam
    ''' quotient equals 6.
    ''' </summary>
    Protected Overridable Sub OnTextUpdated(ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' The placeholder should show exactly when InitialText is not empty and Text is empty.
    ''' </summary>
    Private Sub UpdateShowInitialText()
        UpdateShowInitialText(InitialText.Length <> 0 AndAlso Text.Length = 0)
    End Sub

    ''' <summary>
    ''' Acts only on a change of state and records _showInitialText last. Assigning Text re-enters
    ''' through the Text setter while the flag still holds the old value. With InitialText
    ''' unchanged, the recheck then matches that old value: Text is InitialText when showing, and
    ''' empty when hiding. So the nested call returns at the equality check instead of recursing.
    ''' </summary>
    Private Sub UpdateShowInitialText(ByVal show As Boolean)
        If Not DropDownStyle = ComboBoxStyle.DropDown Then Return

        If show = _showInitialText Then Return

        If show Then
            Text = InitialText
            ForeColor = SystemColors.ControlDark
        Else
            ' Only text that still equals the placeholder is cleared, so real text set by the
            ' caller survives. The edit window is also cleared directly through SetWindowText.
            If Text = InitialText Then
                Text = String.Empty
                If Not _textBoxWindow Is Nothing Then Win32.SetWindowText(_textBoxWindow.Handle, String.Empty)
            End If
            ForeColor = SystemColors.ControlText
        End If

        _showInitialText = show
    End Sub

    ''' <summary>
    ''' For WM_PAINT the native control paints first and the flat look is drawn on top; Exit Sub
    ''' keeps the base from running twice. WM_SETCURSOR also arrives while the cursor is over the
    ''' edit child, so outside the DropDownList style it restores hover there and then falls through
    ''' to the base call at the end.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case Win32.WM_PAINT
                MyBase.WndProc(m)
                DrawFlatCombo()
                Exit Sub

            Case Win32.WM_SETCURSOR
                If (Not DropDownStyle = ComboBoxStyle.DropDownList) Then
                    If Me.ClientRectangle.Contains(Me.PointToClient(Cursor.Position)) Then
                        _mouseHover = True
                        DrawFlatCombo()
                    End If
                End If

            ' 8465 is WM_COMMAND as reflected back to the combo by WinForms. When the WParam
            ' quotient is 6, OnTextUpdated runs, and normal processing then continues.
            Case 8465 : 'Reflected WM_COMMAND: used to check when the text is actually changed during a combobox edit
                Select Case m.WParam.ToInt32 \ &HFFFF
                    Case 6
                        OnTextUpdated(EventArgs.Empty)
                End Select
        End Select

        MyBase.WndProc(m)
    End Sub

#End Region

#Region " Child Window "

    ''' <summary>
    ''' NativeWindow subclass of the combo's edit child. It passes typed characters and mouse moves
    ''' on to the owning FlatComboBox, which attaches and releases it together with the combo's
    ''' handle.
    ''' </summary>
    Private Class ChildTextBoxWindow
        Inherits NativeWindow

        Private owner As FlatComboBox

        Public Sub New(ByVal owner As FlatComboBox)
            Me.owner = owner
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case Win32.WM_CHAR
                    ' The character code arrives in WParam. A handled key press returns without
                    ' calling the base, so the edit never receives the character.
                    Dim e As New KeyPressEventArgs(Convert.ToChar(m.WParam.ToInt32))
                    owner.OnTextBoxKeyPress(e)

                    If e.Handled Then
                        Exit Sub
                    End If

                Case Win32.WM_MOUSEMOVE
                    owner.OnTextBoxMouseMove()

            End Select

            MyBase.WndProc(m)
        End Sub

    End Class

#End Region

#Region " Dispose "

    ''' <summary>
    ''' Managed resources are freed only when disposing is True: the colour manager, which is the
    ''' one from oldColours when that is set, and the leave timer. The base ComboBox is disposed
    ''' last in both cases.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'Get oldColours back into play so it can be disposed in calls below
        If disposing Then
            If Not oldColours Is Nothing Then
                colours = oldColours
                oldColours = Nothing
            End If

            colours.Dispose()
            mouseLeaveTimer.Dispose()

        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class

#End Region
