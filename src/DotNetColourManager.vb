Imports System.Drawing.Imaging

''' <summary>
''' The brushes, pens and image attributes that the toolbar, its items, the menu provider and the
''' flat combo box paint with. Every colour is blended from the system colours, so the look follows
''' the user's colour scheme.
''' </summary>
Public Class DotNetColourManager
    Implements IDisposable

#Region " Enums "
    Public Enum HighlightMode
        Hot
        Pushed
        Checked
    End Enum
#End Region

#Region " Members "
    Private _background As SolidBrush
    Private _separator As Pen
    Private _menuBackground As SolidBrush
    Private _menuMargin As SolidBrush
    Private _hotBackground As SolidBrush
    Private _pushedBackground As SolidBrush
    Private _checkedBackground As SolidBrush
    Private _hotBorder As Pen
    Private _blendAttributes As ImageAttributes
    Private _shadowBlendAttributes As ImageAttributes
    Private _disabledBlendAttributes As ImageAttributes

    ''' <summary>
    ''' The width of the arrow part at the right of a drop-down button, the part the toolbar
    ''' treats as the arrow.
    ''' </summary>
    Private Const dropDownWidth As Integer = 11
#End Region

    Public Sub New()
        ' The toolbar and the menu margin share one light colour.
        Dim light As Color = Blend(SystemColors.Control, SystemColors.Window, 75)
        _background = New SolidBrush(light)
        _menuMargin = New SolidBrush(light)
        _menuBackground = New SolidBrush(Blend(SystemColors.Window, SystemColors.Control, 85))
        _separator = New Pen(Blend(SystemColors.ControlDark, SystemColors.Control, 50))

        _hotBorder = New Pen(SystemColors.Highlight)
        _checkedBackground = New SolidBrush(Blend(SystemColors.Highlight, SystemColors.Window, 20))
        _hotBackground = New SolidBrush(Blend(SystemColors.Highlight, SystemColors.Window, 30))
        _pushedBackground = New SolidBrush(Blend(SystemColors.Highlight, SystemColors.Window, 50))

        _blendAttributes = New ImageAttributes()

        ' Every colour becomes the shadow grey and the alpha is halved, so the image's outline
        ' falls as a soft shadow.
        Dim shadow As Color = Blend(SystemColors.ControlDark, SystemColors.Control, 60)
        _shadowBlendAttributes = New ImageAttributes()
        _shadowBlendAttributes.SetColorMatrix(New ColorMatrix(New Single()() { _
            New Single() {0, 0, 0, 0, 0}, _
            New Single() {0, 0, 0, 0, 0}, _
            New Single() {0, 0, 0, 0, 0}, _
            New Single() {0, 0, 0, 0.5F, 0}, _
            New Single() {shadow.R / 255.0F, shadow.G / 255.0F, shadow.B / 255.0F, 0, 1}}))

        ' The greyed image keeps its colours at a little more than half strength.
        Dim faded As New ColorMatrix()
        faded.Matrix33 = 0.6F
        _disabledBlendAttributes = New ImageAttributes()
        _disabledBlendAttributes.SetColorMatrix(faded)
    End Sub

    ''' <summary>
    ''' Mixes two colours, taking percent of the first and the rest of the second.
    ''' </summary>
    Private Shared Function Blend(ByVal first As Color, ByVal second As Color, ByVal percent As Integer) As Color
        Return Color.FromArgb((first.R * percent + second.R * (100 - percent)) \ 100, _
            (first.G * percent + second.G * (100 - percent)) \ 100, _
            (first.B * percent + second.B * (100 - percent)) \ 100)
    End Function

#Region " Properties "
    Public ReadOnly Property Background() As SolidBrush
        Get
            Return _background
        End Get
    End Property

    Public ReadOnly Property Separator() As Pen
        Get
            Return _separator
        End Get
    End Property

    Public ReadOnly Property MenuBackground() As SolidBrush
        Get
            Return _menuBackground
        End Get
    End Property

    Public ReadOnly Property MenuMargin() As SolidBrush
        Get
            Return _menuMargin
        End Get
    End Property

    Public ReadOnly Property HotBackground() As SolidBrush
        Get
            Return _hotBackground
        End Get
    End Property

    Public ReadOnly Property PushedBackground() As SolidBrush
        Get
            Return _pushedBackground
        End Get
    End Property

    Public ReadOnly Property CheckedBackground() As SolidBrush
        Get
            Return _checkedBackground
        End Get
    End Property

    Public ReadOnly Property HotBorder() As Pen
        Get
            Return _hotBorder
        End Get
    End Property

    Public ReadOnly Property BlendAttributes() As ImageAttributes
        Get
            Return _blendAttributes
        End Get
    End Property

    Public ReadOnly Property ShadowBlendAttributes() As ImageAttributes
        Get
            Return _shadowBlendAttributes
        End Get
    End Property

    Public ReadOnly Property DisabledBlendAttributes() As ImageAttributes
        Get
            Return _disabledBlendAttributes
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Fills the rectangle for the mode and draws the border round it. A drop-down button also
    ''' gets a line that marks off its arrow part on the right.
    ''' </summary>
    Public Sub DrawButtonHighlight(ByVal g As Graphics, ByVal rect As Rectangle, ByVal dropDown As Boolean, ByVal mode As HighlightMode)
        Select Case mode
            Case HighlightMode.Pushed
                g.FillRectangle(_pushedBackground, rect)
            Case HighlightMode.Checked
                g.FillRectangle(_checkedBackground, rect)
            Case Else
                g.FillRectangle(_hotBackground, rect)
        End Select
        g.DrawRectangle(_hotBorder, rect)

        If dropDown Then
            g.DrawLine(_hotBorder, rect.Right - dropDownWidth, rect.Top, rect.Right - dropDownWidth, rect.Bottom)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _background.Dispose()
        _separator.Dispose()
        _menuBackground.Dispose()
        _menuMargin.Dispose()
        _hotBackground.Dispose()
        _pushedBackground.Dispose()
        _checkedBackground.Dispose()
        _hotBorder.Dispose()
        _blendAttributes.Dispose()
        _shadowBlendAttributes.Dispose()
        _disabledBlendAttributes.Dispose()
    End Sub

End Class
