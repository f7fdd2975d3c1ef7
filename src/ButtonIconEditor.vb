Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.Drawing.Design
Imports System.ComponentModel

''' <summary>
''' Shows the image-list icon for an integer ImageIndex in the property grid. Editing style and
''' painting are delegated to the stock Image editor.
''' </summary>
Friend Class ButtonIconEditor
    Inherits UITypeEditor
    ' Replaces the .NET Toolbar's ImageIndex editor
    Dim imageEditor As UITypeEditor
    Dim il As ImageList
    Public Sub New()
        imageEditor = TypeDescriptor.GetEditor(GetType(Image), GetType(UITypeEditor))
    End Sub
    Public Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return imageEditor.GetPaintValueSupported(context)
    End Function
    Public Overrides Sub PaintValue(ByVal e As PaintValueEventArgs)
        ' The editor is shared by all items, so the list is taken from the item being painted.
        If Not e.Context Is Nothing Then FindImageList(e.Context)
        If il Is Nothing Then Return
        If il.Images.Count = 0 Then Return
        If Not imageEditor Is Nothing And TypeOf e.Value Is Integer Then
            Dim Index As Integer = CType(e.Value, Integer)
            ' Indexes outside 0..Count-1, such as -1, paint nothing.
            If Index >= 0 And Index <= il.Images.Count - 1 Then
                imageEditor.PaintValue(New PaintValueEventArgs(e.Context, il.Images(Index), e.Graphics, e.Bounds))
            End If
        End If
    End Sub
    ''' <summary>
    ''' GetEditStyle and PaintValue capture the image list here, so a paint with no context uses
    ''' the list last captured. With several items selected the instance is an array, and the first
    ''' item's list is used. The cast throws if the instance is not a DotNetToolbarButtonItem.
    ''' </summary>
    Private Sub FindImageList(ByVal context As ITypeDescriptorContext)
        Dim instance As Object = context.Instance
        If TypeOf instance Is Object() Then instance = CType(instance, Object())(0)
        il = CType(instance, DotNetToolbarButtonItem).ImageList
    End Sub
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        FindImageList(context)
        Return imageEditor.GetEditStyle(context)
    End Function
End Class
