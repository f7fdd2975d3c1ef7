' Defines toolbar items that host a TextBox or a FlatComboBox, plus a menu item that carries a
' reference to a toolbar button item. Each hosted item creates its control in its constructor and
' hands it to the DotNetToolbarContainerButton base. It then re-raises the control's events so
' callers can handle them on the item. Each item type has a TypeConverter that gives the Windows
' Forms designer an InstanceDescriptor for the parameterless constructor, so generated code
' creates the item with New and sets its properties separately.
Imports System.Runtime.InteropServices
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Windows.Forms

Friend Class TaggedMenuItem
  Inherits MenuItem

  Private _button As DotNetToolbarButtonItem

  Public Sub New(ByVal text As String)
    MyBase.New(text)
  End Sub
  ''' <summary>
  ''' This overload links the menu item to its button item. The one-argument overload leaves Button
  ''' as Nothing.
  ''' </summary>
  Public Sub New(ByVal text As String, ByVal button As DotNetToolbarButtonItem)
    MyBase.New(text)
    _button = button
  End Sub

  Public ReadOnly Property Button() As DotNetToolbarButtonItem
    Get
      Return _button
    End Get
  End Property
End Class

Class DotNetToolbarTextBoxItemConverter
  Inherits TypeConverter

  Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destType As System.Type) As Boolean
    If destType Is GetType(InstanceDescriptor) Then Return True Else Return MyBase.CanConvertTo(context, destType)
  End Function
  ''' <summary>
  ''' The parameterless constructor with Nothing arguments yields a plain New() call. False marks
  ''' the descriptor incomplete, so the designer still serializes the item's properties. Other
  ''' target types fall back to the base converter.
  ''' </summary>
  Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
    If destType Is GetType(InstanceDescriptor) Then
      Dim Ctor As Reflection.ConstructorInfo = GetType(DotNetToolbarTextBoxItem).GetConstructor(System.Type.EmptyTypes)
      Return New InstanceDescriptor(Ctor, Nothing, False)
    Else
      Return MyBase.ConvertTo(context, culture, value, destType)
    End If
  End Function
End Class

<ToolboxItem(False), TypeConverter(GetType(DotNetToolbarTextBoxItemConverter))> Public Class DotNetToolbarTextBoxItem
  Inherits DotNetToolbarContainerButton

  Public Event TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
  Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
  Public Event KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
  Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)

  Sub New()
    ' The TextBox is created here, passed to the base and kept in a WithEvents field so its events
    ' reach the handlers below. AutoSize is turned off so the 16-pixel height holds instead of
    ' following the font.
    MyBase.New(New TextBox())
    Me.TextBox = CType(Me.Control, TextBox)
    With Me.TextBox
      .BorderStyle = BorderStyle.None
      .AutoSize = False
      .Height = 16
    End With
  End Sub

  Private WithEvents TextBox As TextBox
  ''' <summary>
  ''' Each handler passes the TextBox's sender through, so subscribers receive the TextBox rather
  ''' than the item.
  ''' </summary>
  Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox.TextChanged
    RaiseEvent TextChanged(sender, e)
  End Sub
  Private Sub TextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TextBox.KeyDown
    RaiseEvent KeyDown(sender, e)
  End Sub
  Private Sub TextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TextBox.KeyPress
    RaiseEvent KeyPress(sender, e)
  End Sub
  Private Sub TextBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TextBox.KeyUp
    RaiseEvent KeyUp(sender, e)
  End Sub
End Class

Class DotNetToolbarComboBoxItemConverter
  Inherits TypeConverter

  Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destType As System.Type) As Boolean
    If destType Is GetType(InstanceDescriptor) Then Return True Else Return MyBase.CanConvertTo(context, destType)
  End Function
  ''' <summary>
  ''' Same scheme as the text box converter, pointing at the combo box item's parameterless
  ''' constructor.
  ''' </summary>
  Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
    If destType Is GetType(InstanceDescriptor) Then
      Dim Ctor As Reflection.ConstructorInfo = GetType(DotNetToolbarComboBoxItem).GetConstructor(System.Type.EmptyTypes)
      Return New InstanceDescriptor(Ctor, Nothing, False)
    Else
      Return MyBase.ConvertTo(context, culture, value, destType)
    End If
  End Function
End Class

<ToolboxItem(False), TypeConverter(GetType(DotNetToolbarComboBoxItemConverter))> Public Class DotNetToolbarComboBoxItem
  Inherits DotNetToolbarContainerButton

  Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

  Sub New()
    ' DrawSelectionBorder is set to False here so that a new instance matches the
    ' DefaultValue(False) declared on the override below.
    MyBase.New(New FlatComboBox())
    Me.ComboBox = CType(Me.Control, ComboBox)
    With Me.ComboBox
      .Height = 12
    End With
    Me.DrawSelectionBorder = False
  End Sub

  Private WithEvents ComboBox As ComboBox
  ''' <summary>
  ''' Content visibility makes the designer serialize the entries of the combo box's own Items
  ''' collection, which are edited with the standard string collection editor.
  ''' </summary>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor("System.Windows.Forms.Design.ListControlStringCollectionEditor, System.Design, Version=1.0.3300.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a, Custom=null", GetType(UITypeEditor)), Category("Control Properties")> ReadOnly Property Items() As ComboBox.ObjectCollection
    Get
      Return Me.ComboBox.Items
    End Get
  End Property
  <Category("Control Properties"), DefaultValue(GetType(ComboBoxStyle), "DropDown")> Property DropDownStyle() As ComboBoxStyle
    Get
      Return Me.ComboBox.DropDownStyle
    End Get
    Set(ByVal Value As ComboBoxStyle)
      Me.ComboBox.DropDownStyle = Value
      ' Changing the style can change the control's size, so layout is redone once the item is on
      ' a toolbar. Before that, Toolbar is Nothing and no layout runs.
      If Toolbar IsNot Nothing Then Toolbar.CalculateLayout()
    End Set
  End Property

  Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox.SelectedIndexChanged
    RaiseEvent SelectedIndexChanged(sender, e)
  End Sub

  ' DrawSelectionBorder is hidden and the default value changed for combobox items as the FlatComboBox control 
  ' supports its own selection border, so the DotNetToolbarItem selection border is not needed
  <Browsable(False), DescriptionAttribute("Indicates whether a selection border is drawn around the control when it has focus or is hovered over."), DefaultValue(False)> _
  Overrides Property DrawSelectionBorder() As Boolean
    Get
      Return MyBase.DrawSelectionBorder
    End Get
    Set(ByVal Value As Boolean)
      MyBase.DrawSelectionBorder = Value
    End Set
  End Property
End Class
