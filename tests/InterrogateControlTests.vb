''' <summary>
''' Checks the XML interrogateControl returns for a text box. It gives the box's name and text, its
''' form's name and caption, and a FullName of panel and box names joined by a dot. The chosen label
''' is lblNear, which ends 10 pixels left of the field on its line, rather than lblFar further left
''' or lblOther lower down. A handle of no control gives an empty string.
''' </summary>
Public Class InterrogateControlTests

    <Fact>
    Public Sub DescribesControlAndNearestLabel()
        Using form As New Form With {.Name = "frmContact", .Text = "Contact"}
            Dim panel1 As New Panel With {.Name = "panel1", .Parent = form, .Size = New Size(250, 150)}
            panel1.Controls.Add(New Label With {.Name = "lblFar", .Text = "Phone", .Bounds = New Rectangle(0, 10, 40, 20)})
            panel1.Controls.Add(New Label With {.Name = "lblNear", .Text = "Tel", .Bounds = New Rectangle(50, 12, 40, 20)})
            panel1.Controls.Add(New Label With {.Name = "lblOther", .Text = "Fax", .Bounds = New Rectangle(60, 40, 30, 20)})
            Dim txtPhone As New TextBox With {.Name = "txtPhone", .Text = "5551234", .Parent = panel1, .Bounds = New Rectangle(100, 10, 100, 20)}

            Dim xml As XElement = XElement.Parse(clsInteract.interrogateControl(txtPhone.Handle, ""))

            Assert.Equal({"txtPhone", "5551234", "frmContact", "Contact", "panel1.txtPhone", "lblNear", "Tel"},
                         {xml.<Name>.Value, xml.<Text>.Value, xml.<Form>.<Name>.Value, xml.<Form>.<Text>.Value, xml.<FullName>.Value, xml.<Label>.<Name>.Value, xml.<Label>.<Text>.Value})
        End Using
        Assert.Equal("", clsInteract.interrogateControl(New IntPtr(12345), ""))
    End Sub
End Class
