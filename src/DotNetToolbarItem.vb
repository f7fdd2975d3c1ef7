' Declares the argument objects that go with toolbar item drawing, hover, click and drop-down
' notifications. The hover, click and drop-down classes derive from EventArgs, take the item once
' in their constructor and expose it read-only. The drop-down class also carries two integer
' coordinates.
Option Strict On
Option Explicit On 

Imports System
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.ComponentModel

''' <summary>
''' Unlike the other classes it does not derive from EventArgs and has no constructor, so its public
''' fields are writable and are filled in one by one.
''' </summary>
Public Class DotNetToolbarItemDrawEventArgs

    Public Selected As Boolean
    Public Pushed As Boolean
    Public Graphics As Graphics
    Public OuterBounds As Rectangle
    Public InnerBounds As Rectangle

End Class

Public Class DotNetToolbarItemHoverEventArgs
    Inherits EventArgs

    Private _Button As DotNetToolbarItem
    Public Sub New(ByVal Button As DotNetToolbarItem)
        _Button = Button
    End Sub

    Public ReadOnly Property Button() As DotNetToolbarItem
        Get
            Return _Button
        End Get
    End Property
End Class

Public Class DotNetToolbarItemClickEventArgs
    Inherits EventArgs

    Private _Button As DotNetToolbarItem
    Public Sub New(ByVal Button As DotNetToolbarItem)
        _Button = Button
    End Sub

    Public ReadOnly Property Button() As DotNetToolbarItem
        Get
            Return _Button
        End Get
    End Property
End Class

Public Class DotNetToolbarItemDropDownEventArgs
    Inherits EventArgs

    Private _Button As DotNetToolbarItem
    Private _X As Integer
    Private _Y As Integer
    ''' <summary>
    ''' X and Y are stored exactly as given and are never checked or adjusted.
    ''' </summary>
    Public Sub New(ByVal Button As DotNetToolbarItem, ByVal X As Integer, ByVal Y As Integer)
        _Button = Button
        _X = X
        _Y = Y
    End Sub

    Public ReadOnly Property Button() As DotNetToolbarItem
        Get
            Return _Button
        End Get
    End Property

    Public ReadOnly Property X() As Integer
        Get
            Return _X
        End Get
    End Property

    Public ReadOnly Property Y() As Integer
        Get
            Return _Y
        End Get
    End Property
End Class
