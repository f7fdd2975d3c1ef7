''' <summary>
''' The library's start: one form with a menu provider, a toolbar and a flat combo box. Each event
''' handled here prints one line to standard output.
''' </summary>
Public Class ExampleForm
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its ButtonClick, ButtonHover and
    ''' ButtonDropDown events. The same MenuProvider instance is later handed to the toolbar as well
    ''' as being used for every menu item.
    ''' </summary>
    Private WithEvents Toolbar As New DotNetToolbar()
    Private MenuProvider As New DotNetMenuProvider()
    ''' <summary>
    ''' One image list serves both the menu provider and the toolbar. The constructor fills it with
    ''' five circles in a fixed order, so the indexes 0 to 4 used below always point at the same
    ''' pictures.
    ''' </summary>
    Private Images As New ImageList()
    Private MainMenu As New MainMenu()
    Private EditMenu As New ContextMenu()
    ''' <summary>
    ''' Has no owner until the drop-down handler shows it at the point that the ButtonDropDown event
    ''' reports.
    ''' </summary>
    Private DropDownMenu As New ContextMenu()
    Private WithEvents TextBoxItem As New DotNetToolbarTextBoxItem()
    Private WithEvents ComboBoxItem As New DotNetToolbarComboBoxItem()
    Private WithEvents Combo As New FlatComboBox()

    Public Shared Sub Main()
        Application.Run(New ExampleForm())
    End Sub

    Public Sub New()
        Text = "DotNetWidgets example"
        ClientSize = New Size(560, 220)

        ' Each colour becomes a 16x16 bitmap with a 14x14 circle inset by one pixel. The array
        ' order sets the image indexes: RoyalBlue is 0 and MediumPurple is 4.
        For Each c As Color In New Color() {Color.RoyalBlue, Color.SeaGreen, Color.Firebrick, Color.DarkOrange, Color.MediumPurple}
            Dim b As New Bitmap(16, 16)
            Dim g As Graphics = Graphics.FromImage(b)
            g.FillEllipse(New SolidBrush(c), 1, 1, 14, 14)
            g.Dispose()
            Images.Images.Add(b)
        Next
        ' The provider gets its image list before any item is given an index.
        MenuProvider.ImageList = Images

        ' The menus: popup items are drawn by the provider.
        Dim fileMenu As MenuItem = MainMenu.MenuItems.Add("&File")
        Dim viewMenu As MenuItem = MainMenu.MenuItems.Add("&View")
        ' AddMenuItem returns the new item so that a single property can be set on the same line.
        ' An index of -1 means the item has no image, as the separator and Exit use.
        Dim openItem As MenuItem = AddMenuItem(fileMenu, "&Open", 0)
        openItem.Shortcut = Shortcut.CtrlO
        openItem.DefaultItem = True
        AddMenuItem(fileMenu, "&Save", 1).Shortcut = Shortcut.CtrlS
        ' A caption of "-" makes the item a separator.
        AddMenuItem(fileMenu, "-", -1)
        AddMenuItem(fileMenu, "&Print", 2).Enabled = False
        AddMenuItem(fileMenu, "E&xit", -1)
        AddMenuItem(viewMenu, "&Toolbar", -1).Checked = True
        ' Large and Small both use RadioCheck, so they draw radio marks rather than ticks. Only
        ' Large starts out checked.
        Dim largeItem As MenuItem = AddMenuItem(viewMenu, "&Large", -1)
        largeItem.RadioCheck = True
        largeItem.Checked = True
        AddMenuItem(viewMenu, "&Small", -1).RadioCheck = True
        ' Assigning Menu makes MainMenu the form's menu bar.
        Menu = MainMenu

        AddMenuItem(EditMenu.MenuItems, "Cu&t", 2)
        AddMenuItem(EditMenu.MenuItems, "&Copy", 3).Shortcut = Shortcut.CtrlC
        AddMenuItem(EditMenu.MenuItems, "-", -1)
        AddMenuItem(EditMenu.MenuItems, "&Paste", 4).Enabled = False
        ' EditMenu becomes the form's right-click menu.
        ContextMenu = EditMenu

        AddMenuItem(DropDownMenu.MenuItems, "&Recent file", 0)
        AddMenuItem(DropDownMenu.MenuItems, "&Other file", -1).Checked = True

        ' The toolbar: more items than fit at the starting width, so the last ones overflow.
        Toolbar.ImageList = Images
        Toolbar.MenuProvider = MenuProvider
        Toolbar.NegotiateToolTips = True
        ' AddButton appends the item and returns it, so a single property can be chained onto the
        ' call.
        AddButton("New", 0, "Create a document")
        ' Because Open is a drop-down button, the ButtonDropDown handler runs and shows
        ' DropDownMenu.
        AddButton("Open", 1, "Open a document").DropDown = True
        ' fileMenu.MenuItems(1) is the Save menu item, because Open was added first at index 0.
        AddButton("Save", 2, "Save the document").MenuInvoke = fileMenu.MenuItems(1)
        Dim boldButton As DotNetToolbarButtonItem = AddButton("Bold", 3, "Bold text")
        boldButton.Pushed = True
        boldButton.BeginGroup = True
        AddButton("Print", 4, "Print the document").Enabled = False

        ' The label begins a new group and is followed by the text box and combo box items, each
        ' 80 pixels wide.
        Dim label As New DotNetToolbarLabelItem()
        label.Text = "&Find:"
        label.BeginGroup = True
        Toolbar.Buttons.Add(label)
        TextBoxItem.ControlWidth = 80
        Toolbar.Buttons.Add(TextBoxItem)
        ComboBoxItem.ControlWidth = 80
        ComboBoxItem.Items.AddRange(New Object() {"Normal", "Heading 1", "Heading 2"})
        Toolbar.Buttons.Add(ComboBoxItem)

        ' The icon button has no text. Its picture is drawn on a 16x16 bitmap and turned into an
        ' Icon through GetHicon.
        Dim iconButton As New DotNetToolbarIconButtonItem()
        Dim iconImage As New Bitmap(16, 16)
        Dim iconGraphics As Graphics = Graphics.FromImage(iconImage)
        iconGraphics.FillRectangle(Brushes.SteelBlue, 2, 2, 12, 12)
        iconGraphics.DrawString("i", New Font("Tahoma", 8, FontStyle.Bold), Brushes.White, 4, 1)
        iconGraphics.Dispose()
        iconButton.Icon = Icon.FromHandle(iconImage.GetHicon())
        iconButton.ToolTipText = "About"
        Toolbar.Buttons.Add(iconButton)
        AddButton("Undo", 0, "Undo").BeginGroup = True
        ' This button has empty text, so Describe falls back to its tooltip and reports "Redo".
        AddButton("", 1, "Redo")
        AddButton("Help", 4, "Show help")

        ' InitialText is the grey hint the flat combo shows while it is empty and unfocused, as
        ' FlatComboBoxTests checks.
        Combo.InitialText = "Choose a font"
        Combo.Items.AddRange(New Object() {"Tahoma", "Verdana", "Courier New"})
        Combo.Location = New Point(12, 60)
        Combo.Width = 180

        Controls.Add(Combo)
        Controls.Add(Toolbar)
        ' Assigned last, after the controls are added. As MenuTests shows, assigning OwnerForm
        ' makes the provider hold a hook handle, and assigning Nothing clears it.
        MenuProvider.OwnerForm = Me
    End Sub

    Private Function AddButton(ByVal text As String, ByVal imageIndex As Integer, ByVal toolTip As String) As DotNetToolbarButtonItem
        Dim button As New DotNetToolbarButtonItem()
        button.Text = text
        button.ImageIndex = imageIndex
        button.ToolTipText = toolTip
        Toolbar.Buttons.Add(button)
        Return button
    End Function

    ''' <summary>
    ''' Forwards to the collection overload, so both top-level menus and context menus go through
    ''' the same setup.
    ''' </summary>
    Private Function AddMenuItem(ByVal parent As MenuItem, ByVal text As String, ByVal imageIndex As Integer) As MenuItem
        Return AddMenuItem(parent.MenuItems, text, imageIndex)
    End Function

    ''' <summary>
    ''' Every item gets MenuItemClick as its click handler, its image index and DrawSpecial set to
    ''' True. MenuTests shows that DrawSpecial turns on OwnerDraw, which lets the provider measure
    ''' and paint the item.
    ''' </summary>
    Private Function AddMenuItem(ByVal items As Menu.MenuItemCollection, ByVal text As String, ByVal imageIndex As Integer) As MenuItem
        Dim item As MenuItem = items.Add(text, AddressOf MenuItemClick)
        MenuProvider.SetImageIndex(item, imageIndex)
        MenuProvider.SetDrawSpecial(item, True)
        Return item
    End Function

    ''' <summary>
    ''' This handler is only ever attached to MenuItems by AddMenuItem, so the cast holds.
    ''' </summary>
    Private Sub MenuItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Console.WriteLine("Menu click: " & CType(sender, MenuItem).Text)
    End Sub

    ''' <summary>
    ''' Falls back step by step. Nothing gives "(none)". Otherwise a button item with non-empty text
    ''' gives that text, then a non-empty tooltip, and finally the type name. For example, the Redo
    ''' button has text "" and tooltip "Redo", so it returns "Redo".
    ''' </summary>
    Private Shared Function Describe(ByVal item As DotNetToolbarItem) As String
        If item Is Nothing Then Return "(none)"
        If TypeOf item Is DotNetToolbarButtonItem Then
            Dim text As String = CType(item, DotNetToolbarButtonItem).Text
            If text.Length <> 0 Then Return text
        End If
        If item.ToolTipText.Length <> 0 Then Return item.ToolTipText
        Return item.GetType().Name
    End Function

    Private Sub Toolbar_ButtonClick(ByVal sender As Object, ByVal e As DotNetToolbarItemClickEventArgs) Handles Toolbar.ButtonClick
        Console.WriteLine("ButtonClick: " & Describe(e.Button))
    End Sub

    Private Sub Toolbar_ButtonHover(ByVal sender As Object, ByVal e As DotNetToolbarItemHoverEventArgs) Handles Toolbar.ButtonHover
        Console.WriteLine("ButtonHover: " & Describe(e.Button))
    End Sub

    ''' <summary>
    ''' The coordinates are passed to ContextMenu.Show together with the toolbar, which treats them
    ''' as relative to the toolbar's client area.
    ''' </summary>
    Private Sub Toolbar_ButtonDropDown(ByVal sender As Object, ByVal e As DotNetToolbarItemDropDownEventArgs) Handles Toolbar.ButtonDropDown
        Console.WriteLine("ButtonDropDown: " & Describe(e.Button) & " at " & e.X & "," & e.Y)
        DropDownMenu.Show(Toolbar, New Point(e.X, e.Y))
    End Sub

    Private Sub TextBoxItem_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxItem.TextChanged
        Console.WriteLine("TextChanged: " & TextBoxItem.Text)
    End Sub

    ''' <summary>
    ''' Casts the sender to ComboBox, so the text printed is the text of whatever ComboBox raised
    ''' the event. The cast throws if the sender is anything else.
    ''' </summary>
    Private Sub ComboBoxItem_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBoxItem.SelectedIndexChanged
        Console.WriteLine("SelectedIndexChanged: " & CType(sender, ComboBox).Text)
    End Sub

    Private Sub Combo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Combo.SelectedIndexChanged
        Console.WriteLine("FlatComboBox SelectedIndexChanged: " & Combo.Text)
    End Sub

End Class
