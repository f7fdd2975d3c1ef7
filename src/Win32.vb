Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The user32 hook and window calls that DotNetMenuProvider and MenuWindowHook use to find popup
''' menu windows and paint their frames.
''' </summary>
Friend Class Win32

    ''' <summary>
    ''' Called for every message sent to a window on the hooked thread.
    ''' </summary>
    Public Delegate Function HookProc(ByVal code As Integer, ByVal wparam As IntPtr, ByRef cwp As CWPSTRUCT) As Integer

    ''' <summary>
    ''' The message a WH_CALLWNDPROC hook sees. Field order must match the native layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure CWPSTRUCT
        Public lParam As IntPtr
        Public wParam As IntPtr
        Public message As Integer
        Public hwnd As IntPtr
    End Structure

    Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" _
        (ByVal idHook As Integer, ByVal lpfn As HookProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr

    Public Declare Function UnhookWindowsHookEx Lib "user32" _
        (ByVal hhk As IntPtr) As Boolean

    Public Declare Function CallNextHookEx Lib "user32" _
        (ByVal hhk As IntPtr, ByVal code As Integer, ByVal wparam As IntPtr, ByRef cwp As CWPSTRUCT) As Integer

    Public Declare Function GetWindowThreadProcessId Lib "user32" _
        (ByVal hwnd As IntPtr, ByVal lpdwProcessId As Integer) As Integer

    Public Declare Function GetClassName Lib "user32" Alias "GetClassNameA" _
        (ByVal hwnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer

    Public Declare Function GetWindowDC Lib "user32" _
        (ByVal hwnd As IntPtr) As IntPtr

    Public Declare Function ReleaseDC Lib "user32" _
        (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Integer

    Public Const WH_CALLWNDPROC As Integer = 4
    Public Const HC_ACTION As Integer = 0
    Public Const WM_CREATE As Integer = 1
    Public Const WM_DESTROY As Integer = 2

End Class
