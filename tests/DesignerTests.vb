Imports System.ComponentModel.Design.Serialization
Imports System.Drawing.Design

''' <summary>
''' The property grid's context for one property of one object.
''' </summary>
Friend Class GridContext
    Implements ITypeDescriptorContext

    ''' <summary>
    ''' The instance and the container are fixed at construction. The instance may be a single
    ''' object or, for a multi-selection, an Object array, as the editor test passes.
    ''' </summary>
    Private ReadOnly _instance As Object
    Private ReadOnly _container As IContainer

    Public Sub New(ByVal instance As Object, ByVal container As IContainer)
        _instance = instance
        _container = container
    End Sub

    Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Get
            Return _container
        End Get
    End Property

    Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' No descriptor is supplied, so any editor given this context must work without one.
    ''' </summary>
    Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Get
            Return Nothing
        End Get
    End Property

    Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
    End Sub

    ''' <summary>
    ''' Always allows the change, so nothing an editor does through this context is vetoed.
    ''' </summary>
    Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
        Return True
    End Function

    ''' <summary>
    ''' Offers no services. An editor needing any service finds Nothing and must manage without it.
    ''' </summary>
    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        Return Nothing
    End Function
End Class

''' <summary>
''' xUnit builds a new instance for each test and disposes it afterwards, so every test starts from
''' its own empty design surface.
''' </summary>
Public Class DesignerTests
    Implements IDisposable

    Private Surface As New DesignSurface()
    Private Host As IDesignerHost
    Private Selection As ISelectionService

    Public Sub New()
        ' BeginLoad with the Form type makes a Form the root component. The host and selection
        ' services are only fetched after loading.
        Surface.BeginLoad(GetType(Form))
        Host = CType(Surface.GetService(GetType(IDesignerHost)), IDesignerHost)
        Selection = CType(Surface.GetService(GetType(ISelectionService)), ISelectionService)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Surface.Dispose()
    End Sub

    ''' <summary>
    ''' Creating the toolbar through the host sites it in the container, which is what gives it a
    ''' designer with verbs. Reading Handle forces the window to be created, and the assertion
    ''' confirms that it was.
    ''' </summary>
    Private Function NewToolbar() As TestToolbar
        Dim toolbar As TestToolbar = CType(Host.CreateComponent(GetType(TestToolbar)), TestToolbar)
        CType(Host.RootComponent, Form).Controls.Add(toolbar)
        Assert.NotEqual(IntPtr.Zero, toolbar.Handle)
        Return toolbar
    End Function

    Private Shared Function Texts(ByVal verbs As DesignerVerbCollection) As String()
        Dim list As New List(Of String)
        For Each v As DesignerVerb In verbs
            list.Add(v.Text)
        Next
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Invokes every verb whose text matches exactly. A text that matches nothing does nothing, so
    ''' a misspelt verb shows up only as a later failed assertion.
    ''' </summary>
    Private Shared Sub Invoke(ByVal verbs As DesignerVerbCollection, ByVal text As String)
        For Each v As DesignerVerb In verbs
            If v.Text = text Then v.Invoke()
        Next
    End Sub

    <Fact>
    Public Sub ToolbarDesignerAddsSelectsAndRemovesItems()
        Dim toolbar As TestToolbar = NewToolbar()
        Dim verbs As DesignerVerbCollection = Host.GetDesigner(toolbar).Verbs
        ' Assert.Equal compares the arrays in order, so the verb order is part of what is checked.
        Assert.Equal(New String() {"Add &ButtonItem", "Add &TextBoxItem", "Add &ComboBoxItem", "Add &LabelItem", "Add &IconButtonItem", "&Remove All Buttons"}, Texts(verbs))

        ' Add verbs append, so the combo box lands at index 0 and the label at index 1.
        Invoke(verbs, "Add &ComboBoxItem")
        Invoke(verbs, "Add &LabelItem")
        Assert.IsType(Of DotNetToolbarComboBoxItem)(toolbar.Buttons(0))
        Assert.IsType(Of DotNetToolbarLabelItem)(toolbar.Buttons(1))

        ' The Add Button link sits just past the last item.
        Dim label As DotNetToolbarItem = toolbar.Buttons(1)
        ' Pressing 10 pixels past the label's right edge, halfway down the toolbar, hits the Add
        ' Button link. The new ButtonItem becomes index 2 and is sited in the host's container.
        toolbar.Press(label.ButtonBounds.Right + 10, toolbar.Height \ 2)
        Assert.IsType(Of DotNetToolbarButtonItem)(toolbar.Buttons(2))
        Assert.Same(Host.Container, toolbar.Buttons(2).Site.Container)

        ' Mono's own selection UI then throws, as it takes every selected component for a
        ' control; the selection is made before that.
        Dim p As Point = Centre(label)
        ' Record.Exception swallows the exception thrown by the selection UI, so the test can
        ' still check that the label was selected.
        Record.Exception(Sub() toolbar.Press(p.X, p.Y))
        Assert.Same(label, Selection.PrimarySelection)

        Invoke(verbs, "&Remove All Buttons")
        Assert.Equal(0, toolbar.Buttons.Count)
        ' Only the root form and the toolbar remain, so the removed items have also left the
        ' container.
        Assert.Equal(2, Host.Container.Components.Count)

        Invoke(verbs, "Add &ButtonItem")
        Dim item As DotNetToolbarItem = toolbar.Buttons(0)
        ' Destroying the toolbar unsites its item as well. That leaves the root form as the single
        ' component.
        Host.DestroyComponent(toolbar)
        Assert.Null(item.Site)
        Assert.Equal(1, Host.Container.Components.Count)
    End Sub

    <Fact>
    Public Sub ItemDesignerInsertsBeforeRemovesAndShadowsVisible()
        Dim toolbar As TestToolbar = NewToolbar()
        Invoke(Host.GetDesigner(toolbar).Verbs, "Add &ButtonItem")
        Dim item As DotNetToolbarItem = toolbar.Buttons(0)
        Dim verbs As DesignerVerbCollection = Host.GetDesigner(item).Verbs
        Assert.Equal(New String() {"Insert &ButtonItem", "Insert &TextBoxItem", "Insert &ComboBoxItem", "Insert &LabelItem", "Insert &IconButtonItem", "&Remove Item"}, Texts(verbs))

        ' Insert places the new item before the selected one. The text box takes index 0 and the
        ' original item moves to 1.
        Invoke(verbs, "Insert &TextBoxItem")
        Assert.IsType(Of DotNetToolbarTextBoxItem)(toolbar.Buttons(0))
        Assert.Same(item, toolbar.Buttons(1))

        ' Visible read through the descriptor reflects the designer's value, not the item's own.
        ' The item stays visible and keeps non-empty bounds, so hiding it at design time does not
        ' change the layout.
        Dim visible As PropertyDescriptor = TypeDescriptor.GetProperties(item)("Visible")
        visible.SetValue(item, False)
        Assert.False(CBool(visible.GetValue(item)))
        Assert.True(item.Visible)
        Assert.NotEqual(Rectangle.Empty, item.ButtonBounds)

        Invoke(verbs, "&Remove Item")
        Assert.Equal(1, toolbar.Buttons.Count)
        Assert.Null(item.Site)
    End Sub

    <Fact>
    Public Sub EditorsPaintImagesAndConvertersDescribeTheConstructor()
        ' Each item type has a converter that produces an InstanceDescriptor for the parameterless
        ' constructor. IsComplete is False, so a serializer must still write out the item's
        ' properties after construction.
        For Each t As Type In New Type() {GetType(DotNetToolbarButtonItem), GetType(DotNetToolbarTextBoxItem), GetType(DotNetToolbarComboBoxItem), GetType(DotNetToolbarLabelItem), GetType(DotNetToolbarIconButtonItem)}
            Dim item As Object = Activator.CreateInstance(t)
            Dim converter As TypeConverter = TypeDescriptor.GetConverter(item)
            Assert.True(converter.CanConvertTo(GetType(InstanceDescriptor)))
            Dim descriptor As InstanceDescriptor = CType(converter.ConvertTo(item, GetType(InstanceDescriptor)), InstanceDescriptor)
            Assert.Same(t.GetConstructor(Type.EmptyTypes), descriptor.MemberInfo)
            Assert.False(descriptor.IsComplete)
        Next

        Dim toolbar As New DotNetToolbar()
        ' The helper list holds Red, Lime and Blue at indexes 0 to 2. Index 2 should therefore
        ' paint blue and index 1 lime.
        toolbar.ImageList = Images(16)
        Dim button As New DotNetToolbarButtonItem()
        toolbar.Buttons.Add(button)
        Dim editor As UITypeEditor = CType(TypeDescriptor.GetProperties(button)("ImageIndex").GetEditor(GetType(UITypeEditor)), UITypeEditor)
        Assert.Equal("ButtonIconEditor", editor.GetType().Name)
        Assert.True(Same(Color.Blue, PaintValue(editor, New GridContext(button, Nothing), 2)))
        ' With several items selected the grid's instance is an array of them.
        Assert.True(Same(Color.Lime, PaintValue(editor, New GridContext(New Object() {button, New DotNetToolbarButtonItem()}, Nothing), 1)))

        ' The provider and the menu item are both created through the host, so they share the
        ' host's container. That container is also passed in the context given to the editor.
        Dim provider As DotNetMenuProvider = CType(Host.CreateComponent(GetType(DotNetMenuProvider)), DotNetMenuProvider)
        provider.ImageList = Images(16)
        Dim menuItem As MenuItem = CType(Host.CreateComponent(GetType(MenuItem)), MenuItem)
        editor = CType(TypeDescriptor.GetProperties(menuItem)("ImageIndex").GetEditor(GetType(UITypeEditor)), UITypeEditor)
        Assert.Equal("TimIconEditor", editor.GetType().Name)
        Assert.True(Same(Color.Lime, PaintValue(editor, New GridContext(menuItem, Host.Container), 1)))
    End Sub

    ''' <summary>
    ''' Asks the editor for its edit style, as the grid does first, then has it paint the value's
    ''' swatch and returns the swatch's centre.
    ''' </summary>
    Private Shared Function PaintValue(ByVal editor As UITypeEditor, ByVal context As ITypeDescriptorContext, ByVal value As Integer) As Color
        ' The 20x20 bitmap is filled over its whole area, so pixel (10,10) lies inside the swatch.
        ' GetEditStyle is called first because the grid calls it before painting.
        Using b As New Bitmap(20, 20), g As Graphics = Graphics.FromImage(b)
            editor.GetEditStyle(context)
            editor.PaintValue(New PaintValueEventArgs(context, value, g, New Rectangle(0, 0, 20, 20)))
            Return b.GetPixel(10, 10)
        End Using
    End Function

End Class
