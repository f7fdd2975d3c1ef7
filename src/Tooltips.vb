' Wraps a Win32 tooltip control owned by a DotNetToolbar and registers one tool per toolbar item
' by its rectangle. The constructor only builds the native window wrapper. CreateHandle must run
' before AddTool, UpdateTool or RemoveTool, since each of them sends messages to that window's
' handle. AddTool hands out sequential IDs, which the caller keeps as the item's ToolTipID for
' later updates and removal. Tool text is not stored here: each tool asks its owner window for
' text when shown, and a nested window class paints a custom frame after each paint.
Imports System.Drawing
Imports System.Runtime.InteropServices

Friend Class Tooltips

    Private Const WM_PAINT As Integer = 15
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_BORDER As Integer = &H800000
    ''' <summary>
    ''' Next tool ID; only AddTool changes it, adding one each time.
    ''' </summary>
    Dim intUIDSeed As Integer = 0
    Private Parent As Control
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Class TOOLINFO_T
        Public cbSize As Integer
        Public uFlags As Integer
        Public hWnd As IntPtr
        Public uId As IntPtr
        Public rect As RECT_T
        Public hInst As IntPtr
        Public lpszText As IntPtr
        Public lParam As IntPtr
        Public Sub New()
            ' cbSize tells the control which structure size the caller is using.
            cbSize = Marshal.SizeOf(GetType(TOOLINFO_T))
        End Sub
    End Class
    ''' <summary>
    ''' Field order matches the Win32 RECT: left, top, right, bottom.
    ''' </summary>
    Private Structure RECT_T
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure
    Private Const WM_USER As Integer = &H400
    Private Const TTM_SETTOOLINFO As Integer = (WM_USER + 9)
    Private Const TTM_ADDTOOL As Integer = (WM_USER + 50)
    Private Const TTM_DELTOOL As Integer = (WM_USER + 51)
    Private Const TTM_ACTIVATE As Integer = (WM_USER + 1)
    Private Const TTF_SUBCLASS As Integer = 16

    Private Declare Function GetClientRect Lib "user32" (ByVal hwnd As IntPtr, ByRef lpRect As RECT_T) As Integer
    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As TOOLINFO_T) As Integer
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Private Class ToolTipNativeWindow
        Inherits System.Windows.Forms.NativeWindow
        Private Control As DotNetToolbar
        Friend Sub New(ByVal Control As DotNetToolbar)
            Me.Control = Control
        End Sub
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' Default painting runs first, so the frame drawn afterwards sits on top of it.
            MyBase.WndProc(m)
            If m.Msg = WM_PAINT Then
                DoSpecialPaint()
            End If

        End Sub
        Private Sub DoSpecialPaint()
            Dim g As Graphics = Graphics.FromHwnd(Handle)
            Dim r As New RECT_T
            ' The client rectangle's right and bottom values are exclusive, so right-1 and
            ' bottom-1 are the last pixel column and row.
            GetClientRect(Handle, r)
            ' 3D mode uses light top and left edges with dark right and bottom edges; otherwise
            ' all four edges use the text colour.
            If Control.Draw3DToolTips Then
                g.DrawLine(SystemPens.ControlLight, 0, 0, r.right, 0)
                g.DrawLine(SystemPens.ControlLight, 0, 0, 0, r.bottom)
                g.DrawLine(SystemPens.ControlDarkDark, r.right - 1, 0, r.right - 1, r.bottom - 1)
                g.DrawLine(SystemPens.ControlDarkDark, r.right - 1, r.bottom - 1, 0, r.bottom - 1)
            Else
                g.DrawLine(SystemPens.ControlText, 0, 0, r.right, 0)
                g.DrawLine(SystemPens.ControlText, 0, 0, 0, r.bottom)
                g.DrawLine(SystemPens.ControlText, r.right - 1, 0, r.right - 1, r.bottom - 1)
                g.DrawLine(SystemPens.ControlText, r.right - 1, r.bottom - 1, 0, r.bottom - 1)
            End If
            g.Dispose()
        End Sub
    End Class

    Private Function GetMinToolInfo() As TOOLINFO_T
        Dim Info As New TOOLINFO_T()
        Info.hWnd = Parent.Handle
        ' TTF_SUBCLASS makes the control watch the parent's mouse messages itself, and &H4 is
        ' TTF_RTLREADING, added for right-to-left parents.
        Info.uFlags = TTF_SUBCLASS
        If Parent.RightToLeft = Windows.Forms.RightToLeft.Yes Then
            Info.uFlags = Info.uFlags Or &H4
        End If
        Return Info
    End Function

    Dim window As ToolTipNativeWindow

    Public Sub RemoveTool(ByVal Tool As DotNetToolbarItem)
        Dim Info As TOOLINFO_T = GetMinToolInfo()
        Info.uId = CType(Tool.ToolTipID, IntPtr)
        SendMessage(window.Handle, TTM_DELTOOL, 0, Info)
    End Sub

    Public Sub UpdateTool(ByVal Tool As DotNetToolbarItem)
        Dim Info As TOOLINFO_T = GetMinToolInfo()
        Dim Rect As System.Drawing.Rectangle = Tool.OuterBounds
        Info.uId = CType(Tool.ToolTipID, IntPtr)
        ' Only the rectangle changes; the tool is found by its hWnd and uId pair.
        Info.rect.left = Rect.Left
        Info.rect.right = Rect.Right
        Info.rect.top = Rect.Top
        Info.rect.bottom = Rect.Bottom
        ' -1 is LPSTR_TEXTCALLBACK, so the control asks the owner window for the text each time it
        ' needs it.
        Info.lpszText = New IntPtr(-1)
        SendMessage(window.Handle, TTM_SETTOOLINFO, 0, Info)
    End Sub

    Public Function AddTool(ByVal Tool As DotNetToolbarItem) As Integer
        Dim Info As TOOLINFO_T = GetMinToolInfo()
        Dim Rect As System.Drawing.Rectangle = Tool.OuterBounds
        ' The first call uses ID 0 and returns 0, after which the seed is 1.
        Info.uId = CType(intUIDSeed, IntPtr)
        intUIDSeed = intUIDSeed + 1
        Info.rect.left = Rect.Left
        Info.rect.right = Rect.Right
        Info.rect.top = Rect.Top
        Info.rect.bottom = Rect.Bottom
        Info.lpszText = New IntPtr(-1)
        SendMessage(window.Handle, TTM_ADDTOOL, 0, Info)
        Return intUIDSeed - 1
    End Function

    Public Sub CreateHandle()
        window.CreateHandle(CreateWindowParams)
        ' -1 is HWND_TOPMOST, and &H13 combines SWP_NOSIZE, SWP_NOMOVE and SWP_NOACTIVATE, so the
        ' window goes on top without moving, resizing or taking focus.
        SetWindowPos(window.Handle, -1, 0, 0, 0, 0, &H13)
        SendMessage(window.Handle, TTM_ACTIVATE, 1, 0)
        Dim EditStyle As Integer = GetWindowLong(window.Handle, GWL_STYLE)
        ' Xor flips the WS_BORDER bit, clearing it when it is set, so the visible frame comes from
        ' the custom paint.
        EditStyle = EditStyle Xor WS_BORDER
        SetWindowLong(window.Handle, GWL_STYLE, EditStyle)

    End Sub

    Public Sub DestroyHandle()
        window.DestroyHandle()
    End Sub

    Private ReadOnly Property CreateWindowParams() As CreateParams
        Get
            Dim Params As New CreateParams()
            Params.Parent = Parent.Handle
            Params.ClassName = "tooltips_class32"
            ' Style 1 is TTS_ALWAYSTIP, so tips show even when the owner window is inactive.
            Params.Style = 1
            Params.ExStyle = 0
            Params.Caption = String.Empty
            Return Params
        End Get
    End Property

    Public Sub New(ByVal Parent As DotNetToolbar)
        Me.Parent = Parent
        window = New ToolTipNativeWindow(Parent)
    End Sub


End Class
