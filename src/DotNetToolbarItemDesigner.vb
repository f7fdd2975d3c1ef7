' Designs a single toolbar item by supplying Insert and Remove verbs and by shadowing the item's
' Visible property. Initialize stores the real Visible value in ShadowProperties and forces the
' item visible. PreFilterProperties redirects the Visible descriptor to this designer's property,
' so the property grid edits the shadow value while the item stays shown on the design surface.
' Insert verbs place a new host-created component before this item in the owning toolbar, inside a
' designer transaction.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System
Imports System.Windows.Forms.Design

Friend Class DotNetToolbarItemDesigner
    Inherits ComponentDesigner

    Dim Toolbar As DotNetToolbar
    Dim Button As DotNetToolbarItem
    Dim _Visible As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Reads and writes the shadow value, not the item's own Visible.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            Return CType(ShadowProperties("Visible"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ShadowProperties("Visible") = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Verbs() As DesignerVerbCollection
        Get
            Dim v As New DesignerVerbCollection()
            AddVerbs(v)
            v.Add(New DesignerVerb("&Remove Item", New EventHandler(AddressOf OnRemove)))
            Return v
        End Get
    End Property

    Private Sub AddVerbs(ByVal v As DesignerVerbCollection)
        ' The toolbar is re-read from the item while this field is still Nothing, since the item
        ' may have had no toolbar when Initialize ran.
        If Toolbar Is Nothing Then
            Toolbar = Button.Toolbar
        End If
        Dim Types() As Type = Toolbar.GetDesignableTypes()
        For Each T As Type In Types
            Dim Name As String = T.Name
            If Name.StartsWith("DotNetToolbar") Then
                Name = Name.Substring(13)
            End If
            v.Add(New DesignerVerb("Insert &" & Name, New EventHandler(AddressOf OnInsert)))
        Next
    End Sub


    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
        MyBase.Initialize(component)
        Button = CType(component, DotNetToolbarItem)
        Toolbar = Button.Toolbar
        ' Order matters: the item's value is saved to the shadow before it is overwritten with
        ' True.
        Visible = Button.Visible
        Button.Visible = True
    End Sub

    Private Sub OnRemove(ByVal sender As Object, ByVal e As EventArgs)

        Dim DesignerHost As IDesignerHost = CType(GetService(GetType(IDesignerHost)), IDesignerHost)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        If Toolbar Is Nothing Then
            Toolbar = Button.Toolbar
        End If
        Dim Transaction As DesignerTransaction = DesignerHost.CreateTransaction("Remove Button")
        ChangeService.OnComponentChanging(Toolbar, Nothing)
        ' Removing the item from Buttons before destroying it keeps the toolbar from holding a
        ' destroyed item, and both steps fall inside one Remove Button transaction.
        Toolbar.Buttons.Remove(Button)
        DesignerHost.DestroyComponent(Button)
        ChangeService.OnComponentChanged(Toolbar, Nothing, Nothing, Nothing)
        Transaction.Commit()
    End Sub

    Private Sub InsertItem(ByVal Type As Type)
        Dim DesignerHost As IDesignerHost = CType(GetService(GetType(IDesignerHost)), IDesignerHost)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        If Toolbar Is Nothing Then
            Toolbar = Button.Toolbar
        End If
        ' The new item takes this item's index, so it appears just before it; inserting at a
        ' button with index 2, for example, shifts that button to index 3.
        Dim Index As Integer = Toolbar.Buttons.IndexOf(Button)
        Dim Transaction As DesignerTransaction = DesignerHost.CreateTransaction("Insert Item")
        ChangeService.OnComponentChanging(Toolbar, Nothing)
        Dim NewButton As DotNetToolbarItem = CType(DesignerHost.CreateComponent(Type), DotNetToolbarItem)
        Toolbar.Buttons.Insert(Index, NewButton)
        ChangeService.OnComponentChanged(Toolbar, Nothing, Nothing, Nothing)
        Transaction.Commit()
    End Sub

    Private Sub OnInsert(ByVal sender As Object, ByVal e As EventArgs)
        Dim v As DesignerVerb = CType(sender, DesignerVerb)
        Dim Name As String = v.Text
        ' Insert & is eight characters long, so Insert &TextBoxItem yields TextBoxItem, which is
        ' matched the same way as in the Add verbs.
        Name = Name.Substring(8)
        Dim Types() As Type = Toolbar.GetDesignableTypes()
        Dim T As Type
        For Each T In Types
            If Name = T.Name OrElse "DotNetToolbar" & Name = T.Name Then
                Exit For
            End If
        Next
        InsertItem(T)
    End Sub

    Protected Overrides Sub PreFilterProperties(ByVal properties As System.Collections.IDictionary)
        MyBase.PreFilterProperties(properties)
        ' Replaces the Visible descriptor with one bound to this designer's Visible property, so
        ' design-time reads and writes go to ShadowProperties.
        properties("Visible") = TypeDescriptor.CreateProperty(GetType(DotNetToolbarItemDesigner), CType(properties("Visible"), PropertyDescriptor))
    End Sub

End Class
