Public Class DialTests

    <Fact>
    Public Sub DialButtonBesideFieldSendsItsNumber()
        Using form As New Form With {.Name = "frmContact"}
            Dim txtPhone As New TextBox With {.Name = "txtPhone", .Parent = form, .Text = "5551234"}
            Dim btn As Button = DialButton(form, txtPhone)
            form.Show()

            ' Dialled waits for the helper's window file, or for the helper to exit, before
            ' clicking, so the button has something to send to.
            Assert.Equal("Dial(5551234)" & vbLf, Dialled(AddressOf btn.PerformClick))
        End Using
    End Sub

    <Fact>
    Public Sub StandAloneButtonSendsTaggedBoxText()
        Using form As New Form
            Dim txtMobile As New TextBox With {.Parent = form, .Text = "5559876"}
            ' This button has no name and no config entry, yet it still dials the text of the box
            ' in its Tag.
            Dim btn As New btnDial With {.Parent = form, .Tag = txtMobile}
            form.Show()

            Assert.Equal("Dial(5559876)" & vbLf, Dialled(AddressOf btn.PerformClick))
        End Using
    End Sub

    <Fact>
    Public Sub ClickRules()
        ' A contact-grid button sends its row's second cell.
        Using form As Form = ContactForm("panelContact")
            clsInteract.initializeForm(form.Handle, Packet("frmContact", "dataGridViewContact"))
            form.Show()
            ' The Home row's button is the one at Top 0, since Home is the first row.
            Dim home As Button = form.Controls.Find("dataGridViewContact", True)(0).Controls.OfType(Of Button).Single(Function(b) b.Top = 0)

            Assert.Equal("Dial(5550101)" & vbLf, Dialled(AddressOf home.PerformClick))
        End Using

        ' On the MMS ledgers the number is + country code, area code and number.
        Using form As Form = WithProduct(GetType(Form), "MMS.SALESLEDGER")
            ' WithProduct gives the form the product MMS.SALESLEDGER. The country and area code
            ' boxes only need to be on the form, so 44, 20 and 5551234 make +44205551234.
            form.Name = "frmCustomer"
            Dim txtNumber As New TextBox With {.Name = "txtNumber", .Parent = form, .Text = "5551234"}
            form.Controls.Add(New TextBox With {.Name = "txtCountryCode", .Text = "44"})
            form.Controls.Add(New TextBox With {.Name = "txtAreaCode", .Text = "20"})
            Dim btn As Button = DialButton(form, txtNumber)
            form.Show()

            ' Dialled kills the helper before returning, so the next click runs with no helper,
            ' and the test passes only if that click throws nothing.
            Assert.Equal("Dial(+44205551234)" & vbLf, Dialled(AddressOf btn.PerformClick))

            ' With no helper running the click sends nothing and raises nothing.
            btn.PerformClick()
        End Using
    End Sub
End Class
