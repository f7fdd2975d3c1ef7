Imports System.Reflection
Imports System.Runtime.InteropServices

Public Class ToolbarTests

    Private Clicked As New List(Of DotNetToolbarItem)
    Private Hovered As New List(Of DotNetToolbarItem)

    ''' <summary>
    ''' Attaches recorders for ButtonClick and ButtonHover and returns the same toolbar, so a test
    ''' can wrap its constructor call in this. xUnit builds a new class instance for each test, so
    ''' Clicked and Hovered start empty in every test.
    ''' </summary>
    Private Function Watched(ByVal toolbar As DotNetToolbar) As DotNetToolbar
        AddHandler toolbar.ButtonClick, Sub(s, e) Clicked.Add(e.Button)
        AddHandler toolbar.ButtonHover, Sub(s, e) Hovered.Add(e.Button)
        Return toolbar
    End Function

    ''' <summary>
    ''' Sends the toolbar the tooltip window's TTN_NEEDTEXT notification for an id and returns the
    ''' text written back into the notification.
    ''' </summary>
    Private Shared Function ToolTipAnswer(ByVal toolbar As TestToolbar, ByVal id As Integer) As String
        ' AllocHGlobal does not clear memory. The loop below zeroes all 256 bytes so that the text
        ' buffer reads back as an empty string whenever the toolbar writes nothing into it.
        Dim p As IntPtr = Marshal.AllocHGlobal(256)
        Try
            For i As Integer = 0 To 255
                Marshal.WriteByte(p, i, 0)
            Next
            ' The item id goes in the header's id field, one pointer past the window handle, and
            ' the notification code follows it.
            Marshal.WriteInt32(p, IntPtr.Size, id)
            ' -520 is the ANSI TTN_NEEDTEXT code; 78 below is WM_NOTIFY, with the buffer passed as
            ' LParam.
            Marshal.WriteInt32(p, IntPtr.Size + 4, -520)
            Dim m As Message = Message.Create(toolbar.Handle, 78, IntPtr.Zero, p)
            toolbar.Send(m)
            ' A result of 1 shows the toolbar handled the notification, including the case where
            ' it found no text for the id.
            Assert.Equal(New IntPtr(1), m.Result)
            ' The reply text is read as ANSI from the inline buffer, which sits after the header
            ' and a pointer-sized field. The read stops at the first zero byte.
            Return Marshal.PtrToStringAnsi(IntPtr.Add(p, IntPtr.Size + 8 + IntPtr.Size))
        Finally
            Marshal.FreeHGlobal(p)
        End Try
    End Function

    <Fact>
    Public Sub LayoutAndPaintingFollowTheItems()
        Dim toolbar As New TestToolbar()
        toolbar.ImageList = Images(16)
        Dim first As DotNetToolbarButtonItem = Button(toolbar, "")
        ' Text set to Nothing from code counts as no text.
        first.Text = Nothing
        Dim second As DotNetToolbarButtonItem = Button(toolbar, "")
        Dim grouped As DotNetToolbarButtonItem = Button(toolbar, "", 2)
        grouped.BeginGroup = True
        grouped.Pushed = True
        Using form As Form = Show(toolbar)
            ' With 16-pixel images these numbers are fixed. The first button starts at x=7,
            ' leaving room for the separator colour sampled at (4,5).
            Assert.Equal(26, toolbar.Height)
            Assert.Equal(New Rectangle(7, 2, 22, 21), first.ButtonBounds)
            ' Adjacent buttons are one pixel apart.
            Assert.Equal(first.ButtonBounds.Right + 1, second.ButtonBounds.X)
            ' BeginGroup adds 8 more pixels before the item. The separator is drawn inside that
            ' gap, which is why it is sampled at X - 4.
            Assert.Equal(second.ButtonBounds.Right + 1 + 8, grouped.ButtonBounds.X)

            Using b As New Bitmap(toolbar.Width, toolbar.Height), g As Graphics = Graphics.FromImage(b)
                toolbar.PaintTo(g)
                ' x=400 lies past the three buttons, so it shows the bare toolbar background.
                Assert.True(Same(toolbar.Colours.Background.Color, b.GetPixel(400, 12)))
                Assert.True(Same(Color.Red, b.GetPixel(first.ButtonBounds.X + 10, 12)))
                Assert.True(Same(toolbar.Colours.Separator.Color, b.GetPixel(4, 5)))
                Assert.True(Same(toolbar.Colours.Separator.Color, b.GetPixel(grouped.ButtonBounds.X - 4, 12)))
                ' A Pushed button paints CheckedBackground just inside its left edge.
                Assert.True(Same(toolbar.Colours.CheckedBackground.Color, b.GetPixel(grouped.ButtonBounds.X + 1, 3)))
                Assert.True(Same(Color.Blue, b.GetPixel(grouped.ButtonBounds.X + 10, 12)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TextAlignBottomSharesOneWidthAndStacksTextUnderTheImage()
        Dim toolbar As New TestToolbar()
        toolbar.ImageList = Images(16)
        Dim plain As DotNetToolbarButtonItem = Button(toolbar, "A")
        Dim drop As DotNetToolbarButtonItem = Button(toolbar, "A much longer caption")
        drop.DropDown = True
        Dim textOnly As DotNetToolbarButtonItem = Button(toolbar, "&B", -1)
        Using form As Form = Show(toolbar)
            ' The right-aligned height and width are taken before switching to Bottom, so the
            ' assertions below can compare the two layouts.
            Dim rightHeight As Integer = toolbar.Height
            Dim rightWidth As Integer = plain.ButtonBounds.Width
            toolbar.TextAlign = DotNetToolbarTextAlign.Bottom
            ' Under Bottom alignment every button shares one width. The drop-down button is 11
            ' pixels wider for its arrow part.
            Assert.Equal(drop.ButtonBounds.Width - 11, plain.ButtonBounds.Width)
            Assert.True(plain.ButtonBounds.Width > rightWidth)
            Assert.True(toolbar.Height > rightHeight)

            ' Text with no image is centred in the shared width, its mnemonic marker not drawn.
            Using b As New Bitmap(toolbar.Width, toolbar.Height), g As Graphics = Graphics.FromImage(b)
                toolbar.PaintTo(g)
                Dim r As Rectangle = textOnly.ButtonBounds
                ' No dark pixels in the left third but some in the whole bounds means the caption
                ' was drawn away from the left edge.
                Assert.False(HasDarkPixels(b, New Rectangle(r.X, r.Y, r.Width \ 3, r.Height)))
                Assert.True(HasDarkPixels(b, r))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HoverAndClickRaiseTheirEventsOrTheMenuItem()
        Dim toolbar As TestToolbar = CType(Watched(New TestToolbar()), TestToolbar)
        toolbar.ImageList = Images(16)
        Dim plain As DotNetToolbarButtonItem = Button(toolbar, "Plain")
        Dim invoking As DotNetToolbarButtonItem = Button(toolbar, "Menu")
        Dim disabled As DotNetToolbarButtonItem = Button(toolbar, "Off")
        disabled.Enabled = False
        Dim menuClicks As Integer = 0
        invoking.MenuInvoke = New MenuItem("Menu", Sub(s, e) menuClicks += 1)
        Using form As Form = Show(toolbar)
            Dim p As Point = Centre(plain)
            ' Two moves inside the same button must raise ButtonHover only once.
            toolbar.MoveTo(p.X, p.Y)
            toolbar.MoveTo(p.X + 1, p.Y)
            Assert.Equal(New DotNetToolbarItem() {plain}, Hovered.ToArray())
            toolbar.LeaveToolbar()
            ' Leaving the toolbar raises ButtonHover again with Nothing as the button.
            Assert.Null(Hovered(1))

            toolbar.ClickAt(p.X, p.Y)
            Assert.Equal(New DotNetToolbarItem() {plain}, Clicked.ToArray())

            p = Centre(invoking)
            ' A button with MenuInvoke runs that menu item's Click instead of raising ButtonClick,
            ' so Clicked stays at one entry.
            toolbar.ClickAt(p.X, p.Y)
            Assert.Equal(1, menuClicks)
            Assert.Equal(1, Clicked.Count)

            Hovered.Clear()
            p = Centre(disabled)
            toolbar.ClickAt(p.X, p.Y)
            Assert.Equal(1, Clicked.Count)
            ' A disabled button raises no click. The hover recorded for it carries Nothing rather
            ' than the item.
            Assert.Null(Hovered(0))
        End Using
    End Sub

    <Fact>
    Public Sub PressingTheArrowPartDropsDownAndTheRestClicks()
        Dim toolbar As TestToolbar = CType(Watched(New TestToolbar()), TestToolbar)
        Dim provider As New DotNetMenuProvider()
        toolbar.MenuProvider = provider
        toolbar.ImageList = Images(16)
        Dim drop As DotNetToolbarButtonItem = Button(toolbar, "Open")
        drop.DropDown = True
        Dim seen As DotNetToolbarItemDropDownEventArgs = Nothing
        Dim widthDuring As Integer
        Dim droppedDuring As Boolean
        ' This handler captures the provider width and the dropped-down flag while the event is
        ' running. Both are reset once the drop-down ends, so they can only be checked from inside
        ' it.
        AddHandler toolbar.ButtonDropDown, Sub(s, e)
                                               seen = e
                                               widthDuring = provider.lastItemWidth
                                               droppedDuring = drop.drawDroppedDown
                                           End Sub
        Using form As Form = Show(toolbar)
            Dim r As Rectangle = drop.ButtonBounds
            ' Right - 5 lies inside the 11-pixel arrow part.
            toolbar.ClickAt(r.Right - 5, r.Y + 5)
            Assert.Same(drop, seen.Button)
            ' The drop-down position is the button's bottom-left corner. The provider width is one
            ' more than the button's width.
            Assert.Equal(r.Left, seen.X)
            Assert.Equal(r.Bottom, seen.Y)
            Assert.Equal(r.Width + 1, widthDuring)
            Assert.True(droppedDuring)
            ' After the handler returns, the width is back to 0 and the button no longer draws as
            ' dropped down. No ButtonClick was raised.
            Assert.Equal(0, provider.lastItemWidth)
            Assert.False(drop.drawDroppedDown)
            Assert.Empty(Clicked)

            seen = Nothing
            ' Right - 12 falls just left of the arrow part, so it is an ordinary click and no
            ' drop-down happens.
            toolbar.ClickAt(r.Right - 12, r.Y + 5)
            Assert.Null(seen)
            Assert.Equal(New DotNetToolbarItem() {drop}, Clicked.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Clicks the chevron and returns the captions of the menu it shows. Mono keeps the open menu's
    ''' tracker on the form, where a call posted before the click reads the menu and closes it.
    ''' </summary>
    Private Shared Function ChevronMenu(ByVal toolbar As TestToolbar, ByVal form As Form) As String()
        Dim captions As New List(Of String)
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
        ' BeginInvoke posts the call rather than running it. It only runs once the click below is
        ' pumping messages with the menu open. It hides the menu so that ClickAt can return.
        form.BeginInvoke(New MethodInvoker(Sub()
                                               Dim tracker As Object = GetType(Control).GetProperty("ActiveTracker", flags).GetValue(form, Nothing)
                                               Dim menu As ContextMenu = CType(tracker.GetType().GetField("TopMenu", flags).GetValue(tracker), ContextMenu)
                                               For Each mi As MenuItem In menu.MenuItems
                                                   captions.Add(mi.Text)
                                               Next
                                               GetType(ContextMenu).GetMethod("Hide", flags).Invoke(menu, Nothing)
                                           End Sub))
        ' The chevron sits at the toolbar's right end, so a point 5 pixels in from the right, at
        ' mid height, hits it.
        toolbar.ClickAt(toolbar.Width - 5, toolbar.Height \ 2)
        ' The captions list is filled by the posted call, so it is read only after the click has
        ' returned.
        Return captions.ToArray()
    End Function

    <Fact>
    Public Sub OverflowedItemsMoveToTheChevronMenu()
        Dim toolbar As TestToolbar = CType(Watched(New TestToolbar()), TestToolbar)
        toolbar.ImageList = Images(16)
        Dim items As New List(Of DotNetToolbarButtonItem)
        For i As Integer = 0 To 5
            items.Add(Button(toolbar, "Item " & i))
        Next
        Using form As Form = Show(toolbar)
            ' The item just before the first overflowed one goes too when it reaches into the
            ' chevron's width.
            Dim p As Point = Centre(items(2))
            ' A width of items(2).Right + 2 clears item 2 itself but leaves no room for the
            ' chevron. That overflows items 3 to 5 and item 2 as well, so hovering its old centre
            ' raises nothing.
            form.ClientSize = New Size(items(2).ButtonBounds.Right + 2, 120)
            Application.DoEvents()
            Assert.Equal(Rectangle.Empty, items(3).ButtonBounds)
            Assert.Equal(Rectangle.Empty, items(5).ButtonBounds)
            toolbar.MoveTo(p.X, p.Y)
            Assert.Empty(Hovered)

            ' 30 more pixels leave room for the chevron, so item 2 stays on the bar and can be
            ' hovered again.
            form.ClientSize = New Size(items(2).ButtonBounds.Right + 30, 120)
            Application.DoEvents()
            toolbar.MoveTo(p.X, p.Y)
            Assert.Equal(New DotNetToolbarItem() {items(2)}, Hovered.ToArray())

            ' Choosing an overflowed item in the chevron menu clicks it, or its MenuInvoke.
            Dim choose As MethodInfo = GetType(DotNetToolbar).GetMethod("ChevronMenuItemClick", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' The handler is private, so it is invoked by reflection with a TaggedMenuItem that
            ' carries the toolbar item it stands for.
            choose.Invoke(toolbar, New Object() {New TaggedMenuItem("Item 4", items(4)), EventArgs.Empty})
            Assert.Equal(New DotNetToolbarItem() {items(4)}, Clicked.ToArray())
            Dim menuClicked As Boolean = False
            items(5).MenuInvoke = New MenuItem("Item 5", Sub(s, e) menuClicked = True)
            ' With MenuInvoke set, choosing the item runs that menu item, and the Clicked count
            ' stays at 1.
            choose.Invoke(toolbar, New Object() {New TaggedMenuItem("Item 5", items(5)), EventArgs.Empty})
            Assert.True(menuClicked)
            Assert.Equal(1, Clicked.Count)

            ' The chevron's menu lists the overflowed items that are not hidden.
            items(4).Visible = False
            ' At this width items 3 to 5 are overflowed. Item 4 is hidden, so only two captions
            ' are listed.
            Assert.Equal(New String() {"Item 3", "Item 5"}, ChevronMenu(toolbar, form))
        End Using
    End Sub

    ''' <summary>
    ''' The On* methods of Control are protected, so they are called by reflection to fire the
    ''' hosted control's own events.
    ''' </summary>
    Private Shared Sub Raise(ByVal control As Control, ByVal handler As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, New Object() {e})
    End Sub

    <Fact>
    Public Sub HostedControlsArePlacedAndRaiseTheirEventsThroughTheItem()
        Dim toolbar As New TestToolbar()
        Dim text As New DotNetToolbarTextBoxItem()
        Dim combo As New DotNetToolbarComboBoxItem()
        Dim after As DotNetToolbarButtonItem
        toolbar.Buttons.Add(text)
        toolbar.Buttons.Add(combo)
        after = Button(toolbar, "After")
        combo.Items.AddRange(New Object() {"One", "Two"})
        Dim changed As New List(Of Object)
        AddHandler text.TextChanged, Sub(s, e) changed.Add(s)
        AddHandler combo.SelectedIndexChanged, Sub(s, e) changed.Add(s)
        Using form As Form = Show(toolbar)
            Assert.Same(toolbar, text.ContainedControl.Parent)
            ' A hosted control is parented to the toolbar and set 3 pixels in from its item's
            ' top-left corner.
            Assert.Equal(text.ButtonBounds.Location + New Size(3, 3), text.ContainedControl.Location)

            ' Key and mouse events of the text box come back from the item.
            AddHandler text.KeyDown, Sub(s, e) changed.Add("KeyDown " & e.KeyCode.ToString())
            AddHandler text.KeyPress, Sub(s, e) changed.Add("KeyPress " & e.KeyChar)
            AddHandler text.KeyUp, Sub(s, e) changed.Add("KeyUp " & e.KeyCode.ToString())
            AddHandler text.MouseDown, Sub(s, e) changed.Add("MouseDown")
            AddHandler text.Click, Sub(s, e) changed.Add("Click")
            Raise(text.ContainedControl, "OnKeyDown", New KeyEventArgs(Keys.K))
            Raise(text.ContainedControl, "OnKeyPress", New KeyPressEventArgs("k"c))
            Raise(text.ContainedControl, "OnKeyUp", New KeyEventArgs(Keys.K))
            Raise(text.ContainedControl, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
            Raise(text.ContainedControl, "OnClick", EventArgs.Empty)
            ' Each event forwarded from the text box arrives at the item's handlers, in the order
            ' it was raised.
            Assert.Equal(New Object() {"KeyDown K", "KeyPress k", "KeyUp K", "MouseDown", "Click"}, changed.ToArray())
            changed.Clear()

            text.Text = "typed"
            CType(combo.ContainedControl, ComboBox).SelectedIndex = 1
            ' The sender of TextChanged and SelectedIndexChanged is the contained control, not the
            ' item.
            Assert.Equal(New Object() {text.ContainedControl, combo.ContainedControl}, changed.ToArray())
            Assert.Equal("Two", combo.Text)
            ' While hosted, the combo box uses the toolbar's colour manager.
            Assert.Same(toolbar.Colours, CType(combo.ContainedControl, FlatComboBox).colours)

            Dim x As Integer = after.ButtonBounds.X
            combo.ControlWidth = combo.ControlWidth + 40
            ' Widening the hosted control moves the following item right by the same 40 pixels.
            Assert.Equal(x + 40, after.ButtonBounds.X)
            combo.Enabled = False
            Assert.False(combo.ContainedControl.Enabled)
            text.Visible = False
            Assert.False(text.ContainedControl.Visible)
            ' Hiding the item hides its control, and its bounds collapse to Rectangle.Empty as an
            ' overflowed item's do.
            Assert.Equal(Rectangle.Empty, text.ButtonBounds)
        End Using
    End Sub

    <Fact>
    Public Sub InsertAndRemoveKeepControlsColoursAndToolTipsInStep()
        Dim toolbar As New TestToolbar()
        Dim first As DotNetToolbarButtonItem = Button(toolbar, "First")
        first.ToolTipText = "First tip"
        Using form As Form = Show(toolbar)
            Dim combo As New DotNetToolbarComboBoxItem()
            ' The combo box's own colour manager is captured before it is added, so the test can
            ' check it is restored after removal.
            Dim own As DotNetColourManager = CType(combo.ContainedControl, FlatComboBox).colours
            combo.ToolTipText = "Combo tip"
            Dim inserted As New DotNetToolbarButtonItem()
            inserted.ToolTipText = "Inserted tip"
            ' The combo box is added and the button inserted after the form is shown, so layout,
            ' hosted controls and tooltips must all follow changes made to a live toolbar.
            toolbar.Buttons.Add(combo)
            toolbar.Buttons.Insert(0, inserted)
            Assert.True(inserted.ButtonBounds.X < first.ButtonBounds.X)
            ' Tooltips are looked up by ToolTipID. Inserting at index 0 must not swap the texts of
            ' the shifted items.
            Assert.Equal("Inserted tip", ToolTipAnswer(toolbar, inserted.ToolTipID))
            Assert.Equal("First tip", ToolTipAnswer(toolbar, first.ToolTipID))
            Assert.True(toolbar.Controls.Contains(combo.ContainedControl))

            toolbar.Buttons.Remove(combo)
            Assert.False(toolbar.Controls.Contains(combo.ContainedControl))
            ' Removal takes the control off the toolbar and hands back the combo box's own colour
            ' manager.
            Assert.Same(own, CType(combo.ContainedControl, FlatComboBox).colours)
            toolbar.Buttons.Remove(inserted)
            ' A removed item's id gets no text, so the zeroed buffer reads back as "".
            Assert.Equal("", ToolTipAnswer(toolbar, inserted.ToolTipID))
        End Using
    End Sub

    <Fact>
    Public Sub ToolTipNotificationIsAnsweredWithTheItemsText()
        Dim toolbar As New TestToolbar()
        Dim item As DotNetToolbarButtonItem = Button(toolbar, "Save")
        item.ToolTipText = "Save the document"
        Dim label As New DotNetToolbarLabelItem()
        label.ToolTipText = "Not a button"
        toolbar.Buttons.Add(label)
        Using form As Form = Show(toolbar)
            Assert.Equal("Save the document", ToolTipAnswer(toolbar, item.ToolTipID))
            Assert.NotEqual(item.ToolTipID, label.ToolTipID)
            ' A label has its own id, but its ToolTipText is not given to the tooltip.
            Assert.Equal("", ToolTipAnswer(toolbar, label.ToolTipID))
        End Using
    End Sub

    <Fact>
    Public Sub LabelAndIconItemsDrawTheirTextAndIcon()
        Dim toolbar As New TestToolbar()
        Dim label As New DotNetToolbarLabelItem()
        label.Text = "Find"
        Dim iconItem As New DotNetToolbarIconButtonItem()
        Dim square As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(square)
            g.Clear(Color.Lime)
        End Using
        iconItem.Icon = Icon.FromHandle(square.GetHicon())
        ' IdealSize sets the icon area, so the item's width is 24 plus 6 pixels of border.
        iconItem.IdealSize = New Size(24, 24)
        toolbar.Buttons.Add(label)
        toolbar.Buttons.Add(iconItem)
        Using form As Form = Show(toolbar)
            Assert.Equal(34, toolbar.Height)
            Assert.Equal(24 + 6, iconItem.ButtonBounds.Width)

            ' The test builds its own draw arguments and calls Paint directly, onto a white
            ' bitmap. This isolates the item's drawing from the toolbar's.
            Dim e As New DotNetToolbarItemDrawEventArgs()
            Using b As New Bitmap(toolbar.Width, toolbar.Height), g As Graphics = Graphics.FromImage(b)
                g.Clear(Color.White)
                e.Graphics = g
                ' The label's inner area is its bounds inset by 3 on the top and sides, with the
                ' height reduced by 5.
                e.InnerBounds = New Rectangle(label.ButtonBounds.X + 3, label.ButtonBounds.Y + 3, label.ButtonBounds.Width - 6, label.ButtonBounds.Height - 5)
                label.Paint(toolbar, e)
                Dim inked As Boolean = False
                For x As Integer = e.InnerBounds.Left To e.InnerBounds.Right - 1
                    For y As Integer = e.InnerBounds.Top To e.InnerBounds.Bottom - 1
                        ' Any pixel with brightness under 0.5 inside the inner area counts as
                        ' drawn text.
                        If b.GetPixel(x, y).GetBrightness() < 0.5 Then inked = True
                    Next
                Next
                Assert.True(inked)

                Dim inner As New Rectangle(iconItem.ButtonBounds.X + 3, iconItem.ButtonBounds.Y + 3, 24, 24)
                e.InnerBounds = inner
                e.OuterBounds = iconItem.ButtonBounds
                iconItem.Paint(toolbar, e)
                Assert.True(Same(Color.Lime, b.GetPixel(inner.X + 8, inner.Y + 8)))

                ' Hot: raised one pixel up and left over a shadow; pushed: back in place.
                e.Selected = True
                iconItem.Paint(toolbar, e)
                ' When hot, the icon is drawn one pixel up and to the left, so the lime colour
                ' reaches inner - 1.
                Assert.True(Same(Color.Lime, b.GetPixel(inner.X - 1, inner.Y - 1)))
                e.Pushed = True
                iconItem.Paint(toolbar, e)
                ' Once pushed, that corner shows PushedBackground and the icon is back at its
                ' inner position.
                Assert.True(Same(toolbar.Colours.PushedBackground.Color, b.GetPixel(inner.X - 1, inner.Y - 1)))
                Assert.True(Same(Color.Lime, b.GetPixel(inner.X, inner.Y)))

                e.Selected = False
                e.Pushed = False
                iconItem.Enabled = False
                iconItem.Paint(toolbar, e)
                ' A disabled icon item is drawn without the icon's own colour at its centre.
                Assert.False(Same(Color.Lime, b.GetPixel(inner.X + 8, inner.Y + 8)))
            End Using
        End Using
    End Sub

End Class
