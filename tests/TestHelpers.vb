Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit

' The tests share forms, Console.Error and the phone helper's window, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers

    ' A config packet naming one field on one form.
    Function Packet(ByVal sForm As String, ByVal sField As String) As String
        Return "<Config><Window><Form>" & sForm & "</Form><Textbox>" & sField & "</Textbox></Window></Config>"
    End Function

    ' Runs initializeForm with a packet naming the field, and gives the dial button it placed.
    Function DialButton(ByVal form As Form, ByVal field As Control) As Button
        clsInteract.initializeForm(form.Handle, Packet(form.Name, field.Name))
        Return form.Controls.Find("btnDial", True).Single(Function(c) c.Tag Is field)
    End Function

    ' frmContact with the contact grid, rows Home:, Fax:, Mobile: and Work: numbered 5550101 to
    ' 5550104, in a panel of the given name.
    Function ContactForm(ByVal sPanel As String) As Form
        Dim form As New Form With {.Name = "frmContact"}
        Dim panel As New Panel With {.Name = sPanel, .Parent = form, .Size = New Size(250, 150)}
        Dim grid As New DataGridView With {.Name = "dataGridViewContact", .Parent = panel, .ColumnCount = 2}
        grid.Rows.Add("Home:", "5550101")
        grid.Rows.Add("Fax:", "5550102")
        grid.Rows.Add("Mobile:", "5550103")
        grid.Rows.Add("Work:", "5550104")
        Return form
    End Function

    ' Runs the phone helper stand-in while click runs, and gives what it printed.
    Function Dialled(ByVal click As Action) As String
        Dim sWindow As String = Path.Combine(Path.GetTempPath(), "Phone Splash Screen")
        File.Delete(sWindow)
        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "phonehelper")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using helper As Process = Process.Start(start)
            Do Until File.Exists(sWindow) OrElse helper.HasExited
                Threading.Thread.Sleep(10)
            Loop
            click()
            helper.Kill()
            Return helper.StandardOutput.ReadToEnd()
        End Using
    End Function

    ' A new instance of a subclass of baseType from an assembly whose product (what
    ' Control.ProductName reports) is sProduct.
    Function WithProduct(ByVal baseType As Type, ByVal sProduct As String) As Object
        Dim product As New CustomAttributeBuilder(GetType(AssemblyProductAttribute).GetConstructor({GetType(String)}), {sProduct})
        Dim host As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("Host"), AssemblyBuilderAccess.Run, {product})
        Dim subclass As TypeBuilder = host.DefineDynamicModule("Host").DefineType(baseType.Name, TypeAttributes.Public, baseType)
        subclass.DefineDefaultConstructor(MethodAttributes.Public)
        Return Activator.CreateInstance(subclass.CreateType())
    End Function
End Module
