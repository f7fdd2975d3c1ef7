' Gives WinForms menu items an owner-drawn look: a coloured left margin with an image from a
' shared image list, check and radio glyphs, hot-item highlighting and a right-aligned shortcut.
' SetDrawSpecial attaches menuMeasure and menuDraw to an item's MeasureItem and DrawItem events,
' and per-item image indexes live in a hashtable keyed by the item. Assigning OwnerForm, directly
' or through Site in the designer, installs a WH_CALLWNDPROC hook on the form's thread. That hook
' attaches a MenuWindowHook to each newly created window of class "#32768", handing it the colours
' and the lastItemWidth that menuDraw last recorded. TimIconEditor paints image-index previews in
' the designer from the provider's image list.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms

<ProvideProperty("ImageList", GetType(MenuItem)), ProvideProperty("ImageIndex", GetType(MenuItem)), ProvideProperty("DrawSpecial", GetType(MenuItem))> _
Public Class DotNetMenuProvider
    Inherits Component
    Implements IExtenderProvider
    ''' <summary>
    ''' Created once in the constructor and shared by measuring and drawing, so both compute text
    ''' sizes with the same font.
    ''' </summary>
    Dim menuFont As Font
    Dim menuBoldFont As Font
    ''' <summary>
    ''' Shared by menuMeasure and menuDraw; menuDraw changes its Alignment and FormatFlags while
    ''' drawing, so later measurements see the last flags set.
    ''' </summary>
    Dim menuStringFormat As StringFormat
    Dim shortcutStringFormat As StringFormat
    Dim _Colours As DotNetColourManager
    ''' <summary>
    ''' Recomputed at the start of every menuDraw call from the item's parent menu, so it only holds
    ''' the direction of the item currently being drawn.
    ''' </summary>
    Dim _rtl As Boolean = False
    Dim _ownerForm As Form = Nothing
    Private hookHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Kept in a field so the delegate handed to the native hook stays reachable for as long as the
    ''' hook is installed.
    ''' </summary>
    Private hookProc As Win32.HookProc = Nothing
    ''' <summary>
    ''' Reset to 0 on every menuDraw and set to the item width only when a top-level item is drawn
    ''' pressed; a popup created afterwards receives whatever value it holds at that moment.
    ''' </summary>
    Friend lastItemWidth As Integer = 0
    ''' <summary>
    ''' Holds the most recent MenuWindowHook so the object that owns the popup window's handle stays
    ''' referenced.
    ''' </summary>
    Private lastHook As MenuWindowHook

    <Browsable(False)> Public ReadOnly Property Colours() As DotNetColourManager
        Get
            Return _Colours
        End Get
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Advanced)> Public Property OwnerForm() As Form
        Get
            Return _ownerForm
        End Get
        Set(ByVal Value As Form)
            ' Any earlier hook is removed first, so at most one hook from this provider is
            ' installed at a time.
            If Not hookHandle.Equals(IntPtr.Zero) Then
                Win32.UnhookWindowsHookEx(hookHandle)
                hookHandle = IntPtr.Zero
            End If

            _ownerForm = Value

            If Not _ownerForm Is Nothing Then
                ' The same delegate is reused across reassignments instead of creating a new one
                ' each time.
                If hookProc Is Nothing Then
                    hookProc = New Win32.HookProc(AddressOf OnHookProc)
                End If

                ' A zero module handle plus a thread id makes this a thread-local hook on the
                ' thread that owns the form's window, so only windows created on that thread are
                ' seen.
                hookHandle = Win32.SetWindowsHookEx(Win32.WH_CALLWNDPROC, hookProc, IntPtr.Zero, Win32.GetWindowThreadProcessId(_ownerForm.Handle, 0))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Runs for messages sent to windows on the hooked thread; only HC_ACTION calls are inspected,
    ''' and only window creation and destruction matter here.
    ''' </summary>
    Private Function OnHookProc(ByVal code As Integer, ByVal wparam As IntPtr, ByRef cwp As Win32.CWPSTRUCT) As Integer
        If code = Win32.HC_ACTION Then
            Dim className As String

            Select Case cwp.message
                Case Win32.WM_CREATE
                    ' Class names are read into a 64-character buffer; longer names are cut off,
                    ' which cannot match the short name compared below.
                    Dim buffer As New System.Text.StringBuilder(64)

                    Win32.GetClassName(cwp.hwnd, buffer, buffer.Capacity)
                    className = buffer.ToString()

                    If className = "#32768" Then
                        lastHook = New MenuWindowHook(_Colours, lastItemWidth)
                        lastHook.AssignHandle(cwp.hwnd)
                    End If

                Case Win32.WM_DESTROY
                    ' When the owner form's own window is destroyed, the hook is removed so it
                    ' does not outlive the form. A window that is only being recreated keeps it.
                    If cwp.hwnd.ToInt32() = _ownerForm.Handle.ToInt32 And Not hookHandle.Equals(IntPtr.Zero) And Not _ownerForm.RecreatingHandle Then
                        Win32.UnhookWindowsHookEx(hookHandle)
                        hookHandle = IntPtr.Zero
                    End If

            End Select
        End If

        ' Every message is handed on to the next hook, whichever branch ran above.
        Return Win32.CallNextHookEx(hookHandle, code, wparam, cwp)
    End Function
    Public Sub New()
        ' The caption format shows hotkey prefixes, so "&File" is drawn with an underlined F,
        ' while the shortcut format hides them and aligns far so the shortcut can share the
        ' caption's rectangle.
        menuFont = SystemInformation.MenuFont
        menuBoldFont = New Font(menuFont, FontStyle.Bold)

        menuStringFormat = New StringFormat(StringFormatFlags.NoWrap)
        menuStringFormat.Alignment = StringAlignment.Near
        menuStringFormat.LineAlignment = StringAlignment.Center
        menuStringFormat.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show

        shortcutStringFormat = New StringFormat()
        shortcutStringFormat.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
        shortcutStringFormat.Alignment = StringAlignment.Far
        shortcutStringFormat.LineAlignment = StringAlignment.Center

        _Colours = New DotNetColourManager
    End Sub
    ''' <summary>
    ''' Only MenuItem instances receive the ImageList, ImageIndex and DrawSpecial properties.
    ''' </summary>
    Private Function CanExtend(ByVal ctl As Object) As Boolean Implements IExtenderProvider.CanExtend
        Try
            If TypeOf ctl Is MenuItem Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Maps each MenuItem to its image index; an item with no entry reads back as -1.
    ''' </summary>
    Private _imageIndexes As New Hashtable

    <Editor("DotNetWidgets.TimIconEditor", GetType(System.Drawing.Design.UITypeEditor)), DefaultValue(-1), TypeConverter(GetType(ImageIndexConverter))> Public Sub SetImageIndex(ByVal ctl As MenuItem, ByVal value As Integer)
        ' Adds the item on first use and overwrites its index afterwards, so repeated sets never
        ' raise a duplicate-key error.
        If Not _imageIndexes.Contains(ctl) Then
            _imageIndexes.Add(ctl, value)
        Else
            _imageIndexes.Item(ctl) = value
        End If
    End Sub
    <Editor("DotNetWidgets.TimIconEditor", GetType(System.Drawing.Design.UITypeEditor)), DefaultValue(-1), TypeConverter(GetType(ImageIndexConverter))> Public Function GetImageIndex(ByVal ctl As MenuItem) As Integer
        ' Hashtable returns Nothing for a missing key, which becomes -1, meaning no image.
        If _imageIndexes.Item(ctl) Is Nothing Then Return -1
        Return CInt(_imageIndexes.Item(ctl))
    End Function

    ''' <summary>
    ''' One image list serves every item; the ctl argument of GetImageList is ignored.
    ''' </summary>
    Private _imageList As New ImageList
    <Browsable(False)> Public Function GetImageList(ByVal ctl As MenuItem) As ImageList
        Return _imageList
    End Function
    ''' <summary>
    ''' In design mode nothing changes, so menus in the designer keep standard drawing. Turning the
    ''' flag off detaches both handlers, turns owner drawing off and drops the item's stored image
    ''' index.
    ''' </summary>
    Public Sub SetDrawSpecial(ByVal ctl As MenuItem, ByVal value As Boolean)
        Const DrawSpecial As Boolean = True

        If Me.DesignMode = True Then Exit Sub

        If value = DrawSpecial Then
            AddHandler ctl.MeasureItem, AddressOf Me.menuMeasure
            AddHandler ctl.DrawItem, AddressOf Me.menuDraw
            ctl.OwnerDraw = True
        Else
            RemoveHandler ctl.MeasureItem, AddressOf Me.menuMeasure
            RemoveHandler ctl.DrawItem, AddressOf Me.menuDraw
            ctl.OwnerDraw = False

            If Me._imageIndexes.Contains(ctl) Then Me._imageIndexes.Remove(ctl)
        End If
    End Sub
    <Browsable(False)> Public Function GetDrawSpecial(ByVal ctl As MenuItem) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Margin is the image width plus 7; with 16-pixel images that is 23, the same as MarginSize,
    ''' which is used only when no image list is set.
    ''' </summary>
    Private Function GetMarginSize() As Integer
        If Not _imageList Is Nothing Then
            Return _imageList.ImageSize.Width + 7
        End If

        Return MarginSize
    End Function

    Const MarginSize As Integer = 16 + 7
    ''' <summary>
    ''' Top-level items get their caption width plus 3. A "-" separator is 4 by 4. Popup items get
    ''' margin + caption + 8 + shortcut width; for example 16-pixel images, a 60-pixel caption and
    ''' no shortcut give 23 + 60 + 8 = 91. Height starts at 23 and grows to fit the caption or an
    ''' image taller than that. Any exception leaves the event's default size.
    ''' </summary>
    Public Overridable Sub menuMeasure(ByVal sender As Object, ByVal e As MeasureItemEventArgs)
        Try
            Dim mi As MenuItem = CType(sender, MenuItem)
            Dim g As Graphics = e.Graphics

            Dim s As New SizeF(0, 0)

            If TypeOf mi.Parent Is MainMenu Then 'Me is a mainmenu item
                Dim msize As SizeF = g.MeasureString(mi.Text, menuFont, 1000, menuStringFormat)
                e.ItemWidth = CInt(msize.Width) + 3
            Else
                If mi.Text = "-" Then
                    e.ItemHeight = 4 : e.ItemWidth = 4
                    Exit Sub
                End If

                Dim s2 As SizeF
                Dim itemFont As Font

                ' Default items are measured in bold, matching how menuDraw renders them.
                If mi.DefaultItem Then
                    itemFont = menuBoldFont
                Else
                    itemFont = menuFont
                End If
                s2 = g.MeasureString(mi.Text, itemFont, 1000, menuStringFormat)

                s.Width = GetMarginSize()
                s.Width += (s2.Width + 8)

                If mi.Shortcut <> Shortcut.None Then
                    ' The three leading spaces leave a gap between the caption and the
                    ' right-aligned shortcut, which is drawn in the caption's font.
                    s.Width += g.MeasureString("   " + GetFriendlyShortcut(mi.Shortcut), itemFont).Width
                End If

                s.Height = 23
                If s2.Height > s.Height Then s.Height = s2.Height

                If Not _imageList Is Nothing Then
                    If _imageList.ImageSize.Height > s.Height Then
                        ' For example 32-pixel images give 32 + 7 = 39 pixels, leaving room around
                        ' the image.
                        s.Height = _imageList.ImageSize.Height + 7
                    End If
                End If

                e.ItemWidth = Convert.ToInt32(s.Width)
                e.ItemHeight = Convert.ToInt32(s.Height)
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Paints a 4-pixel gradient strip along the right edge, starting 4 pixels below the top, then
    ''' repaints that strip's top 4-by-4 square with a diagonal gradient so the shadow's upper end
    ''' fades.
    ''' </summary>
    Private Sub DrawItemShadow(ByVal g As Graphics, ByVal wrct As Rectangle)
        With wrct
            Dim point1 As New Point(.Right, 0)
            Dim point2 As New Point(.Right + 4, 0)

            Dim gb1 As New Drawing2D.LinearGradientBrush(point1, point2, SystemColors.ControlDark, _
                SystemColors.Control)
            Dim r As New Rectangle(.Right, .Y + 4, 4, .Height - 4)
            g.FillRectangle(gb1, r)
            gb1.Dispose()

            r.Height = 4

            Dim point3 As New Point(r.X, r.Bottom)
            Dim point4 As New Point(r.Right, r.Y)

            gb1 = New Drawing2D.LinearGradientBrush(point3, point4, SystemColors.ControlDark, _
                SystemColors.Control)
            g.FillRectangle(gb1, r)
            gb1.Dispose()
        End With
    End Sub
    ''' <summary>
    ''' The main menu is checked first, then the context menu; an item in neither returns False.
    ''' </summary>
    Private Function GetRightToLeft(ByVal mi As MenuItem) As Boolean
        Dim parentMainMenu As MainMenu = CType(mi, Menu).GetMainMenu

        If Not parentMainMenu Is Nothing Then
            Return parentMainMenu.RightToLeft = RightToLeft.Yes
        Else
            Dim parentContextMenu As ContextMenu = CType(mi, Menu).GetContextMenu

            If Not parentContextMenu Is Nothing Then
                Return parentContextMenu.RightToLeft = RightToLeft.Yes
            End If
        End If
    End Function
    ''' <summary>
    ''' Paints the background and margin, works out state flags, draws the selection or hot
    ''' highlight, then the caption or separator, image or check glyph, and shortcut. Any exception
    ''' stops drawing and leaves the item as painted so far.
    ''' </summary>
    Public Overridable Sub menuDraw(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        Try
            Dim g As Graphics = e.Graphics
            Dim mi As MenuItem = CType(sender, MenuItem)

            Dim marginWidth As Integer = GetMarginSize()
            ' Fixed width of the image or glyph box; its height follows the image list's image
            ' size.
            Dim sz As Integer = 16

            _rtl = GetRightToLeft(mi)

            ' initialize lastItemWidth for determining width of popup menu
            lastItemWidth = 0
            If TypeOf mi.Parent Is MainMenu Then ' Draw menu item bar
                Dim r As Rectangle = e.Bounds

                ' calculate width
                If Not _rtl Then
                    ' Widening by 4 covers the strip where DrawItemShadow draws the shadow, so a
                    ' shadow from an earlier draw is painted over.
                    r.Width += 4
                End If

                g.FillRectangle(SystemBrushes.Control, r)
            Else ' Draw popup marginSize and background
                g.FillRectangle(_Colours.MenuBackground, e.Bounds)

                If _rtl Then
                    g.FillRectangle(_Colours.MenuMargin, New RectangleF(e.Bounds.Location.X + e.Bounds.Size.Width - marginWidth, e.Bounds.Location.Y, marginWidth, e.Bounds.Height))
                Else
                    g.FillRectangle(_Colours.MenuMargin, New RectangleF(e.Bounds.Location.X, e.Bounds.Location.Y, marginWidth, e.Bounds.Height))
                End If
            End If

            ' Determine item states
            Dim bSelected As Boolean = False
            Dim bHilite As Boolean = False
            Dim bDisabled As Boolean = False
            Dim bChecked As Boolean = False

            ' Determine if the menu is selected
            If ((e.State And DrawItemState.Selected) = DrawItemState.Selected) Then
                bSelected = True
            End If

            ' Determine if mouse is hovering
            If ((e.State And DrawItemState.HotLight) = DrawItemState.HotLight) Then
                bHilite = True
            End If

            If ((e.State And DrawItemState.Disabled) = DrawItemState.Disabled) Then
                bDisabled = True
            End If

            If ((e.State And DrawItemState.Checked) = DrawItemState.Checked) Then
                bChecked = True
            End If

            ' Disabled items never get a highlight.
            If (bSelected Or bHilite) And Not bDisabled Then
                Dim ifRct As RectangleF = e.Bounds

                ' A pressed top-level item gets the margin colour and a border on the left, top
                ' and right only, leaving the bottom open, plus a shadow when not right-to-left;
                ' its width is recorded for the popup that opens below it.
                If TypeOf mi.Parent Is MainMenu And Not bHilite Then
                    g.FillRectangle(_Colours.MenuMargin, ifRct)

                    Dim r As Rectangle = e.Bounds
                    r.Inflate(0, -1)
                    r.Width -= 1

                    g.DrawLine(SystemPens.ControlDarkDark, r.X, r.Y, r.X, r.Y + r.Height)
                    g.DrawLine(SystemPens.ControlDarkDark, r.X, r.Y, r.X + r.Width, r.Y)
                    g.DrawLine(SystemPens.ControlDarkDark, r.X + r.Width, r.Y, r.X + r.Width, r.Y + r.Height)

                    If Not _rtl Then
                        DrawItemShadow(e.Graphics, e.Bounds)
                    End If

                    lastItemWidth = e.Bounds.Width
                Else
                    ' Hot top-level items and selected popup items get a fill inset by 1 pixel and
                    ' a border.
                    ifRct.Inflate(-1, -1)
                    g.FillRectangle(_Colours.HotBackground, ifRct)

                    Dim r As Rectangle = e.Bounds
                    r.Width -= 1
                    r.Height -= 2
                    r.Y += 1
                    g.DrawRectangle(_Colours.HotBorder, r)
                End If
            End If

            If TypeOf mi.Parent Is MainMenu Then ' Draw menu text
                Dim ifRct As RectangleF = e.Bounds
                ' Centered only for top-level captions and set back to Near afterwards, because
                ' popup drawing and measuring use the same format object.
                menuStringFormat.Alignment = StringAlignment.Center

                If bDisabled Then
                    ControlPaint.DrawStringDisabled(g, mi.Text, menuFont, SystemColors.ControlLightLight, _
                        ifRct, menuStringFormat)
                Else
                    g.DrawString(mi.Text, menuFont, SystemBrushes.ControlText, ifRct, menuStringFormat)
                End If

                menuStringFormat.Alignment = StringAlignment.Near
            Else  ' handle popup menu item text and branding
                Dim sz2 As Size

                If mi.Text = "-" Then
                    If _rtl Then
                        g.DrawLine(_Colours.Separator, e.Bounds.X, e.Bounds.Y + 2, e.Bounds.X + e.Bounds.Width - marginWidth - 6, e.Bounds.Y + 2)
                    Else
                        g.DrawLine(_Colours.Separator, e.Bounds.X + marginWidth + 8, e.Bounds.Y + 2, e.Bounds.X + e.Bounds.Width, e.Bounds.Y + 2)
                    End If

                    Exit Sub
                Else
                    If _imageList Is Nothing Then
                        sz2 = New Size(16, 16)
                    Else
                        sz2 = _imageList.ImageSize
                    End If
                End If

                ' Centres the image vertically; for an item at top 100 with height 23 and 16-pixel
                ' images, y = 100 + 11 - 8 + 1 = 104.
                Dim y As Integer = e.Bounds.Top
                y += (e.Bounds.Height \ 2)
                y -= sz2.Height \ 2
                y += 1

                ' The left offset equals the gap above the image (104 - 100 - 1 = 3 in that
                ' example), giving the box equal top and left insets.
                Dim r As New Rectangle(y - e.Bounds.Top - 1, y, sz, sz2.Height)

                If _rtl Then
                    ' Right-to-left menus move the box into the margin on the right side.
                    r.Offset(e.Bounds.Width - marginWidth, 0)
                End If

                ' Checked items get a background box 3 pixels larger, shifted 2 up and left; the
                ' rectangle is then restored so the image lands in its normal place.
                If bChecked Then
                    r.Offset(-2, -2)
                    r.Width = r.Width + 3
                    r.Height = r.Height + 3

                    g.FillRectangle(_Colours.CheckedBackground, r)
                    g.DrawRectangle(_Colours.HotBorder, r)

                    r.Width = r.Width - 3
                    r.Height = r.Height - 3
                    r.Offset(2, 2)
                End If

                ' Draw image
                If Not GetImageIndex(mi) = -1 Then
                    ' Only looked up when an index is stored, so items without an image never
                    ' touch the list.
                    Dim itemImage As Bitmap = CType(_imageList.Images.Item(GetImageIndex(mi)), Bitmap)

                    If bDisabled Then
                        ' Disabled images are greyed into a temporary bitmap first, then drawn
                        ' with the disabled blend attributes.
                        Dim b As New Bitmap(_imageList.ImageSize.Width, _imageList.ImageSize.Height)
                        Dim gd As Graphics = Graphics.FromImage(b)

                        ControlPaint.DrawImageDisabled(gd, itemImage, 0, 0, SystemColors.Control)
                        gd.Dispose()

                        e.Graphics.DrawImage(b, r, 0, 0, _imageList.ImageSize.Width, _imageList.ImageSize.Height, GraphicsUnit.Pixel, _Colours.DisabledBlendAttributes)
                        b.Dispose()
                    Else
                        If bSelected Then
                            ' Selected items draw a shadow copy 1 pixel down and right, then the
                            ' image 1 pixel up and left of its normal place, so it appears raised.
                            r.Offset(1, 1)
                            e.Graphics.DrawImage(itemImage, r, 0, 0, r.Width, r.Height, GraphicsUnit.Pixel, _Colours.ShadowBlendAttributes)
                            r.Offset(-2, -2)
                            g.DrawImage(itemImage, r)
                        Else
                            g.DrawImage(itemImage, r, 0, 0, itemImage.Width, itemImage.Height, GraphicsUnit.Pixel, _Colours.BlendAttributes)
                        End If
                    End If
                    ' The image list hands out a new copy of the image, which is drawn only here.
                    itemImage.Dispose()
                Else
                    ' Without an image, a checked item gets a bullet for radio checks or a
                    ' checkmark otherwise. The glyph is drawn into a bitmap and the top-left
                    ' pixel's colour is made transparent so only the glyph shows.
                    If bChecked Then
                        Dim b As New Bitmap(sz, sz2.Height)

                        If mi.RadioCheck Then
                            Dim g2 As Graphics = Graphics.FromImage(b)
                            Dim rect As New Rectangle(0, 0, sz, sz2.Height)

                            ControlPaint.DrawMenuGlyph(g2, rect, MenuGlyph.Bullet, Color.Black, Color.White)
                            g2.Dispose()
                        Else
                            Dim g2 As Graphics = Graphics.FromImage(b)
                            Dim rect As New Rectangle(0, 0, sz, sz2.Height)

                            ControlPaint.DrawMenuGlyph(g2, rect, MenuGlyph.Checkmark, Color.Black, Color.White)
                            g2.Dispose()
                        End If

                        b.MakeTransparent(b.GetPixel(0, 0))

                        r.Offset(2, 0)
                        g.DrawImage(b, r)
                        b.Dispose()
                    End If
                End If

                ' The caption and shortcut share one rectangle: the caption aligns near and the
                ' shortcut far. Left-to-right text starts 6 pixels past the margin; the width
                ' drops by margin + 18 either way.
                Dim ifRct As RectangleF = e.Bounds

                If _rtl Then
                    ifRct.X += 13
                    ' Flags are set on every draw because the format objects are shared and the
                    ' direction can differ between menus.
                    menuStringFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                    shortcutStringFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft Or StringFormatFlags.NoClip
                Else
                    ifRct.X += marginWidth + 6
                    menuStringFormat.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                    shortcutStringFormat.FormatFlags = StringFormatFlags.NoClip
                End If

                ifRct.Width -= (marginWidth + 18)

                Dim itemFont As Font

                If mi.DefaultItem Then
                    itemFont = menuBoldFont
                Else
                    itemFont = menuFont
                End If

                If bDisabled Then
                    g.DrawString(mi.Text, itemFont, SystemBrushes.ControlDark, ifRct, menuStringFormat)
                    g.DrawString(GetFriendlyShortcut(mi.Shortcut), itemFont, SystemBrushes.ControlDark, ifRct, shortcutStringFormat)
                Else
                    g.DrawString(mi.Text, itemFont, SystemBrushes.ControlText, ifRct, menuStringFormat)
                    g.DrawString(GetFriendlyShortcut(mi.Shortcut), itemFont, SystemBrushes.ControlText, ifRct, shortcutStringFormat)
                End If
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' The Shortcut value is cast to Keys and turned into display text by the Keys type converter;
    ''' Shortcut.None gives an empty string, so nothing is drawn for it.
    ''' </summary>
    Private Function GetFriendlyShortcut(ByVal menuShortcut As Shortcut) As String
        Dim key As Keys = CType(menuShortcut, Keys)

        If menuShortcut = Shortcut.None Then
            Return ""
        Else
            Return TypeDescriptor.GetConverter(GetType(Keys)).ConvertToString(key)
        End If
    End Function
    ''' <summary>
    ''' Setting Nothing makes measuring and drawing fall back to 16-pixel boxes and MarginSize.
    ''' </summary>
    Public Property ImageList() As ImageList
        Get
            Return _imageList
        End Get
        Set(ByVal Value As ImageList)
            _imageList = Value
        End Set
    End Property
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Clearing the owner form removes the thread hook.
        OwnerForm = Nothing
        menuFont.Dispose()
        menuBoldFont.Dispose()
        menuStringFormat.Dispose()
        shortcutStringFormat.Dispose()
        _Colours.Dispose()
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' When sited in a designer whose root component is a Form, that form becomes OwnerForm, which
    ''' installs the hook.
    ''' </summary>
    Public Overrides Property Site() As System.ComponentModel.ISite
        Get
            Return MyBase.Site
        End Get
        Set(ByVal Value As System.ComponentModel.ISite)
            MyBase.Site = Value

            If Not Me.Site Is Nothing Then
                Dim designHost As IDesignerHost = CType(Me.Site.GetService(GetType(IDesignerHost)), IDesignerHost)

                If Not designHost Is Nothing Then
                    If TypeOf designHost.RootComponent Is Form Then
                        OwnerForm = CType(designHost.RootComponent, Form)
                    End If
                End If
            End If
        End Set
    End Property
End Class
''' <summary>
''' Paints an ImageIndex value in the property grid as the matching image from the provider's image
''' list, using the standard Image editor for the actual painting.
''' </summary>
Friend Class TimIconEditor
    Inherits System.Drawing.Design.UITypeEditor

    Private imageEditor As System.Drawing.Design.UITypeEditor
    ''' <summary>
    ''' The list found on the last lookup; it keeps its previous value when a lookup finds no
    ''' provider.
    ''' </summary>
    Private il As ImageList

    Public Sub New()
        imageEditor = CType(System.ComponentModel.TypeDescriptor.GetEditor(GetType(Image), GetType(System.Drawing.Design.UITypeEditor)), System.Drawing.Design.UITypeEditor)
    End Sub
    ''' <summary>
    ''' Takes the image list of the first DotNetMenuProvider in the designer's container.
    ''' </summary>
    Private Sub FindImageList(ByVal context As ITypeDescriptorContext)
        Dim c As Component
        For Each c In context.Container.Components
            If TypeOf c Is DotNetMenuProvider Then
                il = CType(c, DotNetMenuProvider).ImageList
                Exit For
            End If
        Next
    End Sub
    Public Overloads Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return imageEditor.GetPaintValueSupported(context)
    End Function
    Public Overloads Overrides Sub PaintValue(ByVal e As System.Drawing.Design.PaintValueEventArgs)
        ' The editor is shared by all menu items, so the list is looked up for the item being
        ' painted. Nothing is painted until an image list is found, or when the list is empty.
        If Not e.Context Is Nothing Then FindImageList(e.Context)
        If il Is Nothing Then Exit Sub
        If il.Images.Count = 0 Then Exit Sub

        If Not (imageEditor Is Nothing) And TypeOf e.Value Is Integer Then
            Dim index As Integer = CType(e.Value, Integer)
            ' Indexes outside the list, including the -1 default, paint nothing.
            If index >= 0 And index <= il.Images.Count - 1 Then
                imageEditor.PaintValue(New System.Drawing.Design.PaintValueEventArgs(e.Context, il.Images(index), e.Graphics, e.Bounds))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Refreshes the cached image list before returning the Image editor's edit style.
    ''' </summary>
    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        FindImageList(context)
        Return imageEditor.GetEditStyle(context)
    End Function
End Class
