' Hosts a DotNetToolbar on the Windows Forms design surface and keeps its Buttons collection in
' step with the designer host. Initialize subscribes to selection and component-change events, and
' Dispose detaches the same handlers. Buttons are created and destroyed through IDesignerHost
' inside DesignerTransactions, and each change is bracketed by OnComponentChanging and
' OnComponentChanged on the toolbar so undo and serialization see it. Verbs are built from the
' toolbar's designable types, and the verb text is parsed back into a type when a verb is clicked.
' Mouse moves over items or the add link are routed to the toolbar so it can react at design time.
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System

Friend Class DotNetToolbarDesigner
    Inherits ControlDesigner

    ''' <summary>
    ''' Set once in Initialize; every handler and verb below works on this toolbar.
    ''' </summary>
    Dim Toolbar As DotNetToolbar

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
        MyBase.Initialize(component)
        Toolbar = CType(component, DotNetToolbar)
        ' The same services are fetched again in Dispose, so the handler delegates attached here
        ' can be removed there.
        Dim SelectionService As ISelectionService = CType(GetService(GetType(ISelectionService)), ISelectionService)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        AddHandler SelectionService.SelectionChanged, AddressOf OnSelectionChanged
        AddHandler ChangeService.ComponentRemoving, AddressOf OnComponentRemoving
        AddHandler ChangeService.ComponentChanged, AddressOf OnComponentChanged
    End Sub

    Private Sub OnSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Hands the selection service itself to the toolbar, which reads the current selection
        ' from it.
        Toolbar.OnSelectionChanged(CType(sender, ISelectionService))
    End Sub

    Private Sub OnComponentChanged(ByVal sender As Object, ByVal e As ComponentChangedEventArgs)
        ' Only changes raised for the toolbar itself trigger a relayout; changes raised for its
        ' items are ignored here.
        If e.Component Is Toolbar Then
            Toolbar.CalculateLayout()
        End If
    End Sub

    Private Sub OnComponentRemoving(ByVal sender As Object, ByVal e As ComponentEventArgs)
        Dim DesignerHost As IDesignerHost = CType(GetService(GetType(IDesignerHost)), IDesignerHost)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        ' When the toolbar itself is being removed, each of its buttons is destroyed with it. The
        ' loop walks from the last index down, so indexes not yet visited stay valid if the
        ' collection shrinks during destruction.
        If e.Component Is Toolbar Then
            Dim j As Integer
            For j = Toolbar.Buttons.Count - 1 To 0 Step -1
                Dim Item As DotNetToolbarItem = Toolbar.Buttons(j)
                ChangeService.OnComponentChanging(Toolbar, Nothing)
                DesignerHost.DestroyComponent(Item)
                ChangeService.OnComponentChanged(Toolbar, Nothing, Nothing, Nothing)
            Next
        Else
            ' Otherwise the removed component may be one of the toolbar's buttons, and it is
            ' dropped from Buttons so the toolbar keeps no destroyed item.
            Dim Item As DotNetToolbarItem
            For Each Item In Toolbar.Buttons
                If e.Component Is Item Then
                    ChangeService.OnComponentChanging(Toolbar, Nothing)
                    Toolbar.Buttons.Remove(Item)
                    ChangeService.OnComponentChanged(Toolbar, Nothing, Nothing, Nothing)
                    ' Leaving at once avoids continuing a For Each over the collection that was
                    ' just modified.
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handlers are detached so the services stop calling into this designer once it is disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Dim SelectionService As ISelectionService = CType(GetService(GetType(ISelectionService)), ISelectionService)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        RemoveHandler SelectionService.SelectionChanged, AddressOf OnSelectionChanged
        RemoveHandler ChangeService.ComponentRemoving, AddressOf OnComponentRemoving
        RemoveHandler ChangeService.ComponentChanged, AddressOf OnComponentChanged
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property SelectionRules() As System.Windows.Forms.Design.SelectionRules
        Get
            ' Only the left and right edges can be dragged, so the toolbar's height cannot be
            ' resized on the design surface.
            Return System.Windows.Forms.Design.SelectionRules.Visible Or System.Windows.Forms.Design.SelectionRules.Moveable Or System.Windows.Forms.Design.SelectionRules.LeftSizeable Or System.Windows.Forms.Design.SelectionRules.RightSizeable
        End Get
    End Property

    Public Overrides ReadOnly Property Verbs() As DesignerVerbCollection
        Get
            ' Rebuilt on each read: one Add verb per designable type, followed by Remove All
            ' Buttons as the last verb.
            Dim VerbCollection As New DesignerVerbCollection()
            AddVerbs(VerbCollection)
            VerbCollection.Add(New DesignerVerb("&Remove All Buttons", New EventHandler(AddressOf OnRemoveAllButtons)))
            Return VerbCollection
        End Get
    End Property

    Private Sub AddVerbs(ByVal v As DesignerVerbCollection)
        Dim Types() As Type = Toolbar.GetDesignableTypes()
        For Each T As Type In Types
            Dim Name As String = T.Name
            If Name.StartsWith("DotNetToolbar") Then
                ' DotNetToolbar is 13 characters long, so DotNetToolbarTextBoxItem, for example,
                ' becomes the verb Add &TextBoxItem; type names without that prefix are used
                ' whole.
                Name = Name.Substring(13)
            End If
            v.Add(New DesignerVerb("Add &" & Name, New EventHandler(AddressOf OnAddButton)))
        Next
    End Sub

    Private Sub OnRemoveAllButtons(ByVal sender As Object, ByVal e As EventArgs)
        Dim DesignerHost As IDesignerHost = CType(GetService(GetType(IDesignerHost)), IDesignerHost)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        ' The transaction groups every destruction into one undoable step named Remove All
        ' Buttons.
        Dim Transaction As DesignerTransaction = DesignerHost.CreateTransaction("Remove All Buttons")
        ChangeService.OnComponentChanging(Toolbar, Nothing)
        For i As Integer = Toolbar.Buttons.Count - 1 To 0 Step -1
            DesignerHost.DestroyComponent(Toolbar.Buttons(i))
        Next
        ' Clear empties the list after the destructions, whatever the component-removal handler
        ' has already taken out.
        Toolbar.Buttons.Clear()
        ChangeService.OnComponentChanged(Toolbar, Nothing, Nothing, Nothing)
        Transaction.Commit()
        ' Layout is recalculated after the commit so the emptied toolbar redraws.
        Toolbar.CalculateLayout()

    End Sub

    Private Sub AddItem(ByVal Type As Type)
        Dim DesignerHost As IDesignerHost = CType(GetService(GetType(IDesignerHost)), IDesignerHost)
        Dim ChangeService As IComponentChangeService = CType(GetService(GetType(IComponentChangeService)), IComponentChangeService)
        ' Creating the component through the host gives it a site and a name in the designer
        ' before it is added to Buttons.
        Dim Transaction As DesignerTransaction = DesignerHost.CreateTransaction("Add Item")
        ChangeService.OnComponentChanging(Toolbar, Nothing)
        Dim NewButton As DotNetToolbarItem = CType(DesignerHost.CreateComponent(Type), DotNetToolbarItem)
        Toolbar.Buttons.Add(NewButton)
        ChangeService.OnComponentChanged(Toolbar, Nothing, Nothing, Nothing)
        Transaction.Commit()
    End Sub

    Friend Sub OnAddButton(ByVal sender As Object, ByVal e As EventArgs)
        Dim v As DesignerVerb = CType(sender, DesignerVerb)
        Dim Name As String = v.Text
        ' Strips the five characters Add & from the verb text, so Add &TextBoxItem yields
        ' TextBoxItem, which matches a type named either TextBoxItem or DotNetToolbarTextBoxItem.
        Name = Name.Substring(5)
        Dim Types() As Type = Toolbar.GetDesignableTypes()
        Dim T As Type
        For Each T In Types
            If Name = T.Name OrElse "DotNetToolbar" & Name = T.Name Then
                Exit For
            End If
        Next
        AddItem(T)
    End Sub

    Private Sub OnAddTextBox(ByVal sender As Object, ByVal e As EventArgs)
        AddItem(GetType(DotNetToolbarTextBoxItem))
    End Sub

    '''<summary>
    '''Gets the Designer's associated components.
    '''</summary>
    Public Overrides ReadOnly Property AssociatedComponents() As ICollection
        Get
            ' Returning the buttons makes the designer treat them as part of the toolbar, for
            ' example when the toolbar is copied.
            Return Toolbar.Buttons
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg
            ' &H200 is WM_MOUSEMOVE.
            Case &H200
                ' Handle mouse move here
                Dim intLParam As Integer = m.LParam.ToInt32
                ' LParam packs x in the low 16 bits and y in the high 16 bits, each signed. For
                ' example, 10*65536+30 = 655390 splits into x=30, y=10.
                Dim ClickPoint As New System.Drawing.Point((intLParam << 16) >> 16, intLParam >> 16)
                ' GetHitTest expects screen coordinates and converts them back to client
                ' coordinates.
                Dim pt As Point = Toolbar.PointToScreen(ClickPoint)
                If GetHitTest(pt) Then
                    ' A WParam with the left-button flag (1) set is reported as a left-button
                    ' move, whatever keys are held with it. Every other value is reported as no
                    ' button.
                    If (m.WParam.ToInt32 And &H1) <> 0 Then
                        Toolbar.DoMouseMove(New MouseEventArgs(MouseButtons.Left, 1, ClickPoint.X, ClickPoint.Y, 0))
                    Else
                        Toolbar.DoMouseMove(New MouseEventArgs(MouseButtons.None, 1, ClickPoint.X, ClickPoint.Y, 0))
                    End If
                Else
                    ' Moves outside any item fall through to the base designer's normal handling.
                    MyBase.WndProc(m)
                End If
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Returns True when the screen point lies over a visible item's OuterBounds or over the
    ''' toolbar's add link, so those areas get their mouse input at design time; otherwise the
    ''' function ends without a Return and yields False.
    ''' </summary>
    Protected Overrides Function GetHitTest(ByVal point As System.Drawing.Point) As Boolean

        point = Toolbar.PointToClient(point)

        For Each item As DotNetToolbarItem In Toolbar.Buttons
            If item.Visible Then
                Dim rect As Rectangle = item.OuterBounds
                If rect.Contains(point) Then Return True
            End If
        Next

        If Toolbar.addButtonLink.Contains(point) Then Return True

    End Function


End Class
