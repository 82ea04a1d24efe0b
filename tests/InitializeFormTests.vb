Imports System.IO

Public Class InitializeFormTests
    ''' <summary>
    ''' One WINDOWS entry for frmContact and txtPhone. Results edits parts of it to reach each
    ''' failure word.
    ''' </summary>
    Private Const Config As String = "<Config><Window><Type>WINDOWS</Type><Form>frmContact</Form><Textbox>txtPhone</Textbox></Window></Config>"

    <Fact>
    Public Sub PlacesDialButtonBesidePhoneField()
        Using form As New Form With {.Name = "frmContact"}
            Dim txtPhone As New TextBox With {.Name = "txtPhone", .Parent = form, .Location = New Point(10, 10)}

            ' On SUCCESS the button is a direct child of the form named btnDial, so the lookup by
            ' key finds it.
            Assert.Equal("SUCCESS", clsInteract.initializeForm(form.Handle, Config))

            Dim btn As Control = form.Controls("btnDial")
            Assert.Same(txtPhone, btn.Tag)
            ' With room beside the field, the button starts at the field's right edge and sits one
            ' pixel above its top.
            Assert.Equal(New Point(txtPhone.Right, txtPhone.Top - 1), btn.Location)
            ' The image is the 16x16 Makecall16 resource.
            Assert.Equal(New Size(16, 16), CType(btn, Button).Image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub Results()
        Using form As New Form With {.Name = "frmContact"}
            Dim txtPhone As New TextBox With {.Name = "txtPhone", .Parent = form}

            ' An empty packet gives NOPACKET. Passing a handle that is not the form's, here
            ' txtPhone's, gives NOWINDOW.
            Assert.Equal("NOPACKET", clsInteract.initializeForm(form.Handle, ""))
            Assert.Equal("NOWINDOW", clsInteract.initializeForm(txtPhone.Handle, Config))
            Assert.Equal("NOCONTROL", clsInteract.initializeForm(form.Handle, Replace(Config, "txtPhone", "txtFax")))
            ' An unknown field name and a Type other than WINDOWS both give NOCONTROL, and the
            ' next assert shows that neither places a button.
            Assert.Equal("NOCONTROL", clsInteract.initializeForm(form.Handle, Replace(Config, "WINDOWS", "WEB")))
            Assert.Empty(form.Controls.Find("btnDial", True))
            ' Packet has no Type element and uses upper-case names, and the test expects SUCCESS
            ' for it.
            Assert.Equal("SUCCESS", clsInteract.initializeForm(form.Handle, Packet("FRMCONTACT", "TXTPHONE")))

            ' A malformed packet is reported through DealError.
            Dim errors As New StringWriter
            ' Standard error is swapped for a StringWriter to capture the DealError line. The
            ' Finally restores an auto-flushing writer on the real stream, so later tests still
            ' report.
            Console.SetError(errors)
            Try
                Assert.Equal("NOPACKET", clsInteract.initializeForm(form.Handle, "<Config><Window>"))
            Finally
                Console.SetError(New StreamWriter(Console.OpenStandardError()) With {.AutoFlush = True})
            End Try
            ' The message marks where the error happened with "@", two spaces, then the method.
            Assert.Contains("@  clsInteract.initializeForm", errors.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub FieldWithoutRoomGetsButtonOverItsEnd()
        Using form As New Form With {.Name = "frmContact", .StartPosition = FormStartPosition.Manual, .Location = New Point(400, 100), .ClientSize = New Size(300, 200)}
            ' txtPhone ends at x 290 in a client area 300 wide, leaving no room for the button
            ' beside it. txtFax has room.
            Dim txtPhone As New TextBox With {.Name = "txtPhone", .Parent = form, .Bounds = New Rectangle(190, 12, 100, 20)}
            Dim txtFax As New TextBox With {.Name = "txtFax", .Parent = form, .Bounds = New Rectangle(10, 40, 100, 20)}

            ' Without room the button overlaps the field's last 20 pixels and moves 3 up: 290 - 20
            ' = 270 and 12 - 3 = 9. txtFax gets the usual 110 and 40 - 1 = 39.
            Assert.Equal(New Point(270, 9), DialButton(form, txtPhone).Location)
            Assert.Equal(New Point(110, 39), DialButton(form, txtFax).Location)
        End Using
    End Sub

    <Fact>
    Public Sub PlacementByProduct()
        ' Peachtree: the button goes on the ancestor whose name ends in TabPageControl, offset as the field is.
        Using form As New Form With {.Name = "frmCustomer"}
            Dim page As New Panel With {.Name = "customerTabPageControl", .Parent = form, .Size = New Size(250, 200)}
            Dim panel As New Panel With {.Parent = page, .Location = New Point(5, 40)}
            Dim field As TextBox = WithProduct(GetType(TextBox), "Peachtree Accounting by Sage")
            field.Name = "txtPhone" : field.Parent = panel : field.Bounds = New Rectangle(10, 20, 100, 20)

            Dim btn As Button = DialButton(form, field)
            Assert.Same(page, btn.Parent)
            ' The button goes on the page, offset by the panel and field positions summed: 5 + 10
            ' + 100 = 115 and 40 + 20 = 60.
            Assert.Equal(New Point(115, 60), btn.Location)
        End Using

        ' ACT! at 96 DPI overlaps the field's right end even with room beside it.
        Using form As New Form With {.Name = "frmContact"}
            Dim field As TextBox = WithProduct(GetType(TextBox), "ACT!")
            field.Name = "txtPhone" : field.Parent = form : field.Bounds = New Rectangle(10, 20, 100, 20)

            ' Overlap as for a field without room: 110 - 20 = 90 and 20 - 3 = 17.
            Assert.Equal(New Point(90, 17), DialButton(form, field).Location)
        End Using

        ' The MMS ledgers overlap it with a taller button.
        Using form As Form = WithProduct(GetType(Form), "MMS.PURCHASELEDGER")
            form.Name = "frmSupplier"
            Dim field As New TextBox With {.Name = "txtPhone", .Parent = form, .Bounds = New Rectangle(10, 20, 100, 20)}

            ' One pixel above, as usual, but reaching back over the field: x 90, y 19, 21 wide and
            ' 22 tall.
            Assert.Equal(New Rectangle(90, 19, 21, 22), DialButton(form, field).Bounds)
        End Using
    End Sub
End Class
