' Hosts a row of toolbar items and handles their layout, painting, mouse interaction, tooltips and
' design-time editing. CalculateLayout measures every visible item, assigns its inner and outer
' bounds, and picks the first item that overflows the width as the chevron start. OnPaint,
' DoMouseMove and the overflow menu all read those bounds and that index. At run time, mouse-down
' records a press and mouse-up turns it into ButtonClick, a menu item's PerformClick or the
' chevron menu. Tooltip text is supplied by answering tooltip WM_NOTIFY requests, matching the
' request's ID to the IDs handed out in OnHandleCreated.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
<Designer(GetType(DotNetToolbarDesigner))> _
<DefaultEvent("ButtonClick")> Public Class DotNetToolbar

#Region " Events "
    ''' <summary>
    ''' Raised when the hovered item changes; the argument carries the new item, or Nothing when the
    ''' pointer leaves every item.
    ''' </summary>
    Public Event ButtonHover(ByVal sender As Object, ByVal e As DotNetToolbarItemHoverEventArgs)
    ''' <summary>
    ''' Raised synchronously from OnMouseDown when the arrow strip of a drop-down button is pressed;
    ''' the coordinates are the left and bottom of the item's outer bounds.
    ''' </summary>
    Public Event ButtonDropDown(ByVal sender As Object, ByVal e As DotNetToolbarItemDropDownEventArgs)
    ''' <summary>
    ''' Raised on release after a press, or from the chevron menu, for items that have no MenuInvoke
    ''' menu item.
    ''' </summary>
    Public Event ButtonClick(ByVal sender As Object, ByVal e As DotNetToolbarItemClickEventArgs)
#End Region

#Region " Win32 API Tooltip Stuff "

#Region " Win32 structures "
    ''' <summary>
    ''' This mirrors the header at the start of every WM_NOTIFY lParam, so the field order must not
    ''' change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Class NMHDR

        ''' <summary>
        ''' Handle of the window that sent the notification.
        ''' </summary>
        Public hwndFrom As System.IntPtr
        ''' <summary>
        ''' For tooltip requests this holds the tool ID that GetToolTipText matches against each
        ''' item's ToolTipID.
        ''' </summary>
        Public idFrom As Integer
        ''' <summary>
        ''' Notification code that WndProc compares with the two tooltip text request constants.
        ''' </summary>
        Public code As Integer

    End Class

    ''' <summary>
    ''' Marshalled from and back to the WM_NOTIFY lParam by WndProc; CharSet.Auto makes szText
    ''' follow the platform's default character size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Class TOOLTIPTEXT

        ''' <summary>
        ''' Embedded header, laid out first so the same pointer can also be read as a bare NMHDR.
        ''' </summary>
        Public hdr As NMHDR
        Public lpszText As IntPtr
        ''' <summary>
        ''' Text is copied inline into a fixed 80-character buffer, so a longer tooltip string is
        ''' cut off by the marshaller.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public szText As String
        Public hInst As IntPtr
        Public uFlags As Integer

    End Class

    ''' <summary>
    ''' Same layout as TOOLTIPTEXT but with the attribute's default character set, used for the
    ''' other request code in WndProc.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Class TOOLTIPTEXTA

        Public hdr As NMHDR
        Public lpszText As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public szText As String
        Public hInst As IntPtr
        Public uFlags As Integer

    End Class
#End Region
    ''' <summary>
    ''' Message ID that WndProc intercepts to supply tooltip text; every other message goes to the
    ''' base WndProc.
    ''' </summary>
    Private Const WM_NOTIFY As Integer = 78
    Private Const TTN_NEEDTEXT As Integer = -520
    Private Const TTN_NEEDTEXTA As Integer = -530
#End Region

#Region " Members "
    ''' <summary>
    ''' Declared WithEvents only so RecreateHandle on the image list can trigger a new layout.
    ''' </summary>
    Private WithEvents _ImageList As System.Windows.Forms.ImageList
    Private _DrawSeparator As Boolean = False
    Private _DrawGrabHandle As Boolean = True
    Private _Buttons As DotNetToolbarItemCollection
    ''' <summary>
    ''' Bottom alignment makes CalculateLayout give every visible button item one shared width.
    ''' </summary>
    Private _TextAlign As DotNetToolbarTextAlign = DotNetToolbarTextAlign.Right

    Private _Colours As DotNetColourManager

    ''' <summary>
    ''' Starting x for the first item when the grab handle is drawn; without it layout starts at 4.
    ''' </summary>
    Friend Const leftPadding As Integer = 10
    ''' <summary>
    ''' Extra gap added to the running x before an item marked BeginGroup, leaving room for the
    ''' separator line OnPaint draws 4 pixels left of its outer bounds.
    ''' </summary>
    Friend Const separatorWidth As Integer = 8

    ''' <summary>
    ''' CalculateLayout grows each item's inner bounds by these values to give its outer bounds.
    ''' </summary>
    Friend Const itemPaddingLeft As Integer = 3
    ''' <summary>
    ''' Top and bottom padding differ, so outer bounds sit one pixel lower than centred around the
    ''' inner bounds.
    ''' </summary>
    Friend Const itemPaddingTop As Integer = 3
    Friend Const itemPaddingRight As Integer = 3
    Friend Const itemPaddingBottom As Integer = 2

    ''' <summary>
    ''' Running x position during CalculateLayout; after a pass it holds the x just past the last
    ''' visible item, where the design-time Add Button link is placed.
    ''' </summary>
    Friend knownWidth As Integer = 0

    ''' <summary>
    ''' Hit area for the design-time Add Button link, set by CalculateLayout and tested in
    ''' OnMouseDown.
    ''' </summary>
    Friend addButtonLink As Rectangle

    ''' <summary>
    ''' True while CalculateLayout moves or resizes a hosted control, so that OnLayout only records
    ''' the request instead of recursing.
    ''' </summary>
    Private ignoreLayoutChanges As Boolean = False
    ''' <summary>
    ''' Set by OnLayout when a layout event arrives during a guarded resize; CalculateLayout then
    ''' restarts its pass.
    ''' </summary>
    Private updateLayout As Boolean = False

    ''' <summary>
    ''' Enabled item under the pointer at run time; it is the target of presses and clicks and is
    ''' drawn as selected.
    ''' </summary>
    Private highlightedButton As DotNetToolbarItem
    ''' <summary>
    ''' Set on a left press over an item or the chevron and cleared on the matching release; only
    ''' the selected item is drawn pushed.
    ''' </summary>
    Private buttonPushed As Boolean

    ''' <summary>
    ''' Design-time index of the item selected by mouse-down; -1 means no drag is possible.
    ''' </summary>
    Private internalButtonSelected As Integer = -1
    Private internalDragPosition As Integer = -1
    ''' <summary>
    ''' Opened on the first drag step that actually reorders items and committed on mouse-up, so a
    ''' whole drag is one undoable change.
    ''' </summary>
    Private movingTransaction As DesignerTransaction

    ''' <summary>
    ''' Created only outside design mode, so every use checks it for Nothing.
    ''' </summary>
    Friend ToolTipWindow As Tooltips

    Private chevronBounds As Rectangle
    ''' <summary>
    ''' Index of the first item moved to the overflow menu, or -1 when everything fits; painting and
    ''' hit testing stop at this index.
    ''' </summary>
    Private chevronIndex As Integer = -1
    ''' <summary>
    ''' True while the pointer is over the chevron with no item under it; DoMouseMove and
    ''' OnMouseLeave redraw the chevron when this flips.
    ''' </summary>
    Private chevronHover As Boolean = False
    Private _useToolTipForChevronMenu As Boolean = False

    Private chevronFont As Font = Nothing

    Private _draw3DToolTips As Boolean = True

    Private _menuProvider As DotNetMenuProvider
#End Region

    ''' <summary>
    ''' The designer-generated InitializeComponent runs before Initialize, so Initialize's style,
    ''' collection and dock settings are applied last.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Initialize()

    End Sub

    ''' <summary>
    ''' Clears the hover target when the item being disabled is highlighted, so it is neither drawn
    ''' hot nor clicked on the next release.
    ''' </summary>
    Friend Sub ButtonDisabled(ByVal button As DotNetToolbarItem)
        If highlightedButton Is button Then
            highlightedButton = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Image list handle recreation triggers a full re-measure of the items.
    ''' </summary>
    Private Sub OnImageListHandleRecreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ImageList.RecreateHandle
        CalculateLayout()
    End Sub

    ''' <summary>
    ''' When set, OnMouseDown passes it the drop-down button's width for the duration of the
    ''' ButtonDropDown event and resets it to 0 afterwards.
    ''' </summary>
    <Category("Behavior"), Description("Allows association between a toolbar and a menuprovider, to give special drawing effects when showing context menus on dropdown buttons.")> _
    Public Property MenuProvider() As DotNetMenuProvider
        Get
            Return _menuProvider
        End Get
        Set(ByVal Value As DotNetMenuProvider)
            _menuProvider = Value
        End Set
    End Property

    <Category("Appearance"), Description("Indicates whether the control will ownerdraw tooltips to give them a raised appearance."), DefaultValue(True)> _
    Public Property Draw3DToolTips() As Boolean
        Get
            Return _draw3DToolTips
        End Get
        Set(ByVal Value As Boolean)
            _draw3DToolTips = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by DisplayChevronMenu to label text-less buttons with their tooltip text.
    ''' </summary>
    <Category("Behavior"), Description("Indicates if, when a button is displayed in a dropdown chevron menu, the tooltip text is used when no other text is available."), DefaultValue(False)> _
    Public Property NegotiateToolTips() As Boolean
        Get
            Return _useToolTipForChevronMenu
        End Get
        Set(ByVal Value As Boolean)
            _useToolTipForChevronMenu = Value
        End Set
    End Property

    <Category("Appearance"), Description("Controls how the text is positioned relative to the image in each button."), DefaultValue(GetType(DotNetToolbarTextAlign), "Right")> _
    Public Property TextAlign() As DotNetToolbarTextAlign
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As DotNetToolbarTextAlign)
            ' Changing alignment changes item widths, so the whole layout is recomputed rather
            ' than only repainted.
            _TextAlign = Value
            CalculateLayout()
        End Set
    End Property

    ''' <summary>
    ''' Exposes the protected GetService to other types in the assembly.
    ''' </summary>
    Friend Function FriendGetService(ByVal Type As System.Type) As Object
        Return Me.GetService(Type)
    End Function

    ''' <summary>
    ''' Double buffering with all painting in WM_PAINT avoids flicker from the full clear in
    ''' OnPaint; being non-selectable keeps focus off the toolbar.
    ''' </summary>
    Private Sub Initialize()
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.Selectable, False)
        _Buttons = New DotNetToolbarItemCollection()
        ' Gives the collection a back reference to this toolbar.
        _Buttons.SetToolbar(Me)

        _Colours = New DotNetColourManager()
        chevronFont = New Font("Tahoma", 10, FontStyle.Regular)

        Dock = DockStyle.Top
    End Sub

    ''' <summary>
    ''' Item types offered at design time; derived toolbars can override this to offer a different
    ''' set.
    ''' </summary>
    Protected Friend Overridable Function GetDesignableTypes() As Type()

        ' VB array bounds are inclusive, so this holds five slots, indexes 0 to 4.
        Dim types(4) As Type
        types(0) = GetType(DotNetToolbarButtonItem)
        types(1) = GetType(DotNetToolbarTextBoxItem)
        types(2) = GetType(DotNetToolbarComboBoxItem)
        types(3) = GetType(DotNetToolbarLabelItem)
        types(4) = GetType(DotNetToolbarIconButtonItem)
        Return types

    End Function

    ''' <summary>
    ''' Exposes the protected DesignMode flag to other types in the assembly.
    ''' </summary>
    Friend Function IsDesignMode() As Boolean
        Return DesignMode
    End Function

#Region " Control Properties"

    <Category("Appearance"), DefaultValue(False)> _
    Public Property DrawSeparator() As Boolean
        Get
            Return _DrawSeparator
        End Get
        Set(ByVal Value As Boolean)
            ' Only repaints, because the bottom separator line does not change item geometry.
            _DrawSeparator = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue(True)> _
    Public Property DrawGrabHandle() As Boolean
        Get
            Return _DrawGrabHandle
        End Get
        Set(ByVal Value As Boolean)
            ' Relayout is needed because the first item starts at x 10 with the handle and at x 4
            ' without it.
            _DrawGrabHandle = Value
            CalculateLayout()
        End Set
    End Property

    <Category("Appearance")> Public Property ImageList() As System.Windows.Forms.ImageList
        Get
            Return _ImageList
        End Get
        Set(ByVal Value As System.Windows.Forms.ImageList)
            ' The new list can change item sizes, so items are measured again.
            _ImageList = Value
            CalculateLayout()
        End Set
    End Property
    ''' <summary>
    ''' Content serialization makes the designer write out the items inside the collection rather
    ''' than the collection reference.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Browsable(False)> _
    Public ReadOnly Property Buttons() As DotNetToolbarItemCollection
        Get
            Return _Buttons
        End Get
    End Property
    <Browsable(False)> Public ReadOnly Property Colours() As DotNetColourManager
        Get
            Return _Colours
        End Get
    End Property
#End Region

#Region " Control Painting "
    ''' <summary>
    ''' Paints back to front: clear, background, grab handle, items up to the chevron index, the
    ''' chevron, the bottom separator, then the design-time link.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        Dim button As DotNetToolbarItem
        Dim pushed As Boolean
        Dim dieb As New DotNetToolbarItemDrawEventArgs
        Dim selectedList As ArrayList
        Dim sds As ISelectionService
        Dim r1 As Rectangle
        Dim i As Integer = 0

        ' Selection is read only in design mode, and selectedList is used only inside the matching
        ' DesignMode branches below.
        If DesignMode Then
            sds = Me.GetService(GetType(ISelectionService))
            selectedList = New ArrayList(sds.GetSelectedComponents)
        End If

        With dieb
            .Graphics = e.Graphics
        End With

        e.Graphics.Clear(SystemColors.Control)

        r1 = ClientRectangle
        ' The background band leaves one pixel top and bottom showing the cleared Control colour.
        r1.Inflate(0, -1)

        e.Graphics.FillRectangle(_Colours.Background, r1)

        If _DrawGrabHandle Then
            ' Draws short dots two pixels apart; for example a 30-pixel-high toolbar gets lines at
            ' y 5, 7, ... 23, each spanning x 3 to 5.
            For i = 5 To ClientRectangle.Height - 6 Step 2
                e.Graphics.DrawLine(_Colours.Separator, 3, i, 5, i)
            Next
        End If

        For Each button In Buttons
            ' Items from the chevron index onward belong to the overflow menu and are not drawn on
            ' the bar.
            If chevronIndex = Buttons.IndexOf(button) Then Exit For
            If button.Visible = False Then Continue For

            If button.BeginGroup Then
                r1 = button.OuterBounds
                e.Graphics.DrawLine(_Colours.Separator, r1.X - 4, 2, r1.X - 4, ClientRectangle.Height - 3)
            End If
            pushed = False

            If DesignMode Then
                ' At design time the selected component is drawn as selected, and it is drawn
                ' pushed while a mouse press is recorded.
                If selectedList.Contains(button) Then
                    pushed = True
                End If
            Else
                pushed = (button Is highlightedButton)
            End If

            With dieb
                .OuterBounds = button.OuterBounds
                .InnerBounds = button.Bounds
                .Selected = pushed
                If pushed Then
                    .Pushed = buttonPushed
                Else
                    .Pushed = False
                End If
            End With

            button.Paint(Me, dieb)
        Next

        ' The chevron glyph is always drawn when items overflow; its highlight appears only while
        ' hovered, pushed if a press is pending.
        If chevronIndex <> -1 Then
            If chevronHover Then
                If buttonPushed Then
                    Colours.DrawButtonHighlight(e.Graphics, chevronBounds, False, DotNetColourManager.HighlightMode.Pushed)
                Else
                    Colours.DrawButtonHighlight(e.Graphics, chevronBounds, False, DotNetColourManager.HighlightMode.Hot)
                End If
            End If
            e.Graphics.DrawString("»", Me.chevronFont, SystemBrushes.ControlText, chevronBounds)
        End If

        If _DrawSeparator Then
            e.Graphics.DrawLine(_Colours.Separator, 0, ClientRectangle.Height - 1, ClientRectangle.Width, ClientRectangle.Height - 1)
        End If

        ' The underlined blue link imitates a hyperlink at the addButtonLink rectangle;
        ' OnMouseDown treats a click inside it as adding a button.
        If DesignMode Then
            Dim f As Font = New Font(Font, FontStyle.Underline)
            e.Graphics.DrawString("Add Button", f, Brushes.Blue, addButtonLink)
            f.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Lays out all items left to right from a start x, giving each inner Bounds and padded
    ''' OuterBounds, then finds where the row overflows. Hidden items are given empty outer bounds.
    ''' Hosted controls are moved onto their item's inner bounds. Tooltip tool rectangles are
    ''' refreshed whenever an item's outer bounds change.
    ''' </summary>
    Friend Sub CalculateLayout()


        ' Without a handle nothing can be measured; OnHandleCreated calls this again once the
        ' handle exists.
        If Not IsHandleCreated Then Return

        Dim g As Graphics = CreateGraphics()
        Dim button As DotNetToolbarItem
        Dim buttonWidth As Integer
        Dim buttonHeight As Integer
        Dim r1 As Rectangle
        Dim previousBounds As Rectangle
        Dim chevronWidth As Integer = 0

' Restart point used when resizing a hosted control raised a layout event during the pass.
CalculateAgain:


        ' The bar is the tallest item plus 10 pixels, leaving room for the padded outer bounds
        ' plus a margin.
        Height = (Buttons.GetMaximumHeight(g) + 5 + 3 + 2)

        Dim textOnBottomOffset As Integer
        ' Finds the shared width for bottom-aligned text, ignoring each drop-down's 11-pixel arrow
        ' strip. For example a 40-wide plain button and a 55-wide drop-down give an offset of 44,
        ' so plain buttons become 44 and drop-downs 55.
        If TextAlign = DotNetToolbarTextAlign.Bottom Then
            For Each button In _Buttons
                If TypeOf button Is DotNetToolbarButtonItem AndAlso button.Visible Then
                    buttonWidth = button.GetWidth(g)
                    If DirectCast(button, DotNetToolbarButtonItem).DropDown Then
                        If (buttonWidth - 3 - 8) > textOnBottomOffset Then
                            textOnBottomOffset = buttonWidth - 3 - 8
                        End If
                    Else
                        If (buttonWidth > textOnBottomOffset) Then
                            textOnBottomOffset = buttonWidth
                        End If
                    End If

                End If
            Next
        End If


        If _DrawGrabHandle Then
            knownWidth = leftPadding
        Else
            knownWidth = 4
        End If
        Me.chevronIndex = -1

        For Each button In _Buttons

            ' Hidden items get empty outer bounds, so the tooltip no longer covers their old area;
            ' the tool is only updated if the bounds actually changed.
            If button.Visible = False Then

                If System.Drawing.Rectangle.Empty <> button.OuterBounds Then
                    previousBounds = button.OuterBounds
                    button.OuterBounds = System.Drawing.Rectangle.Empty

                    If Not ToolTipWindow Is Nothing And previousBounds <> button.OuterBounds Then
                        ToolTipWindow.UpdateTool(button)
                    End If

                End If
                Continue For

            End If

            If (button.BeginGroup) Then
                knownWidth += separatorWidth
            End If

            previousBounds = button.OuterBounds

            ' Bottom-aligned button items replace their measured width with the shared width
            ' computed above.
            buttonWidth = button.GetWidth(g)
            If (TextAlign = DotNetToolbarTextAlign.Bottom And TypeOf button Is DotNetToolbarButtonItem) Then
                If DirectCast(button, DotNetToolbarButtonItem).DropDown Then
                    buttonWidth = textOnBottomOffset + 3 + 8
                Else
                    buttonWidth = textOnBottomOffset
                End If
            End If

            buttonHeight = button.GetHeight(g)

            ' Items are vertically centred; for example a 22-high item in a 32-high bar gets Y =
            ' 16 - 11 = 5.
            With r1

                .X = knownWidth
                .Y = (Me.Height \ 2) - (buttonHeight \ 2)
                .Width = buttonWidth
                .Height = buttonHeight

            End With

            button.Bounds = r1

            ' Grows the inner bounds by the padding; inner bounds of (10, 5, 24, 22) give outer
            ' bounds of (7, 2, 30, 27).
            r1.Offset(-itemPaddingLeft, -itemPaddingTop)

            r1.Width += itemPaddingLeft + itemPaddingRight
            r1.Height += itemPaddingTop + itemPaddingBottom

            button.OuterBounds = r1

            If Not ToolTipWindow Is Nothing And previousBounds <> button.OuterBounds Then
                ToolTipWindow.UpdateTool(button)
            End If

            ' Moving or resizing a hosted control can make it raise a layout request, so OnLayout
            ' is told to record it instead of re-entering this method.
            If button.GetType.IsSubclassOf(GetType(DotNetToolbarContainerButton)) Then

                r1 = button.Bounds
                ignoreLayoutChanges = True
                updateLayout = False
                DirectCast(button, DotNetToolbarContainerButton).Control.Location = New Point(r1.X, r1.Y)
                DirectCast(button, DotNetToolbarContainerButton).Control.Size = New Size(r1.Width, r1.Height)

                ' If layout was requested during the resize, the entire pass starts again from the
                ' height calculation.
                If updateLayout = True Then
                    GoTo CalculateAgain
                End If

                DirectCast(button, DotNetToolbarContainerButton).Control.Visible = DirectCast(button, DotNetToolbarContainerButton).Visible
                ignoreLayoutChanges = False

            End If

            ' Overflow is only worked out at run time, so every item stays reachable in the
            ' designer.
            If Not DesignMode Then
                r1 = button.OuterBounds
                If (r1.Right > ClientRectangle.Width) Then
                    ' Only the first overflowing item sets the chevron index; later ones are also
                    ' hidden and lose their tooltip area.
                    If chevronIndex = -1 Then
                        chevronIndex = _Buttons.IndexOf(button)
                    End If

                    If TypeOf button Is DotNetToolbarContainerButton Then
                        DirectCast(button, DotNetToolbarContainerButton).Control.Visible = False
                    End If


                    chevronWidth = CalculateChevronWidth(g)

                    ' Empty outer bounds take the item out of tooltip hit areas; this is done only
                    ' when a tooltip window exists.
                    If Not ToolTipWindow Is Nothing Then
                        button.OuterBounds = Rectangle.Empty
                        ToolTipWindow.UpdateTool(button)
                    End If

                End If
            End If

            ' Advances past the item plus its left and right padding and a 1-pixel gap; a 24-wide
            ' item at x 10 moves the next one to x 41.
            knownWidth += buttonWidth + itemPaddingLeft + itemPaddingRight + 1
        Next

        If chevronIndex <> -1 Then

            ' If the item just before the overflow point would sit under the chevron glyph, it is
            ' also moved to the menu; only one item is moved back this way.
            If chevronIndex > 0 Then

                button = _Buttons(chevronIndex - 1)

                r1 = button.OuterBounds
                If r1.Right > ClientRectangle.Width - chevronWidth Then
                    chevronIndex -= 1
                    If TypeOf button Is DotNetToolbarContainerButton Then
                        DirectCast(button, DotNetToolbarContainerButton).Control.Visible = False
                    End If

                End If

            End If

            CalculateChevronBounds(g)

        End If


        ' The Add Button link follows the last item and is vertically centred in the bar.
        If DesignMode Then
            Dim s As SizeF = g.MeasureString("Add Button", Font, New SizeF(200, 100))
            addButtonLink = New Rectangle(knownWidth, ClientRectangle.Height \ 2 - Convert.ToInt32(s.Height) \ 2, Convert.ToInt32(s.Width) + 1, Convert.ToInt32(s.Height) + 1)
        End If

        g.Dispose()

        Invalidate()
    End Sub

    ''' <summary>
    ''' Width of the chevron glyph in its own font, rounded up to whole pixels.
    ''' </summary>
    Private Function CalculateChevronWidth(ByVal g As Graphics) As Integer
        Return Convert.ToInt32(Math.Ceiling(g.MeasureString("»", chevronFont).Width))
    End Function

    ''' <summary>
    ''' Places the chevron at the right edge with a 2-pixel margin; for a 300x30 client area and a
    ''' 9-pixel glyph this gives x 289, y 1, width 9, height 27.
    ''' </summary>
    Private Sub CalculateChevronBounds(ByVal g As Graphics)
        Dim chevronWidth As Integer = CalculateChevronWidth(g)
        chevronBounds = ClientRectangle
        chevronBounds.Inflate(0, -1)
        chevronBounds.X = (chevronBounds.Right - chevronWidth) - 2
        chevronBounds.Width = chevronWidth
        chevronBounds.Height = chevronBounds.Height - 1
    End Sub

    ''' <summary>
    ''' Layout events arriving while CalculateLayout resizes a hosted control only set a flag, which
    ''' makes that pass restart.
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(levent)

        If Not ignoreLayoutChanges Then
            CalculateLayout()
        Else
            updateLayout = True
        End If

    End Sub

#End Region

#Region " Mouse Handling"

    ''' <summary>
    ''' At design time a press selects the item under the pointer, for dragging and double-click, or
    ''' activates the Add Button link. At run time it records a left press on the highlighted item
    ''' or the chevron, except for the arrow strip of a drop-down button, which raises
    ''' ButtonDropDown right away.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim r1 As Rectangle
        Dim button As DotNetToolbarItem

        If DesignMode Then
            For Each button In _Buttons
                If button.Visible = False Then
                    Continue For
                End If
                r1 = button.OuterBounds
                If r1.Contains(e.X, e.Y) Then
                    Dim sds As ISelectionService = Me.GetService(GetType(ISelectionService))
                    ' Making the item the designer's selection lets the property grid edit it, and
                    ' the stored index lets DoMouseMove drag it.
                    sds.SetSelectedComponents(New Object() {button})
                    internalButtonSelected = _Buttons.IndexOf(button)
                    Return
                End If
            Next

            If addButtonLink.Contains(e.X, e.Y) Then
                Dim dh As IDesignerHost = Me.GetService(GetType(IDesignerHost))
                Dim dtd As DotNetToolbarDesigner = dh.GetDesigner(Me)
                Dim dv As DesignerVerb

                ' Runs the first designer verb whose text contains ButtonItem, so the link adds
                ' that kind of item.
                For Each dv In dtd.Verbs
                    If dv.Text.IndexOf("ButtonItem") <> -1 Then
                        dtd.OnAddButton(dv, EventArgs.Empty)
                        Return
                    End If
                Next
            End If
        Else

            If highlightedButton IsNot Nothing And e.Button = Windows.Forms.MouseButtons.Left Then
                If TypeOf highlightedButton Is DotNetToolbarButtonItem Then
                    Dim highlightedButtonItem As DotNetToolbarButtonItem = highlightedButton
                    If highlightedButtonItem.DropDown Then
                        r1 = highlightedButton.OuterBounds
                        ' The rightmost 11 pixels of a drop-down button's outer bounds act as the
                        ' arrow.
                        If e.X > r1.Right - 11 Then

                            ' The button draws itself dropped down for as long as the event
                            ' handler runs, for example while it shows a menu.
                            highlightedButtonItem.drawDroppedDown = True
                            Me.InvalidateButton(highlightedButtonItem)

                            If Not _menuProvider Is Nothing Then
                                _menuProvider.lastItemWidth = r1.Width + 1
                            End If

                            RaiseEvent ButtonDropDown(Me, New DotNetToolbarItemDropDownEventArgs(highlightedButton, r1.Left, r1.Bottom))

                            If Not _menuProvider Is Nothing Then
                                _menuProvider.lastItemWidth = 0
                            End If

                            highlightedButtonItem.drawDroppedDown = False

                            Me.InvalidateButton(highlightedButtonItem)

                            ' Returning here leaves no press recorded, so the following release
                            ' does not raise a click.
                            Return
                        End If
                    End If
                End If
                buttonPushed = True
                Invalidate()

            ElseIf chevronHover And e.Button = Windows.Forms.MouseButtons.Left Then

                buttonPushed = True
                Invalidate()

            End If
        End If

        MyBase.OnMouseDown(e)

    End Sub

    ''' <summary>
    ''' Called with the designer's selection service; forgets the drag index when the primary
    ''' selection is no longer one of this toolbar's items.
    ''' </summary>
    Friend Sub OnSelectionChanged(ByVal SelectionService As System.ComponentModel.Design.ISelectionService)
        Dim foundIt As Boolean = False
        Dim button As DotNetToolbarItem

        For Each button In _Buttons
            If SelectionService.PrimarySelection Is button Then
                foundIt = True
                Exit For
            End If
        Next

        If Not foundIt Then
            internalButtonSelected = -1
        End If
        Invalidate()

    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim r1 As Rectangle

        ' Ends a design-time drag: reports the toolbar changed and commits the move transaction so
        ' the reorder becomes a single undo step.
        If DesignMode Then
            Dim cs As IComponentChangeService = Me.GetService(GetType(IComponentChangeService))

            If Not movingTransaction Is Nothing Then
                cs.OnComponentChanged(Me, Nothing, Nothing, Nothing)
                movingTransaction.Commit()
                movingTransaction = Nothing
                internalButtonSelected = -1
            End If

        Else

            ' Only a release that follows a press on the toolbar clicks.
            If e.Button = Windows.Forms.MouseButtons.Left And buttonPushed Then

                If highlightedButton IsNot Nothing Then
                    If TypeOf highlightedButton Is DotNetToolbarButtonItem Then
                        If DirectCast(highlightedButton, DotNetToolbarButtonItem).DropDown Then
                            r1 = highlightedButton.OuterBounds
                            ' A release over the arrow strip raises nothing, because the drop-down
                            ' was already handled on the press.
                            If e.X > r1.Right - 11 Then
                                Return
                            End If
                        End If

                        ' Buttons bound to a menu item forward the click to it instead of raising
                        ' ButtonClick.
                        If DirectCast(highlightedButton, DotNetToolbarButtonItem).MenuInvoke Is Nothing Then
                            RaiseEvent ButtonClick(Me, New DotNetToolbarItemClickEventArgs(highlightedButton))
                        Else
                            DirectCast(highlightedButton, DotNetToolbarButtonItem).MenuInvoke.PerformClick()
                        End If
                    Else
                        RaiseEvent ButtonClick(Me, New DotNetToolbarItemClickEventArgs(highlightedButton))
                    End If
                Else
                    ' A release over the chevron with no item highlighted opens the overflow menu
                    ' at the pointer.
                    If chevronHover Then
                        DisplayChevronMenu(New Point(e.X, e.Y))
                    End If
                End If

                buttonPushed = False
                Invalidate()

            End If

        End If

        MyBase.OnMouseUp(e)
    End Sub
    ''' <summary>
    ''' Builds a context menu from the visible items at or after the chevron index, skipping
    ''' non-button items and icon buttons. Each entry mirrors its button's text, enabled state,
    ''' pushed state and image, and is drawn by a menu provider that shares this toolbar's image
    ''' list.
    ''' </summary>
    Private Sub DisplayChevronMenu(ByVal location As Point)

        Dim button As DotNetToolbarItem
        Dim buttonItem As DotNetToolbarButtonItem

        Dim cm As New ContextMenu
        Dim mp As New DotNetMenuProvider
        Dim mi As MenuItem
        mp.ImageList = Me.ImageList

        For Each button In Buttons

            If Buttons.IndexOf(button) < chevronIndex Or Not button.Visible Then Continue For

            If TypeOf button Is DotNetToolbarButtonItem And Not TypeOf button Is DotNetToolbarIconButtonItem Then
                buttonItem = button

                ' A group start becomes a separator line, except for the first overflowing item,
                ' so the menu never begins with a separator.
                If button.BeginGroup And Buttons.IndexOf(button) <> chevronIndex Then
                    mi = New MenuItem("-")
                    cm.MenuItems.Add(mi)
                    mp.SetDrawSpecial(mi, True)
                End If

                ' The tagged item keeps a reference to its button so ChevronMenuItemClick can
                ' route the click back.
                mi = New TaggedMenuItem(buttonItem.Text, buttonItem)

                If buttonItem.Text.Length = 0 And buttonItem.ToolTipText.Length <> 0 And _useToolTipForChevronMenu = True Then
                    mi.Text = buttonItem.ToolTipText
                End If

                mi.Enabled = buttonItem.Enabled
                mi.Checked = buttonItem.Pushed
                cm.MenuItems.Add(mi)
                mp.SetDrawSpecial(mi, True)
                mp.SetImageIndex(mi, buttonItem.ImageIndex)

                AddHandler mi.Click, AddressOf ChevronMenuItemClick
            End If

        Next

        cm.Show(Me, location)
        ' Detaches the shared image list so disposing the provider later does not affect the
        ' toolbar's list.
        mp.ImageList = Nothing
        ' The chosen item's click can come as a posted message after Show returns, so the menu and
        ' its provider are released from the queue, behind it.
        BeginInvoke(New MethodInvoker(AddressOf cm.Dispose))
        BeginInvoke(New MethodInvoker(AddressOf mp.Dispose))

    End Sub

    ''' <summary>
    ''' Dispatches a chevron menu choice the same way a click on the bar would: the bound menu item
    ''' if there is one, otherwise ButtonClick.
    ''' </summary>
    Private Sub ChevronMenuItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim button As DotNetToolbarButtonItem = DirectCast(sender, TaggedMenuItem).Button

        If button.MenuInvoke Is Nothing Then
            RaiseEvent ButtonClick(Me, New DotNetToolbarItemClickEventArgs(button))
        Else
            button.MenuInvoke.PerformClick()
        End If

    End Sub
    ''' <summary>
    ''' At design time, a left drag reorders the selected item within the collection. At run time,
    ''' it tracks which enabled item, or the chevron, is under the pointer, repaints what changed
    ''' and raises ButtonHover.
    ''' </summary>
    Friend Sub DoMouseMove(ByVal e As MouseEventArgs)

        Dim button As DotNetToolbarItem
        Dim r1 As Rectangle

        If DesignMode Then
            Dim dh As IDesignerHost = Me.GetService(GetType(IDesignerHost))
            Dim cs As IComponentChangeService = Me.GetService(GetType(IComponentChangeService))
            Dim mousePoint As New Point(e.X, e.Y)
            Dim x As Integer
            Dim newPosition As Integer

            ' A drag needs the left button down and an item selected by the preceding mouse-down.
            If Control.MouseButtons <> MouseButtons.Left Then Return
            If internalButtonSelected = -1 Then Return

            newPosition = -1
            For x = 0 To _Buttons.Count - 1
                button = _Buttons(x)
                If Not button.Visible Then Continue For
                r1 = button.OuterBounds
                If r1.Contains(mousePoint) Then

                    If x = internalButtonSelected Then
                        internalDragPosition = -1
                        Return
                    End If
                    ' The target depends on which half of the hovered item the pointer is in. With
                    ' item 2 selected, the left half of item 0 gives position 0 and its right half
                    ' gives 1. With item 1 selected, the right half of item 3 gives 3 and its left
                    ' half gives 2.
                    If x < internalButtonSelected Then
                        If mousePoint.X < r1.X + r1.Width \ 2 Then
                            newPosition = x
                            Exit For
                        Else
                            newPosition = x + 1
                            Exit For
                        End If
                    ElseIf x > internalButtonSelected Then
                        If mousePoint.X > r1.X + r1.Width \ 2 Then
                            newPosition = x
                        Else
                            newPosition = x - 1
                        End If
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next

            If newPosition = -1 Then
                internalDragPosition = -1
                Invalidate()
                Return
            End If

            If newPosition = internalButtonSelected Then
                internalDragPosition = -1
                Invalidate()
                Return
            End If

            ' The transaction and the changing notification are issued once per drag, on the first
            ' real move; OnMouseUp sends the changed notification and commits.
            If movingTransaction Is Nothing Then
                movingTransaction = dh.CreateTransaction("Move Button")
                cs.OnComponentChanging(Me, Nothing)
            End If

            button = _Buttons(internalButtonSelected)
            ' Remove followed by Insert moves the item; the selected index follows it so the next
            ' step compares against its new place.
            _Buttons.Remove(button)
            _Buttons.Insert(newPosition, button)
            internalButtonSelected = newPosition
        Else
            Dim canHighlight As Boolean = False
            Dim highlightMe As DotNetToolbarItem

            For Each button In _Buttons

                ' Items at or after the chevron index are not on the bar and cannot be hovered.
                If Buttons.IndexOf(button) = chevronIndex Then Exit For
                If Not button.Visible Then Continue For

                r1 = button.OuterBounds

                If r1.Contains(e.X, e.Y) Then

                    ' Staying over the already highlighted item needs no repaint or event.
                    If highlightedButton Is button Then
                        Return
                    End If

                    If button.Enabled Then
                        highlightMe = button
                        Exit For
                    Else
                        highlightMe = Nothing
                        Exit For
                    End If

                End If


            Next

            ' The chevron can be hot only when no item is under the pointer and items actually
            ' overflow.
            If highlightMe Is Nothing And chevronIndex <> -1 Then
                If chevronBounds.Contains(e.X, e.Y) Then
                    canHighlight = True
                End If
            End If


            ' Both the old and new highlighted items are repainted, and ButtonHover fires once per
            ' change.
            If highlightedButton IsNot highlightMe Then

                If Not highlightedButton Is Nothing Then
                    InvalidateButton(highlightedButton)
                End If

                highlightedButton = highlightMe


                If Not highlightedButton Is Nothing Then
                    InvalidateButton(highlightedButton)
                End If

                RaiseEvent ButtonHover(Me, New DotNetToolbarItemHoverEventArgs(highlightedButton))

            End If

            If canHighlight <> chevronHover Then
                chevronHover = canHighlight
                r1 = chevronBounds
                ' One extra pixel on every side ensures the highlight border is fully repainted.
                r1.Inflate(1, 1)
                Invalidate(r1)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The extra pixel covers the right and bottom edge of the highlight drawn on the outer bounds.
    ''' </summary>
    Private Sub InvalidateButton(ByVal button As DotNetToolbarItem)
        Dim r1 As Rectangle = button.OuterBounds
        r1.Width += 1
        r1.Height += 1

        Me.Invalidate(r1)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        MyBase.OnMouseMove(e)
        ' The move logic lives in DoMouseMove so that other types in the assembly can feed mouse
        ' moves to it.
        DoMouseMove(e)

    End Sub


    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)

        MyBase.OnMouseLeave(e)

        ' Leaving the control clears the highlight and reports it with a Nothing item.
        If Not highlightedButton Is Nothing Then
            InvalidateButton(highlightedButton)
            highlightedButton = Nothing

            RaiseEvent ButtonHover(Me, New DotNetToolbarItemHoverEventArgs(highlightedButton))
        End If

        If chevronHover Then
            chevronHover = False
            Dim rect As Rectangle = chevronBounds
            rect.Inflate(1, 1)
            Invalidate(rect)
        End If
    End Sub

    ''' <summary>
    ''' Every item is registered with the tooltip window and receives the ID that WndProc later
    ''' matches; at design time no tooltip window exists, so nothing is registered.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        If Not DesignMode Then
            If ToolTipWindow Is Nothing Then ToolTipWindow = New Tooltips(Me)
            ToolTipWindow.CreateHandle()
        End If

        Dim button As DotNetToolbarItem

        ' The non-zero count converts to True, so the loop is skipped for an empty collection.
        If Buttons.Count Then
            For Each button In Buttons
                If Not ToolTipWindow Is Nothing Then
                    button.ToolTipID = ToolTipWindow.AddTool(button)
                End If
            Next
        End If

        MyBase.OnHandleCreated(e)
        ' Layout runs after registration, because CalculateLayout returns early until a handle
        ' exists and its UpdateTool calls need registered tools.
        CalculateLayout()

    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
        If Not ToolTipWindow Is Nothing Then
            ToolTipWindow.DestroyHandle()
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

#End Region

    ''' <summary>
    ''' Initialize sets Dock to Top, so the default value attribute matches it and the designer does
    ''' not serialize the setting.
    ''' </summary>
    <DefaultValue(GetType(DockStyle), "Top")> _
    Public Overrides Property Dock() As DockStyle
        Get
            Return MyBase.Dock
        End Get
        Set(ByVal Value As DockStyle)
            MyBase.Dock = Value
        End Set
    End Property

    ''' <summary>
    ''' At design time, double-clicking an item runs the default designer action for its bound menu
    ''' item, or for the toolbar itself. The item is then selected again so it stays the current
    ''' component.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        If DesignMode Then
            Dim dh As IDesignerHost = Me.GetService(GetType(IDesignerHost))
            Dim sds As ISelectionService = Me.GetService(GetType(ISelectionService))
            Dim dos As IDesigner

            If internalButtonSelected = -1 Then Return
            Dim button As DotNetToolbarItem = _Buttons(internalButtonSelected)

            If TypeOf button Is DotNetToolbarButtonItem Then
                If DirectCast(button, DotNetToolbarButtonItem).MenuInvoke Is Nothing Then
                    sds.SetSelectedComponents(New Object() {Me}, SelectionTypes.Replace)
                    dos = dh.GetDesigner(Me)
                Else
                    sds.SetSelectedComponents(New Object() {DirectCast(button, DotNetToolbarButtonItem).MenuInvoke}, SelectionTypes.Replace)
                    dos = dh.GetDesigner(DirectCast(button, DotNetToolbarButtonItem).MenuInvoke)
                End If
            Else
                sds.SetSelectedComponents(New Object() {Me}, SelectionTypes.Replace)
                dos = dh.GetDesigner(Me)
            End If

            dos.DoDefaultAction()

            sds.SetSelectedComponents(New Object() {button}, SelectionTypes.Replace)

        End If
    End Sub

    ''' <summary>
    ''' Hidden from the property grid since OnPaint draws with the colour manager and system
    ''' colours.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            MyBase.BackgroundImage = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.ForeColor = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Item text sizes depend on the font, so the layout is recomputed.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
        CalculateLayout()
    End Sub

#Region " Win32 Tooltip message handling "
    ''' <summary>
    ''' Answers tooltip text requests by marshalling the notification structure from lParam, filling
    ''' in the item's text and writing it back in place. A result of 1 with an early return keeps
    ''' the base WndProc from handling the notification again.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If m.Msg = WM_NOTIFY Then
            Dim header As NMHDR = DirectCast(m.GetLParam(GetType(NMHDR)), NMHDR)

            If header.code = TTN_NEEDTEXTA Then
                ' This request code is answered only when the default character size is two bytes;
                ' otherwise it falls through to the base WndProc.
                If Marshal.SystemDefaultCharSize = 2 Then
                    Dim unicodeTooltip As TOOLTIPTEXT = DirectCast(m.GetLParam(GetType(TOOLTIPTEXT)), TOOLTIPTEXT)
                    unicodeTooltip.szText = GetToolTipText(header.idFrom)
                    ' A zero instance handle makes the tooltip take the text from szText rather
                    ' than from a resource.
                    unicodeTooltip.hInst = IntPtr.Zero
                    Marshal.StructureToPtr(unicodeTooltip, m.LParam, True)
                    m.Result = New IntPtr(1)
                    Return
                End If
            ElseIf header.code = TTN_NEEDTEXT Then
                Dim ansiTooltip As TOOLTIPTEXTA = DirectCast(m.GetLParam(GetType(TOOLTIPTEXTA)), TOOLTIPTEXTA)
                ansiTooltip.szText = GetToolTipText(header.idFrom)
                ansiTooltip.hInst = IntPtr.Zero
                Marshal.StructureToPtr(ansiTooltip, m.LParam, True)
                m.Result = New IntPtr(1)
                Return
            End If
        End If
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Looks up the button item whose ToolTipID matches the requested ID; non-button items and
    ''' unknown IDs yield Nothing.
    ''' </summary>
    Private Function GetToolTipText(ByVal id As Integer) As String

        Dim button As DotNetToolbarItem
        For Each button In _Buttons

            If TypeOf button Is DotNetToolbarButtonItem Then
                If DirectCast(button, DotNetToolbarButtonItem).ToolTipID = id Then
                    Return DirectCast(button, DotNetToolbarButtonItem).ToolTipText
                End If
            End If

        Next

        Return Nothing

    End Function
#End Region

    ''' <summary>
    ''' Keyboard cue changes affect how mnemonics are drawn, so the whole bar is repainted.
    ''' </summary>
    Private Sub DotNetToolbar_ChangeUICues(ByVal sender As Object, ByVal e As System.Windows.Forms.UICuesEventArgs) Handles MyBase.ChangeUICues
        Invalidate()
    End Sub


    ''' <summary>
    ''' Exposes the protected ShowKeyboardCues value to other types in the assembly.
    ''' </summary>
    Friend ReadOnly Property ShowKeyboardMnemonics() As Boolean
        Get
            Return ShowKeyboardCues
        End Get
    End Property

End Class
