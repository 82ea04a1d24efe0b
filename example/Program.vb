Imports NetDialer

''' <summary>
''' Does a host application's part: builds a contact window, has NetDialer put dial buttons on it,
''' prints what NetDialer answers, and shows the window until it is closed.
''' </summary>
Module Program

    ''' <summary>
    ''' The Name values set here must match the config packet passed to initializeForm below: the
    ''' form frmContact, the field txtPhone and the grid dataGridViewContact.
    ''' </summary>
    Sub Main()
        Dim form As New Form With {.Name = "frmContact", .Text = "Contact", .ClientSize = New Size(320, 160)}

        Dim panel1 As New Panel With {.Name = "panel1", .Parent = form, .Bounds = New Rectangle(0, 0, 320, 70)}
        panel1.Controls.Add(New Label With {.Name = "lblPhone", .Text = "Phone:", .Bounds = New Rectangle(10, 13, 60, 20)})
        Dim txtPhone As New TextBox With {.Name = "txtPhone", .Text = "5551234", .Parent = panel1, .Bounds = New Rectangle(70, 10, 150, 20)}
        Dim txtMobile As New TextBox With {.Name = "txtMobile", .Text = "5559876", .Parent = panel1, .Bounds = New Rectangle(70, 40, 150, 20)}
        ' txtMobile gets no entry in the packet. Instead this btnDial is placed by hand, and its
        ' Tag points at the box whose text a click dials, as DialTests shows for a stand-alone
        ' button.
        panel1.Controls.Add(New btnDial With {.Location = New Point(220, 39), .Tag = txtMobile})

        Dim panelContact As New Panel With {.Name = "panelContact", .Parent = form, .Bounds = New Rectangle(0, 70, 320, 90)}
        Dim grid As New DataGridView With {.Name = "dataGridViewContact", .Parent = panelContact, .Dock = DockStyle.Fill, .ColumnCount = 2,
                                           .ColumnHeadersVisible = False, .RowHeadersVisible = False, .AllowUserToAddRows = False}
        grid.Rows.Add("Home:", "5550101")
        grid.Rows.Add("Fax:", "5550102")
        grid.Rows.Add("Mobile:", "5550103")

        ' Each Window entry names one form and one field. The grid sits in panelContact because
        ' ContactGridTests shows that a grid of this name elsewhere gets no buttons. The line
        ' printed is a result word such as SUCCESS, NOPACKET, NOWINDOW or NOCONTROL.
        Console.WriteLine(clsInteract.initializeForm(form.Handle, "<Config><Window><Type>WINDOWS</Type><Form>frmContact</Form><Textbox>txtPhone</Textbox></Window>" &
                                                                  "<Window><Type>WINDOWS</Type><Form>frmContact</Form><Textbox>dataGridViewContact</Textbox></Window></Config>"))
        ' Prints an XML description of txtPhone: its name and text, its form, its panel-qualified
        ' name and its nearest label, here lblPhone.
        Console.WriteLine(clsInteract.interrogateControl(txtPhone.Handle, ""))
        ' Blocks until the window is closed, so the placed buttons stay clickable.
        Application.Run(form)
    End Sub
End Module
