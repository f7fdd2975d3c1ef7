' Holds a toolbar's items and keeps the owning DotNetToolbar in step with them. Insert attaches an
' item: it sets the item's toolbar, gives a combo box item the toolbar's colours, adds the hosted
' control of a derived container item to the toolbar, registers a tooltip and recalculates layout.
' Remove undoes each step in turn. SetToolbar must be called before Insert or Remove, because both
' use the Toolbar field directly.
Imports System.Collections
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Windows.Forms

Public Class DotNetToolbarItemCollection
  Inherits CollectionBase

  Private Toolbar As DotNetToolbar

  ''' <summary>
  ''' Returns the tallest item height, never less than 16. Container items count 4 pixels shorter,
  ''' so a container reporting 24 counts as 20. An empty collection returns 16.
  ''' </summary>
  Friend Function GetMaximumHeight(ByVal Graphics As System.Drawing.Graphics) As Integer
    Dim Height As Integer = 16
    Dim ButtonHeight As Integer
    Dim Button As DotNetToolbarItem

    For Each Button In List
      ButtonHeight = Button.GetHeight(Graphics)
      If TypeOf Button Is DotNetToolbarContainerButton Then
        ButtonHeight = ButtonHeight - 4
      End If

      If ButtonHeight > Height Then
        Height = ButtonHeight
      End If
    Next

    Return Height
  End Function

  Public Sub Insert(ByVal Index As Integer, ByVal Button As DotNetToolbarItem)
    ' The item gets its toolbar, and a combo box gets its colours, before List.Insert, because the
    ' insert runs OnInsertComplete, which lays out the toolbar.
    Button.SetToolbar(Me.Toolbar)
    If TypeOf Button Is DotNetToolbarComboBoxItem Then AssignColours(CType(Button, DotNetToolbarComboBoxItem))
    List.Insert(Index, Button)
    ' IsSubclassOf is False for the base container type itself, so only derived items get their
    ' control hosted on the toolbar. Reassigning Enabled runs its setter again once the control is
    ' hosted.
    If Button.GetType.IsSubclassOf(GetType(DotNetToolbarContainerButton)) Then
      Toolbar.Controls.Add(CType(Button, DotNetToolbarContainerButton).Control)
      Button.Enabled = Button.Enabled
    End If
    If Toolbar.ToolTipWindow IsNot Nothing Then Button.ToolTipID = Toolbar.ToolTipWindow.AddTool(Button)
    Toolbar.CalculateLayout()
  End Sub

  Public Function IndexOf(ByVal Button As DotNetToolbarItem) As Integer
    Return List.IndexOf(Button)
  End Function
  Friend Sub SetToolbar(ByVal Toolbar As DotNetToolbar)
    Me.Toolbar = Toolbar
  End Sub

  Public Function Add(ByVal Button As DotNetToolbarItem) As Integer
    Insert(Count, Button)
    ' Inserting at Count appends the item, so afterwards the new item sits at index Count - 1.
    Return Count - 1
  End Function
  Public Function Contains(ByVal Button As DotNetToolbarItem) As Boolean
    Return List.Contains(Button)
  End Function

  Default Public ReadOnly Property Item(ByVal index As Integer) As DotNetToolbarItem
    Get
      Return CType(Me.List(index), DotNetToolbarItem)
    End Get
  End Property
  Public Sub Remove(ByVal Button As DotNetToolbarItem)
    List.Remove(Button)
    If Button.GetType.IsSubclassOf(GetType(DotNetToolbarContainerButton)) Then
      Toolbar.Controls.Remove(CType(Button, DotNetToolbarContainerButton).Control)
    End If
    ' Puts back the colours saved by AssignColours. The item's own toolbar is then cleared, while
    ' this collection's Toolbar stays set for the tooltip and layout steps.
    If TypeOf Button Is DotNetToolbarComboBoxItem Then RemoveColours(CType(Button, DotNetToolbarComboBoxItem))
    Button.SetToolbar(Nothing)
    If Toolbar.ToolTipWindow IsNot Nothing Then Toolbar.ToolTipWindow.RemoveTool(Button)
    Toolbar.CalculateLayout()
  End Sub

  Private Sub AssignColours(ByVal Button As DotNetToolbarComboBoxItem)
    Dim ComboBox As FlatComboBox = CType(Button.Control, FlatComboBox)
    ' The combo box's previous colours are kept in oldColours so that RemoveColours can restore
    ' them when the item leaves the toolbar.
    ComboBox.oldColours = ComboBox.colours
    ComboBox.colours = Toolbar.Colours
  End Sub
  Private Sub RemoveColours(ByVal Button As DotNetToolbarComboBoxItem)
    Dim Combobox As FlatComboBox = CType(Button.Control, FlatComboBox)
    Combobox.colours = Combobox.oldColours
    Combobox.oldColours = Nothing
  End Sub


  Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
    Toolbar.CalculateLayout()
  End Sub
End Class
