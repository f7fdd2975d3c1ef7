Imports System.Reflection

''' <summary>
''' A menu window hook whose protected WndProc a test can reach, standing in for the popup menu
''' window that Windows would send it messages from.
''' </summary>
Friend Class TestMenuWindowHook
    Inherits MenuWindowHook

    ''' <summary>
    ''' topItemWidth is the width of the menu-bar item the popup opens from. The frame test below
    ''' passes 40.
    ''' </summary>
    Public Sub New(ByVal colours As DotNetColourManager, ByVal topItemWidth As Integer)
        MyBase.New(colours, topItemWidth)
    End Sub

    Public Sub Send(ByRef m As Message)
        WndProc(m)
    End Sub
End Class

Public Class MenuTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own provider and menu.
    ''' </summary>
    Private Provider As New DotNetMenuProvider()
    Private Menu As New ContextMenu()

    ''' <summary>
    ''' Adds the caption to the shared context menu and gives it an image index and DrawSpecial. The
    ''' first test shows that DrawSpecial turns on OwnerDraw.
    ''' </summary>
    Private Function Item(ByVal text As String, ByVal imageIndex As Integer) As MenuItem
        Dim mi As MenuItem = Menu.MenuItems.Add(text)
        Provider.SetImageIndex(mi, imageIndex)
        Provider.SetDrawSpecial(mi, True)
        Return mi
    End Function

    ''' <summary>
    ''' Calls the provider's measure handler directly with a throwaway 10x10 graphics. The result is
    ''' whatever the handler writes into ItemWidth and ItemHeight.
    ''' </summary>
    Private Function Measure(ByVal mi As MenuItem) As Size
        Using b As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(b)
            Dim e As New MeasureItemEventArgs(g, mi.Index)
            Provider.menuMeasure(mi, e)
            Return New Size(e.ItemWidth, e.ItemHeight)
        End Using
    End Function

    ''' <summary>
    ''' The black background means any pixel the provider leaves unpainted reads as black. The
    ''' 23-pixel height equals the measured height with 16-pixel images.
    ''' </summary>
    Private Function Draw(ByVal mi As MenuItem, ByVal state As DrawItemState) As Bitmap
        Dim b As New Bitmap(150, 23)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.Black)
            Provider.menuDraw(mi, New DrawItemEventArgs(g, SystemInformation.MenuFont, New Rectangle(0, 0, 150, 23), mi.Index, state))
        End Using
        Return b
    End Function

    <Fact>
    Public Sub ProviderExtendsMenuItemsAndOwnerDrawsThem()
        Dim extender As IExtenderProvider = Provider
        Assert.True(extender.CanExtend(New MenuItem()))
        Assert.False(extender.CanExtend(New Button()))

        Provider.ImageList = Images(16)
        Dim open As MenuItem = Item("Open", 0)
        Assert.True(open.OwnerDraw)
        Dim plainSize As Size = Measure(open)
        ' The measured height is the image size plus 7. With 16-pixel images that gives 23, and
        ' the 32-pixel images in a later test give 39.
        Assert.Equal(23, plainSize.Height)
        open.Shortcut = Shortcut.CtrlO
        Assert.True(Measure(open).Width > plainSize.Width)
        ' A default item draws its caption and its shortcut in bold, and is measured for both.
        open.DefaultItem = True
        Using b As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(b), bold As New Font(SystemInformation.MenuFont, FontStyle.Bold)
            ' The minimum expected width is 23, plus the bold caption, plus 8, plus the bold
            ' shortcut with its three leading spaces. It is floored so that rounding in the
            ' measured width cannot fail the check.
            Dim need As Single = 23 + g.MeasureString("Open", bold).Width + 8 + g.MeasureString("   Ctrl+O", bold).Width
            Assert.True(Measure(open).Width >= Math.Floor(need))
        End Using
        open.DefaultItem = False

        ' Checks three areas: the margin at (1,1), the red image at (10,10) and the text
        ' background at (100,1).
        Using b As Bitmap = Draw(open, DrawItemState.None)
            Assert.True(Same(Provider.Colours.MenuMargin.Color, b.GetPixel(1, 1)))
            Assert.True(Same(Color.Red, b.GetPixel(10, 10)))
            Assert.True(Same(Provider.Colours.MenuBackground.Color, b.GetPixel(100, 1)))
        End Using
    End Sub

    <Fact>
    Public Sub MenuItemsDrawTheirStates()
        Provider.ImageList = Images(16)
        Dim open As MenuItem = Item("Open", 0)
        Dim check As MenuItem = Item("Check", -1)
        Dim separator As MenuItem = Item("-", -1)

        ' When selected, the hot border occupies row 1 and the hot fill row 2, while the red image
        ' is still drawn at (2,3).
        Using b As Bitmap = Draw(open, DrawItemState.Selected)
            Assert.True(Same(Provider.Colours.HotBackground.Color, b.GetPixel(100, 2)))
            Assert.True(Same(Provider.Colours.HotBorder.Color, b.GetPixel(100, 1)))
            Assert.True(Same(Color.Red, b.GetPixel(2, 3)))
        End Using
        Using b As Bitmap = Draw(open, DrawItemState.Disabled)
            Assert.False(Same(Color.Red, b.GetPixel(10, 10)))
        End Using
        ' A checked item without an image gets a checked-background box outlined by the hot
        ' border. Its check mark shows as dark pixels in the 16x16 area starting at (5,4).
        Using b As Bitmap = Draw(check, DrawItemState.Checked)
            Assert.True(Same(Provider.Colours.CheckedBackground.Color, b.GetPixel(2, 3)))
            Assert.True(Same(Provider.Colours.HotBorder.Color, b.GetPixel(1, 2)))
            Assert.True(HasDarkPixels(b, New Rectangle(5, 4, 16, 16)))
        End Using
        ' A radio mark must also leave dark pixels in that same area.
        check.RadioCheck = True
        Using b As Bitmap = Draw(check, DrawItemState.Checked)
            Assert.True(HasDarkPixels(b, New Rectangle(5, 4, 16, 16)))
        End Using

        ' A separator is measured at 4x4. Its line lies on row 2, with the menu background on row
        ' 1 above it.
        Assert.Equal(New Size(4, 4), Measure(separator))
        Using b As Bitmap = Draw(separator, DrawItemState.None)
            Assert.True(Same(Provider.Colours.Separator.Color, b.GetPixel(60, 2)))
            Assert.True(Same(Provider.Colours.MenuBackground.Color, b.GetPixel(60, 1)))
        End Using

        ' A caption wider than its item stays on the one line it was measured on.
        Using b As Bitmap = Draw(Item("Open the recent file list", -1), DrawItemState.None)
            ' The top five rows stay free of text, so the long caption was not wrapped onto a
            ' second line.
            Assert.False(HasDarkPixels(b, New Rectangle(0, 0, 150, 5)))
        End Using

        ' Right-to-left mirrors the margin, so it now lies at the right edge (148,1) and the
        ' background at the left (1,1).
        Menu.RightToLeft = RightToLeft.Yes
        Using b As Bitmap = Draw(open, DrawItemState.None)
            Assert.True(Same(Provider.Colours.MenuMargin.Color, b.GetPixel(148, 1)))
            Assert.True(Same(Provider.Colours.MenuBackground.Color, b.GetPixel(1, 1)))
        End Using
    End Sub

    <Fact>
    Public Sub OpenBarItemsGetATabAndHoveredOnesAFrame()
        ' An item on a menu bar, not in a popup, takes the tab-drawing path once it is open.
        Dim bar As New MainMenu()
        Dim file As MenuItem = bar.MenuItems.Add("File")
        Provider.SetDrawSpecial(file, True)

        ' An open bar item fills with the margin colour and is framed in dark on the left, top and
        ' right. The bottom row stays margin-coloured, so it joins the popup below.
        Using b As Bitmap = Draw(file, DrawItemState.Selected)
            Assert.True(Same(Provider.Colours.MenuMargin.Color, b.GetPixel(10, 10)))
            Assert.True(Same(SystemColors.ControlDarkDark, b.GetPixel(0, 10)))
            Assert.True(Same(SystemColors.ControlDarkDark, b.GetPixel(60, 1)))
            Assert.True(Same(SystemColors.ControlDarkDark, b.GetPixel(149, 10)))
            Assert.True(Same(Provider.Colours.MenuMargin.Color, b.GetPixel(60, 22)))
        End Using
        ' The open item's width, the full 150 of the drawing bounds, is recorded.
        Assert.Equal(150, Provider.lastItemWidth)

        ' Drawing it hot instead paints the hot fill and border and resets the recorded width to
        ' 0.
        Using b As Bitmap = Draw(file, DrawItemState.HotLight)
            Assert.True(Same(Provider.Colours.HotBackground.Color, b.GetPixel(10, 10)))
            Assert.True(Same(Provider.Colours.HotBorder.Color, b.GetPixel(60, 1)))
        End Using
        Assert.Equal(0, Provider.lastItemWidth)
    End Sub

    <Fact>
    Public Sub ImageIndexesAreKeptPerItemAndDroppedWithDrawSpecial()
        ' Indexes are stored per item. An item that was never given one reports -1.
        Dim open As MenuItem = Item("Open", 2)
        Dim other As MenuItem = Item("Other", -1)
        Assert.Equal(2, Provider.GetImageIndex(open))
        Provider.SetImageIndex(open, 1)
        Assert.Equal(1, Provider.GetImageIndex(open))
        Assert.Equal(-1, Provider.GetImageIndex(other))
        Assert.Equal(-1, Provider.GetImageIndex(New MenuItem()))

        ' Turning DrawSpecial off clears OwnerDraw and also forgets the item's image index.
        Provider.SetDrawSpecial(open, False)
        Assert.False(open.OwnerDraw)
        Assert.Equal(-1, Provider.GetImageIndex(open))

        Provider.ImageList = Images(32)
        Assert.Equal(39, Measure(other).Height)
    End Sub

    <Fact>
    Public Sub OwnerFormHooksItsThreadAndTheHookPaintsThePopupFrame()
        ' hookHandle is private, so reflection is the only way to confirm the hook is installed
        ' and removed.
        Dim hookHandle As FieldInfo = GetType(DotNetMenuProvider).GetField("hookHandle", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using form As New Form()
            Provider.OwnerForm = form
            Assert.NotEqual(IntPtr.Zero, CType(hookHandle.GetValue(Provider), IntPtr))
            Provider.OwnerForm = Nothing
            Assert.Equal(IntPtr.Zero, CType(hookHandle.GetValue(Provider), IntPtr))
        End Using

        ' The hook is given a top item width of 40. The message sent carries the bitmap's device
        ' context in WParam.
        Dim hook As New TestMenuWindowHook(Provider.Colours, 40)
        Using b As New Bitmap(120, 80), g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.Black)
            Dim hdc As IntPtr = g.GetHdc()
            hook.Send(Message.Create(IntPtr.Zero, &H317, hdc, IntPtr.Zero))
            g.ReleaseHdc(hdc)
            ' The dark frame runs along the top only past the first 40 pixels, as at (80,0), and
            ' down the right edge. The top-left stretch (20,0) stays in the menu background, inner
            ' pixels are the background, and the left side holds the margin colour.
            Assert.True(Same(SystemColors.ControlDarkDark, b.GetPixel(80, 0)))
            Assert.True(Same(SystemColors.ControlDarkDark, b.GetPixel(119, 40)))
            Assert.True(Same(Provider.Colours.MenuBackground.Color, b.GetPixel(20, 0)))
            Assert.True(Same(Provider.Colours.MenuBackground.Color, b.GetPixel(117, 40)))
            Assert.True(Same(Provider.Colours.MenuMargin.Color, b.GetPixel(2, 40)))
        End Using
    End Sub

End Class
