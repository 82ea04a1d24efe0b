''' <summary>
''' Checks dial buttons on a contact grid named in the packet, inside panelContact. After the form
''' is shown, only the Home and Mobile rows get a button. Each button is tagged with that row's
''' number cell and placed at x 179. Resizing the grid disposes the old buttons and makes new ones
''' rather than moving them. A grid of the same name in another panel gets no buttons.
''' </summary>
Public Class ContactGridTests

    <Fact>
    Public Sub ButtonsStandOnHomeAndMobileRows()
        Using form As Form = ContactForm("panelContact")
            Dim grid As DataGridView = form.Controls.Find("dataGridViewContact", True)(0)
            clsInteract.initializeForm(form.Handle, Packet("frmContact", "dataGridViewContact"))

            form.Show()
            Dim before As Button() = grid.Controls.OfType(Of Button).ToArray()
            Assert.Equal(2, before.Length)

            grid.Width = 200
            Assert.All(before, Sub(b) Assert.True(b.IsDisposed))
            Dim buttons As Button() = grid.Controls.OfType(Of Button).OrderBy(Function(b) b.Top).ToArray()
            Assert.Equal({New Point(179, 0), New Point(179, grid.Rows(2).Height * 2)}, buttons.Select(Function(b) b.Location))
            Assert.Equal(New Object() {grid.Rows(0).Cells(1), grid.Rows(2).Cells(1)}, buttons.Select(Function(b) b.Tag))
        End Using

        ' A grid of that name outside panelContact gets none.
        Using form As Form = ContactForm("panelOther")
            clsInteract.initializeForm(form.Handle, Packet("frmContact", "dataGridViewContact"))
            form.Show()

            Assert.Empty(form.Controls.Find("dataGridViewContact", True)(0).Controls.OfType(Of Button))
        End Using
    End Sub
End Class
