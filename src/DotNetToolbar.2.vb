' Defines the items a toolbar sizes and paints, along with the type converters the designer uses
' to serialize them. Each item holds a reference to its owning toolbar, set through SetToolbar.
' While that reference is set, setters that can change size or visibility ask the toolbar to
' recalculate layout, and setters that change only appearance ask it to repaint. Items report
' their size through GetWidth and GetHeight and draw themselves in Paint from the bounds carried
' by DotNetToolbarItemDrawEventArgs. The container button hosts a real Windows Forms control and
' passes its events on, the label measures and draws text, and the icon button draws an icon in
' normal, disabled and hot states.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization

''' <summary>
''' Abstract base for every toolbar item; it is hidden from the toolbox and the component tray and
''' drawn by the toolbar instead.
''' </summary>
<ToolboxItem(False), _
DesignerAttribute(GetType(DotNetToolbarItemDesigner)), _
DesignTimeVisible(False)> _
Public MustInherit Class DotNetToolbarItem
    Inherits System.ComponentModel.Component

    ' Property values
    Private _blnBeginGroup As Boolean = False
    Protected _blnEnabled As Boolean = True

    ' Anything else
    Protected Friend Toolbar As DotNetToolbar
    Friend Bounds As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' OuterBounds is the area painted as the hot or pushed background, and ButtonBounds exposes it
    ''' read-only.
    ''' </summary>
    Friend OuterBounds As Rectangle = Rectangle.Empty
    Friend ToolTipID As Integer
    Public MustOverride Sub Paint(ByVal sender As Object, ByVal e As DotNetToolbarItemDrawEventArgs)
    <Browsable(False)> _
    Protected Friend MustOverride Function GetWidth(ByVal Graphics As Graphics) As Integer
    <Browsable(False)> _
    Protected Friend MustOverride Function GetHeight(ByVal Graphics As Graphics) As Integer

    <Browsable(False)> _
    Public ReadOnly Property ButtonBounds() As Rectangle
        Get
            Return OuterBounds
        End Get
    End Property

    <Description("Indicates whether this item is visible or not."), _
    DefaultValue(True)> _
    Public Overridable Property Visible() As Boolean
        Get
            Return _Visible
        End Get
        Set(ByVal Value As Boolean)
            _Visible = Value
            ' Visibility changes the space the toolbar must reserve, so a full layout pass is run,
            ' not just a repaint.
            If Not Toolbar Is Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    Protected _Visible As Boolean = True


    <Description("The text that is displayed as a tooltip when the mouse is hovered over the item."), _
    DefaultValue("")> _
    Public Property ToolTipText() As String
        Get
            Return _ToolTipText
        End Get
        Set(ByVal Value As String)
            _ToolTipText = Value
        End Set
    End Property

    Private _ToolTipText As String = ""

    ''' <summary>
    ''' Only assigns the back-reference, with no layout or repaint, so the caller decides when to
    ''' lay out afterwards.
    ''' </summary>
    Friend Sub SetToolbar(ByVal Toolbar As DotNetToolbar)
        Me.Toolbar = Toolbar
    End Sub

    <Description("Indicates whether the item is enabled."), _
    DefaultValue(True)> _
    Public Overridable Property Enabled() As Boolean
        Get
            Return _blnEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' Does nothing when the value is unchanged, which avoids repeated ButtonDisabled
            ' notifications and needless repaints.
            If _blnEnabled <> Value Then
                _blnEnabled = Value
                If Not Toolbar Is Nothing Then
                    ' The toolbar is told only on disabling, before the repaint, so it can react
                    ' to the item becoming unavailable.
                    If Value = False Then
                        Toolbar.ButtonDisabled(Me)
                    End If
                    Toolbar.Invalidate()
                End If
            End If
        End Set
    End Property

    <Description("Indicates whether the item will be preceeded by a separator."), _
    DefaultValue(False)> _
    Public Property BeginGroup() As Boolean
        Get
            Return _blnBeginGroup
        End Get
        Set(ByVal Value As Boolean)
            _blnBeginGroup = Value
            ' The separator takes up space, so toggling it needs a layout pass.
            If Not Toolbar Is Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    ''' <summary>
    ''' Fills OuterBounds with the pushed brush when e.Pushed is set, or the hot brush otherwise,
    ''' then outlines it with the hot border pen. It needs Toolbar to be set.
    ''' </summary>
    Protected Sub DrawSelectionRectangle(ByVal e As DotNetToolbarItemDrawEventArgs)
        If e.Pushed Then
            e.Graphics.FillRectangle(Toolbar.Colours.PushedBackground, e.OuterBounds)
        Else
            e.Graphics.FillRectangle(Toolbar.Colours.HotBackground, e.OuterBounds)
        End If
        e.Graphics.DrawRectangle(Toolbar.Colours.HotBorder, e.OuterBounds)
    End Sub
End Class

''' <summary>
''' Toolbar item that wraps an existing control, taking its size from the control and passing the
''' control's events on as its own.
''' </summary>
Public MustInherit Class DotNetToolbarContainerButton
    Inherits DotNetToolbarItem

    Public Delegate Sub MouseDownEventHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event MouseDown As MouseDownEventHandler
    Public Delegate Sub MouseUpEventHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event MouseUp As MouseUpEventHandler
    Public Delegate Sub LeaveEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Leave As LeaveEventHandler
    Public Delegate Sub MouseMoveEventHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event MouseMove As MouseMoveEventHandler
    Public Delegate Sub ClickEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Click As ClickEventHandler
    ''' <summary>
    ''' WithEvents makes the Handles clauses below attach to whatever control is assigned here,
    ''' including the one given to the constructor.
    ''' </summary>
    Friend WithEvents Control As Control
    Public Delegate Sub EnterEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Enter As EnterEventHandler

    Public Sub New(ByVal Control As Control)
        MyBase.New()
        Me.Control = Control
    End Sub

    <DefaultValue(True), _
    Description("Indicates whether a selection border is drawn around the control when it has focus or is hovered over.")> _
    Overridable Public Property DrawSelectionBorder() As Boolean
        Get
            Return _drawSelectionBorder
        End Get
        Set(ByVal Value As Boolean)
            _drawSelectionBorder = Value
            ' Only this item's area needs repainting, because the border never changes the layout.
            If Not Toolbar Is Nothing Then Toolbar.Invalidate(OuterBounds)
        End Set
    End Property
    Private _drawSelectionBorder As Boolean = True

    <Category("Control Properties")> _
    Public Property Text() As String
        Get
            ' Text is read from and written to the wrapped control directly, so no layout is
            ' triggered even if the control's size depends on its text.
            Return Control.Text
        End Get
        Set(ByVal Value As String)
            Control.Text = Value
        End Set
    End Property

    <Category("Control Properties")> _
    Public Property ControlWidth() As Integer
        Get
            Return Control.Width
        End Get
        Set(ByVal Value As Integer)
            Control.Width = Value
            ' GetWidth returns Control.Width, so a new width must go through layout to move the
            ' items after it.
            If Not Toolbar Is Nothing Then Toolbar.CalculateLayout()

        End Set
    End Property


    Protected Friend Overrides Function GetWidth(ByVal Graphics As Graphics) As Integer
        Return Control.Width
    End Function

    Protected Friend Overrides Function GetHeight(ByVal Graphics As Graphics) As Integer
        Return Control.Height
    End Function

    <Browsable(False)> _
    Public ReadOnly Property ContainedControl() As Control
        Get
            Return Control
        End Get
    End Property

    Overrides Sub Paint(ByVal sender As Object, ByVal e As DotNetToolbarItemDrawEventArgs)
        Dim r As Rectangle
        If DesignMode Then
            If e.Selected Then DrawSelectionRectangle(e)
            ' The rectangle is moved up and left by one pixel and grown by one. For InnerBounds
            ' (10,5,50,20) it becomes (9,4,51,21), and because DrawRectangle covers Width+1
            ' pixels, the outline runs from x=9 to x=60, just around a control that spans 10 to
            ' 59.
            r = e.InnerBounds
            r.Offset(-1, -1)
            r.Width += 1
            r.Height += 1
            e.Graphics.DrawRectangle(SystemPens.ControlDark, r)
        ElseIf (Control.Focused Or bMouseIn) And _drawSelectionBorder Then
            r = e.InnerBounds
            r.Offset(-1, -1)
            r.Width += 1
            r.Height += 1
            e.Graphics.DrawRectangle(Toolbar.Colours.HotBorder, r)
        End If
    End Sub

    <DefaultValueAttribute(True)> _
    Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            ' The base setter handles change detection and toolbar notification, and then the
            ' wrapped control is made to match.
            MyBase.Enabled = Value
            If Not Control Is Nothing Then Control.Enabled = Value
            ' In design mode the hosted control is left disabled whatever value was assigned.
            If DesignMode Then Control.Enabled = False
        End Set
    End Property

    Private Shadows Sub Control_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Control.Click
        ' The sender passed on is the wrapped control, not this item, so handlers get the control
        ' as sender.
        RaiseEvent Click(sender, e)
    End Sub

    Private Shadows Sub Control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Control.MouseDown
        RaiseEvent MouseDown(sender, e)
    End Sub
    Private Shadows Sub Control_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Control.MouseMove
        RaiseEvent MouseMove(sender, e)
    End Sub
    Private Shadows Sub Control_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Control.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub
    Private Sub Control_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Control.Enter
        ' Focus is one of the conditions for drawing the border, so the item area is repainted
        ' when focus arrives or leaves.
        If Not Toolbar Is Nothing Then Toolbar.Invalidate(OuterBounds)
        RaiseEvent Enter(sender, e)
    End Sub

    Private Sub Control_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Control.Leave
        If Not Toolbar Is Nothing Then Toolbar.Invalidate(OuterBounds)
        RaiseEvent Leave(sender, e)
    End Sub

    <DefaultValue(True), _
    Description("Indicates whether this item is visible or not.")> _
    Overrides Property Visible() As Boolean
        Get
            Return _Visible
        End Get
        Set(ByVal Value As Boolean)
            ' Writes the backing field directly instead of calling the base setter, then syncs the
            ' control's own visibility before laying out once.
            _Visible = Value
            If Control.Visible <> _Visible Then
                Control.Visible = Value
            End If
            If Not Toolbar Is Nothing Then
                Toolbar.CalculateLayout()
            End If
        End Set
    End Property

    ''' <summary>
    ''' True between the control's MouseEnter and MouseLeave; Paint reads it to decide whether to
    ''' draw the hover border.
    ''' </summary>
    Private bMouseIn As Boolean
    Private Sub Control_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Control.MouseEnter
        bMouseIn = True
        If Not Toolbar Is Nothing Then Toolbar.Invalidate(OuterBounds)
    End Sub

    Private Sub Control_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Control.MouseLeave
        bMouseIn = False
        If Not Toolbar Is Nothing Then Toolbar.Invalidate(OuterBounds)
    End Sub
End Class

''' <summary>
''' Lets designer code serialization describe a DotNetToolbarButtonItem as a call to its
''' parameterless constructor.
''' </summary>
Friend Class DotNetToolbarButtonItemConverter
    Inherits TypeConverter

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destType As Type) As Boolean
        If destType Is GetType(InstanceDescriptor) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destType)
    End Function

    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destType As Type) As Object
        If destType Is GetType(InstanceDescriptor) Then
            Dim ci As System.Reflection.ConstructorInfo = GetType(DotNetToolbarButtonItem).GetConstructor(Type.EmptyTypes)
            ' Passing False for isComplete means the description covers only construction, so the
            ' item's properties are still serialized separately afterwards.
            Return New InstanceDescriptor(ci, Nothing, False)
        End If
        Return MyBase.ConvertTo(context, culture, value, destType)
    End Function
End Class

''' <summary>
''' Same scheme as the button converter, but it targets DotNetToolbarIconButtonItem's parameterless
''' constructor.
''' </summary>
Friend Class DotNetToolbarIconButtonItemConverter
    Inherits TypeConverter

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destType As Type) As Boolean
        If destType Is GetType(InstanceDescriptor) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destType)
    End Function

    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destType As Type) As Object
        If destType Is GetType(InstanceDescriptor) Then
            Dim ci As System.Reflection.ConstructorInfo = GetType(DotNetToolbarIconButtonItem).GetConstructor(Type.EmptyTypes)
            Return New InstanceDescriptor(ci, Nothing, False)
        End If
        Return MyBase.ConvertTo(context, culture, value, destType)
    End Function
End Class

''' <summary>
''' Same scheme again, targeting DotNetToolbarLabelItem's parameterless constructor.
''' </summary>
Friend Class DotNetToolbarLabelItemConverter
    Inherits TypeConverter

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destType As Type) As Boolean
        If destType Is GetType(InstanceDescriptor) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destType)
    End Function

    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destType As Type) As Object
        If destType Is GetType(InstanceDescriptor) Then
            Dim ci As System.Reflection.ConstructorInfo = GetType(DotNetToolbarLabelItem).GetConstructor(Type.EmptyTypes)
            Return New InstanceDescriptor(ci, Nothing, False)
        End If
        Return MyBase.ConvertTo(context, culture, value, destType)
    End Function
End Class

<ToolboxItem(False), TypeConverter(GetType(DotNetToolbarLabelItemConverter))> _
Public Class DotNetToolbarLabelItem
    Inherits DotNetToolbarItem

    <Description("The text contained in the item."), _
    DefaultValue("Label")> _
    Public Property Text() As String
        Get
            Return _strText
        End Get
        Set(ByVal Value As String)
            _strText = Value
            If Not Toolbar Is Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    Protected Friend Overrides Function GetHeight(ByVal Graphics As Graphics) As Integer
        ' Measurements are rounded up so text is never clipped; a measured width of 37.2 gives 38.
        ' Toolbar must be set, because its Font is used.
        Return Convert.ToInt32(Math.Ceiling(Graphics.MeasureString(_strText, Toolbar.Font).Height))
    End Function

    Protected Friend Overrides Function GetWidth(ByVal Graphics As Graphics) As Integer
        Return Convert.ToInt32(Math.Ceiling(Graphics.MeasureString(_strText, Toolbar.Font).Width))
    End Function

    Overrides Sub Paint(ByVal sender As Object, ByVal e As DotNetToolbarItemDrawEventArgs)
        If DesignMode Then
            If e.Selected Then DrawSelectionRectangle(e)
            e.Graphics.DrawRectangle(SystemPens.ControlDark, e.InnerBounds)
        End If
        ' textFormat is shared by all labels, so its hotkey prefix is reset on every paint to
        ' match the toolbar's current ShowKeyboardMnemonics setting.
        If Toolbar.ShowKeyboardMnemonics Then
            textFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        Else
            textFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Hide
        End If
        e.Graphics.DrawString(_strText, Toolbar.Font, SystemBrushes.ControlText, e.InnerBounds, textFormat)

    End Sub

    ''' <summary>
    ''' One StringFormat is created lazily by the first constructor and reused by every label after
    ''' that.
    ''' </summary>
    Private Shared textFormat As StringFormat
    Private _strText As String = "Label"

    Public Sub New()
        MyBase.New()
        If textFormat Is Nothing Then
            textFormat = New Drawing.StringFormat()
            textFormat.LineAlignment = Drawing.StringAlignment.Center
            textFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show

        End If
    End Sub

End Class

''' <summary>
''' Button item that draws an Icon, scaled to IdealSize, in place of an image taken from the image
''' index.
''' </summary>
<TypeConverterAttribute(GetType(DotNetToolbarIconButtonItemConverter))> _
Public Class DotNetToolbarIconButtonItem
    Inherits DotNetToolbarButtonItem

    Public Property Icon() As Icon
        Get
            Return _icon
        End Get
        Set(ByVal Value As Icon)
            _icon = Value
            If Not Toolbar Is Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    Private _icon As Icon = Nothing

    <Browsable(False)> _
    Public Overrides Property ImageIndex() As Integer
        Get
            Return MyBase.ImageIndex
        End Get
        Set(ByVal Value As Integer)
            MyBase.ImageIndex = Value
        End Set
    End Property

    Public Property IdealSize() As Size
        Get
            Return _idealSize
        End Get
        Set(ByVal Value As Size)
            _idealSize = Value
            If Not Toolbar Is Nothing Then Toolbar.CalculateLayout()
        End Set
    End Property

    Private _idealSize As Size = New Size(16, 16)

    Protected Overrides Function HasImage() As Boolean
        Return Not _icon Is Nothing
    End Function

    ''' <summary>
    ''' Layout uses IdealSize, whatever sizes the assigned icon actually contains.
    ''' </summary>
    Protected Overrides Function GetImageWidth() As Integer
        Return _idealSize.Width
    End Function

    Protected Overrides Function GetImageHeight() As Integer
        Return _idealSize.Height
    End Function

    Protected Overrides Sub DrawImage(ByVal e As DotNetToolbarItemDrawEventArgs)
        Dim rc As Rectangle

        If Not HasImage() Then
            ' With no icon, only the design-mode placeholder is drawn, shortened by 11 pixels when
            ' DropDown is set.
            If DesignMode Then
                rc = e.InnerBounds
                If DropDown Then rc.Width -= 11
                e.Graphics.DrawRectangle(SystemPens.ControlDark, rc)
            End If
            Return
        End If

        Dim iconStretched As Icon

        rc = e.InnerBounds
        ' With text below, the icon is centred horizontally, leaving out 11 pixels for DropDown.
        ' For a width of 40 and a 16-pixel icon, the offset is (40-11)\2-8 = 6 with DropDown and
        ' 40\2-8 = 12 without.
        If Toolbar.TextAlign = DotNetToolbarTextAlign.Bottom Then
            If DropDown Then
                rc.X += (rc.Width - 11) \ 2 - GetImageWidth() \ 2
            Else
                rc.X += rc.Width \ 2 - GetImageWidth() \ 2
            End If
        End If
        rc.Width = GetImageWidth()
        rc.Height = GetImageHeight()
        Try
            ' Builds an icon at IdealSize from the assigned one; it is disposed in Finally
            ' whichever path is taken.
            iconStretched = New Icon(_icon, _idealSize)

            ' A disabled item is rendered as a greyed bitmap and blended with
            ' DisabledBlendAttributes, and nothing else is drawn.
            If Not Enabled Then
                Dim bmp As Bitmap
                Dim bmptemp As Bitmap = Bitmap.FromHicon(iconStretched.Handle)
                bmp = New Bitmap(_idealSize.Width, _idealSize.Height)
                Dim g As Graphics = Graphics.FromImage(bmp)
                ControlPaint.DrawImageDisabled(g, bmptemp, 0, 0, SystemColors.Control)
                g.Dispose()
                e.Graphics.DrawImage(bmp, rc, 0, 0, _idealSize.Width, _idealSize.Height, GraphicsUnit.Pixel, Toolbar.Colours.DisabledBlendAttributes)
                bmp.Dispose()
                bmptemp.Dispose()

                Return
            End If

            ' The hot state draws a greyed copy one pixel down and right, then the icon one pixel
            ' up and left. With rc.X = 10, the copy lands at 11 and the icon at 9, giving a raised
            ' look. The copy is skipped when DropDown is set.
            If e.Selected Or drawDroppedDown Then
                ' The offsets apply only when neither the event args nor the base state report the
                ' item as pushed, so pushed items draw in place.
                If Not e.Pushed And Not MyBase._Pushed Then
                    rc.Offset(1, 1)
                    If Not DropDown Then
                        Dim bmp As Bitmap
                        Dim bmptemp As Bitmap = Bitmap.FromHicon(iconStretched.Handle)
                        bmp = New Bitmap(_idealSize.Width, _idealSize.Height)
                        Dim g As Graphics = Graphics.FromImage(bmp)
                        ControlPaint.DrawImageDisabled(g, bmptemp, 0, 0, SystemColors.Control)
                        g.Dispose()
                        e.Graphics.DrawImage(bmp, rc, 0, 0, _idealSize.Width, _idealSize.Height, GraphicsUnit.Pixel, Toolbar.Colours.DisabledBlendAttributes)
                        bmp.Dispose()
                        bmptemp.Dispose()
                    End If
                    rc.Offset(-2, -2)
                End If
                e.Graphics.DrawIconUnstretched(iconStretched, rc)
            Else
                e.Graphics.DrawIconUnstretched(iconStretched, rc)
            End If
        Catch

        Finally
            ' Any exception inside the Try is swallowed, so that item's drawing just stops, but
            ' the scaled icon is still released here.
            If Not iconStretched Is Nothing Then iconStretched.Dispose()
        End Try
    End Sub
End Class
