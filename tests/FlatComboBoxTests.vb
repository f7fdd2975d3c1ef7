''' <summary>
''' A subclass as a program would write one, using the hook the combo offers.
''' </summary>
Public Class TestComboBox
    Inherits FlatComboBox

    Public TextUpdates As Integer

    Protected Overrides Sub OnTextUpdated(ByVal e As EventArgs)
        TextUpdates += 1
    End Sub

    Public Sub Send(ByRef m As Message)
        WndProc(m)
    End Sub

    Public Sub Recreate()
        RecreateHandle()
    End Sub
End Class

Public Class FlatComboBoxTests

    <Fact>
    Public Sub InitialTextShowsAsAGreyHintWhileEmptyAndUnfocused()
        Dim combo As New TestComboBox()
        combo.InitialText = "Choose a font"
        combo.Items.AddRange(New Object() {"Tahoma", "Verdana"})
        Dim other As New TextBox()
        other.Top = 40
        Using form As New Form()
            form.Controls.Add(other)
            form.Controls.Add(combo)
            form.Show()
            other.Focus()
            Application.DoEvents()
            Assert.Equal("Choose a font", combo.Text)
            Assert.Equal(SystemColors.ControlDark, combo.ForeColor)

            ' The flat look is painted over the combo's own painting, as the screen shows it.
            combo.Refresh()
            Using b As New Bitmap(combo.Width, combo.Height), g As Graphics = Graphics.FromImage(b)
                g.CopyFromScreen(combo.PointToScreen(Point.Empty), Point.Empty, b.Size)
                Assert.True(Same(Color.White, b.GetPixel(1, 1)))
                Assert.True(Same(SystemColors.Window, b.GetPixel(60, 17)))
            End Using

            combo.Focus()
            Application.DoEvents()
            Assert.Equal("", combo.Text)
            Assert.Equal(SystemColors.ControlText, combo.ForeColor)

            combo.Text = "Verdana"
            other.Focus()
            Application.DoEvents()
            Assert.Equal("Verdana", combo.Text)
            combo.Text = ""
            Assert.Equal("Choose a font", combo.Text)

            ' The reflected edit-update command reaches the subclass's hook.
            combo.Send(Message.Create(combo.Handle, 8465, New IntPtr(6 << 16), IntPtr.Zero))
            Assert.Equal(1, combo.TextUpdates)

            ' The leave timer that a mouse move over the edit box starts stops with the handle.
            GetType(FlatComboBox).GetMethod("OnTextBoxMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(combo, Nothing)
            combo.Recreate()
            Threading.Thread.Sleep(60)
            Application.DoEvents()
        End Using
    End Sub

End Class
