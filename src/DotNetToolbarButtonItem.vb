' A toolbar button item that paints its highlight, an optional dropdown arrow, an image from the
' owning toolbar's image list and its text, and reports its own width and height for layout.
' Setters for Text, ImageIndex and DropDown ask the toolbar to recalculate layout, because they
' change the item's size. Pushed only repaints. Paint, DrawImage, GetWidth and GetHeight all read
' Toolbar without a null check, so they assume the item is already attached to a toolbar. The two
' text formats are shared by every instance and are created by the first constructor call. Paint
' rewrites their hotkey setting each time it runs.
Option Explicit On 

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing.Design

''' <summary>
''' Where the text sits relative to the image. Right places it beside the image, left-aligned.
''' Bottom places it under the image, centred.
''' </summary>
Public Enum DotNetToolbarTextAlign
    Right
    Bottom
End Enum

<TypeConverter(GetType(DotNetToolbarButtonItemConverter))> _
Public Class DotNetToolbarButtonItem
    Inherits DotNetToolbarItem

#Region "Fields"
    ''' <summary>
    ''' -1 means no image. Any index outside the image list's range is treated the same way by
    ''' HasImage and DrawImage.
    ''' </summary>
    Private _intImageIndex As Integer = -1
    Private _blnDropDown As Boolean = False
    ''' <summary>
    ''' The persistent checked state, separate from e.Pushed, which Paint reads as the momentary
    ''' pressed state.
    ''' </summary>
    Protected _Pushed As Boolean = False
    Private _MenuInvoke As MenuItem = Nothing
    Private _Text As String = ""
    ''' <summary>
    ''' Shared by all button items, so a HotkeyPrefix change made in Paint affects every instance
    ''' until the next Paint.
    ''' </summary>
    Private Shared leftTextFormat As StringFormat
    Private Shared centreTextFormat As StringFormat
    ''' <summary>
    ''' When True, Paint draws an open-bottomed border instead of a highlight, and DrawImage treats
    ''' the item as selected.
    ''' </summary>
    Friend drawDroppedDown As Boolean = False
#End Region

#Region "Methods"

    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' The Nothing checks make only the first construction allocate the shared formats; later
    ''' instances reuse them.
    ''' </summary>
    Private Sub Initialize()
        If leftTextFormat Is Nothing Then
            leftTextFormat = New StringFormat()
            leftTextFormat.LineAlignment = StringAlignment.Center
            leftTextFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        End If
        If centreTextFormat Is Nothing Then
            centreTextFormat = New StringFormat()
            centreTextFormat.Alignment = StringAlignment.Center
            centreTextFormat.LineAlignment = StringAlignment.Center
            centreTextFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        End If
    End Sub

    ''' <summary>
    ''' Draws a downward triangle from rows 5, 3 and 1 pixels wide, ending 1 px inside the right
    ''' edge and starting one pixel above centre. For example, InnerBounds X=0, W=30, Y=0, H=22
    ''' gives intY=10 and intX=25. The rows are x 25..29 at y=10, x 26..28 at y=11, and pixel 27 at
    ''' y=12.
    ''' </summary>
    Private Sub DrawArrowGlyph(ByVal e As DotNetToolbarItemDrawEventArgs)
        ' Draws the arrow on the item
        Dim drw As Drawing.Pen = SystemPens.ControlText
        Dim brsh As Brush = SystemBrushes.ControlText
        Dim intX, intY As Integer

        If Enabled = False Then
            drw = SystemPens.ControlDark
            brsh = SystemBrushes.ControlDark
        End If

        intY = e.InnerBounds.Y + e.InnerBounds.Height \ 2 - 1
        intX = e.InnerBounds.X + e.InnerBounds.Width - 5

        e.Graphics.DrawLine(drw, intX, intY, intX + 4, intY)
        e.Graphics.DrawLine(drw, intX + 1, intY + 1, intX + 3, intY + 1)
        e.Graphics.FillRectangle(brsh, intX + 2, intY + 2, 1, 1)
    End Sub
#End Region

#Region "Properties"

    <Description("The text contained in the item."), DefaultValue("")> _
    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as an empty string, so the _Text.Length tests in Paint, GetWidth
            ' and GetHeight never meet a null.
            If Value Is Nothing Then Value = ""
            _Text = Value
            If Toolbar IsNot Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ImageList() As ImageList
        Get
            ' With no toolbar, the getter falls through and returns Nothing.
            If Toolbar IsNot Nothing Then Return Toolbar.ImageList
        End Get
    End Property


    <Description("The MenuItem to invoke when the user clicks the button.")> _
    Public Property MenuInvoke() As MenuItem
        Get
            Return _MenuInvoke
        End Get
        Set(ByVal Value As MenuItem)
            _MenuInvoke = Value
        End Set
    End Property

    ''' <summary>
    ''' Designer serialization hook: MenuInvoke is written out only when it has been set.
    ''' </summary>
    Private Function ShouldSerializeMenuInvoke() As Boolean
        If _MenuInvoke Is Nothing Then Return False
        Return True
    End Function

    Public Overrides Sub Paint(ByVal sender As Object, ByVal e As DotNetToolbarItemDrawEventArgs)
        Dim rectDraw As Rectangle
        Dim fmt As StringFormat

        ' Hotkey display is decided per paint from the toolbar setting, because the formats are
        ' shared.
        If Toolbar.ShowKeyboardMnemonics = True Then
            leftTextFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
            centreTextFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        Else
            leftTextFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Hide
            centreTextFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Hide
        End If
        ' Draws the item

        rectDraw = e.OuterBounds

        ' Only the left, top and right edges are drawn; the bottom is left open.
        If drawDroppedDown = True Then
            ' Draws the button in its dropped-down state
            e.Graphics.DrawLine(Drawing.SystemPens.ControlDarkDark, rectDraw.X, rectDraw.Y, rectDraw.X, rectDraw.Y + rectDraw.Height)
            e.Graphics.DrawLine(Drawing.SystemPens.ControlDarkDark, rectDraw.X, rectDraw.Y, rectDraw.X + rectDraw.Width, rectDraw.Y)
            e.Graphics.DrawLine(Drawing.SystemPens.ControlDarkDark, rectDraw.X + rectDraw.Width, rectDraw.Y, rectDraw.X + rectDraw.Width, rectDraw.Y + rectDraw.Height)
        Else
            ' Precedence is selected and pressed (Pushed look), then selected (Hot look), then
            ' checked while not selected (Checked look). Otherwise no background is drawn.
            If e.Selected = True Then
                If e.Pushed = True Then
                    Toolbar.Colours.DrawButtonHighlight(e.Graphics, rectDraw, _blnDropDown, DotNetColourManager.HighlightMode.Pushed)
                Else
                    Toolbar.Colours.DrawButtonHighlight(e.Graphics, rectDraw, _blnDropDown, DotNetColourManager.HighlightMode.Hot)
                End If
            Else
                If _Pushed = True Then Toolbar.Colours.DrawButtonHighlight(e.Graphics, rectDraw, _blnDropDown, DotNetColourManager.HighlightMode.Checked)
            End If
        End If

        If _blnDropDown = True Then
            DrawArrowGlyph(e)
        End If

        DrawImage(e)

        ' A nonzero length converts to True, so text layout runs only for non-empty text.
        If _Text.Length Then
            rectDraw = e.InnerBounds

            ' With Right alignment the text starts 4 px past the image. With Bottom alignment it
            ' fills the space below the image, narrowed by the 11 px arrow column when DropDown is
            ' set. Without an image, the text uses the whole inner bounds.
            If HasImage Then
                If Toolbar.TextAlign = DotNetToolbarTextAlign.Right Then
                    rectDraw.X += GetImageWidth() + 4
                    fmt = leftTextFormat
                Else
                    rectDraw.Y += GetImageHeight()
                    rectDraw.Height = e.InnerBounds.Height - GetImageHeight()
                    fmt = centreTextFormat
                    If DropDown Then rectDraw.Width = rectDraw.Width - 11
                End If
            ElseIf Toolbar.TextAlign = DotNetToolbarTextAlign.Right Then
                fmt = leftTextFormat
            Else
                fmt = centreTextFormat
            End If

            ' Disabled text uses ControlDark. Pressed text uses the darker ControlDarkDark.
            ' Otherwise it uses ControlText.
            If Enabled = True Then
                If e.Pushed = True Then
                    e.Graphics.DrawString(_Text, Toolbar.Font, SystemBrushes.ControlDarkDark, rectDraw, fmt)
                Else
                    e.Graphics.DrawString(_Text, Toolbar.Font, SystemBrushes.ControlText, rectDraw, fmt)
                End If
            Else
                e.Graphics.DrawString(_Text, Toolbar.Font, SystemBrushes.ControlDark, rectDraw, fmt)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the image list unguarded; Paint, GetHeight and GetWidth call this only after HasImage
    ''' has confirmed a list exists.
    ''' </summary>
    Protected Overridable Function GetImageWidth() As Integer
        Return Toolbar.ImageList.ImageSize.Width
    End Function

    Protected Overridable Function GetImageHeight() As Integer
        Return Toolbar.ImageList.ImageSize.Height
    End Function

    ''' <summary>
    ''' True only when an image list exists and the index lies within 0 to Count-1.
    ''' </summary>
    Protected Overridable Function HasImage() As Boolean
        If Toolbar.ImageList Is Nothing Then Return False
        If _intImageIndex < 0 Or _intImageIndex > Toolbar.ImageList.Images.Count - 1 Then Return False
        Return True
    End Function

    Protected Overridable Sub DrawImage(ByVal e As DotNetToolbarItemDrawEventArgs)
        Dim rectDraw As Rectangle
        Dim bmp As Bitmap
        Dim g As Graphics

        ' With no image list, design mode shows an outline placeholder, narrowed by the 11 px
        ' arrow column when DropDown is set.
        If Toolbar.ImageList Is Nothing Then
            If DesignMode Then
                rectDraw = e.InnerBounds
                If _blnDropDown = True Then rectDraw.Width = rectDraw.Width - 11
                e.Graphics.DrawRectangle(SystemPens.ControlDark, rectDraw)
            End If
        Else
            ' Only Bottom alignment centres the image horizontally; Right alignment keeps it at
            ' the left edge. For example, with inner width 40, DropDown on and a 16 px image, X
            ' moves by (29 \ 2) - 8 = 6.
            If ImageIndex >= 0 And ImageIndex < Toolbar.ImageList.Images.Count Then
                rectDraw = e.InnerBounds

                If Toolbar.TextAlign = DotNetToolbarTextAlign.Bottom Then
                    If DropDown = True Then
                        rectDraw.X = rectDraw.X + ((rectDraw.Width - 11) \ 2) - (Toolbar.ImageList.ImageSize.Width \ 2)
                    Else
                        rectDraw.X = rectDraw.X + (rectDraw.Width \ 2) - (Toolbar.ImageList.ImageSize.Width \ 2)
                    End If
                End If

                rectDraw.Width = Toolbar.ImageList.ImageSize.Width
                rectDraw.Height = Toolbar.ImageList.ImageSize.Height

                ' A greyed copy is rendered into a temporary bitmap, then drawn with the disabled
                ' blend attributes. The Graphics and bitmap are disposed straight after use.
                If Enabled = False Then
                    bmp = New Bitmap(Toolbar.ImageList.ImageSize.Width, Toolbar.ImageList.ImageSize.Height)
                    g = Graphics.FromImage(bmp)
                    ControlPaint.DrawImageDisabled(g, Toolbar.ImageList.Images(ImageIndex), 0, 0, SystemColors.Control)
                    g.Dispose()
                    e.Graphics.DrawImage(bmp, rectDraw, 0, 0, Toolbar.ImageList.ImageSize.Width, Toolbar.ImageList.ImageSize.Height, GraphicsUnit.Pixel, Toolbar.Colours.DisabledBlendAttributes)
                    bmp.Dispose()
                Else
                    ' For the hot look, a shadow is drawn 1 px down and right, skipped for
                    ' dropdown items. The image itself is then drawn 1 px up and left of its
                    ' normal spot, so it appears raised. When pressed or checked, the image is
                    ' drawn in place with no shadow.
                    If e.Selected = True Or drawDroppedDown = True Then
                        If e.Pushed = False And _Pushed = False Then
                            rectDraw.Offset(1, 1)
                            If DropDown = False Then e.Graphics.DrawImage(Toolbar.ImageList.Images(ImageIndex), rectDraw, 0, 0, rectDraw.Width, rectDraw.Height, GraphicsUnit.Pixel, Toolbar.Colours.ShadowBlendAttributes)
                            rectDraw.Offset(-2, -2)
                        End If
                        e.Graphics.DrawImage(Toolbar.ImageList.Images(ImageIndex), rectDraw)
                    Else
                        ' The idle state draws through the toolbar's normal blend attributes.
                        e.Graphics.DrawImage(Toolbar.ImageList.Images(ImageIndex), rectDraw, 0, 0, Toolbar.ImageList.ImageSize.Width, Toolbar.ImageList.ImageSize.Height, GraphicsUnit.Pixel, Toolbar.Colours.BlendAttributes)
                    End If
                End If
            Else
                If DesignMode Then
                    rectDraw = e.InnerBounds
                    If _blnDropDown = True Then rectDraw.Width = rectDraw.Width - 11
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, rectDraw)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The arrow adds an 11 px column to the width computed in GetWidth.
    ''' </summary>
    <Description("Indicates whether the item displays a dropdown arrow."), DefaultValue(False)> _
    Public Overridable Property DropDown() As Boolean
        Get
            Return _blnDropDown
        End Get
        Set(ByVal Value As Boolean)
            _blnDropDown = Value
            If Toolbar IsNot Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    ' Indicates whether the item is in a checked state
    <DefaultValue(False), Description("Indicates the state of the item.")> _
    Public Property Pushed() As Boolean
        Get
            Return _Pushed
        End Get
        Set(ByVal Value As Boolean)
            ' The checked state changes only appearance, not size, so a repaint is enough and no
            ' relayout is needed.
            _Pushed = Value
            If Toolbar IsNot Nothing Then Toolbar.Invalidate()
        End Set
    End Property

#End Region

#Region "Methods"

    <Editor("DotNetWidgets.ButtonIconEditor", GetType(UITypeEditor)), _
     TypeConverter(GetType(ImageIndexConverter)), DefaultValue(-1)> _
    Public Overridable Property ImageIndex() As Integer
        Get
            Return _intImageIndex
        End Get
        Set(ByVal Value As Integer)
            _intImageIndex = Value
            If Toolbar IsNot Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    ''' <summary>
    ''' Text height is measured with the same format Paint uses, with a 1000 px width limit, and
    ''' rounded up. Without a valid image, a text-less item still reserves the image list height, or
    ''' 16 when there is no list. Right alignment takes the larger of text and image, while Bottom
    ''' adds them. For example, text 13.2 becomes 14; with a 16 px image, Right returns 16 and
    ''' Bottom returns 30.
    ''' </summary>
    Protected Friend Overrides Function GetHeight(ByVal Graphics As Graphics) As Integer
        Dim sngImage As Double
        Dim fmt As StringFormat
        Dim sngText As Double

        If _Text.Length Then
            If Toolbar.TextAlign = DotNetToolbarTextAlign.Right Then
                fmt = leftTextFormat
            Else
                fmt = centreTextFormat
            End If

            sngText = Math.Ceiling(Graphics.MeasureString(_Text, Toolbar.Font, 1000, fmt).Height)
        Else
            sngText = 0
        End If

        If HasImage Then
            sngImage = GetImageHeight()
        Else
            If Toolbar.ImageList IsNot Nothing Then
                If sngText = 0 Then
                    sngImage = Toolbar.ImageList.ImageSize.Height
                Else
                    sngImage = 0
                End If
            Else
                If sngText = 0 Then
                    sngImage = 16
                Else
                    sngImage = 0
                End If
            End If
        End If

        If Toolbar.TextAlign = DotNetToolbarTextAlign.Right Then
            If sngImage > sngText Then
                Return CType(sngImage, Integer)
            Else
                Return CType(sngText, Integer)
            End If
        Else
            If sngText = 0 Then
                Return CType(sngImage, Integer)
            Else
                Return CType(sngImage + sngText, Integer)
            End If
        End If
    End Function

    ''' <summary>
    ''' Right alignment sums text, a 2 px gap, the image and the arrow. Bottom takes the wider of
    ''' text and image, plus the arrow. For example, text 40.3 becomes 41; with a 16 px image and an
    ''' arrow, Right gives 41+2+16+11=70 and Bottom gives 41+11=52.
    ''' </summary>
    Protected Friend Overrides Function GetWidth(ByVal Graphics As Graphics) As Integer
        Dim sngDrop, sngImage As Double
        Dim fmt As StringFormat
        Dim sngText As Double

        If _Text.Length Then
            If Toolbar.TextAlign = DotNetToolbarTextAlign.Right Then
                fmt = leftTextFormat
            Else
                fmt = centreTextFormat
            End If

            sngText = Math.Ceiling(Graphics.MeasureString(_Text, Toolbar.Font, 1000, fmt).Width)
        Else
            sngText = 0
        End If

        If HasImage Then
            sngImage = GetImageWidth()
        Else
            If Toolbar.ImageList IsNot Nothing Then
                If sngText = 0 Then
                    sngImage = Toolbar.ImageList.ImageSize.Width
                Else
                    sngImage = 0
                End If
            Else
                If sngText = 0 Then
                    sngImage = 16
                Else
                    sngImage = 0
                End If
            End If
        End If

        If _blnDropDown = True Then
            sngDrop = 11
        Else
            sngDrop = 0
        End If

        If Toolbar.TextAlign = DotNetToolbarTextAlign.Right Then
            ' A nonzero text width converts to True, so the gap is added only when there is text.
            If sngText Then sngText += 2
            Return CType(sngText + sngImage + sngDrop, Integer)
        Else
            If sngText > sngImage Then
                Return CType(sngText + sngDrop, Integer)
            Else
                Return CType(sngImage + sngDrop, Integer)
            End If
        End If
    End Function

#End Region

End Class
