' Attaches dial buttons to controls on a form, and describes a control as a packet. initializeForm
' and interrogateControl take a window handle and a packet string. They parse the packet, build an
' instance that holds the control found for that handle, and then call Activate or Interrogate.
' Activate searches the form for named controls through SetControl, and ActivateControl places a
' button beside each one. Contact grids get per-row buttons through ActivateGridView. Every button
' click goes to btnDial_Click, which sends a "Dial(...)" string by WM_COPYDATA. Most methods
' report errors through DealError and then resume at the next statement.
Imports System.Runtime.InteropServices

Imports UCClient

Public Class clsInteract
    Private Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyData) As Boolean

    ''' <summary>
    ''' Laid out as the Win32 COPYDATASTRUCT: a pointer-sized tag, a byte count and a data pointer,
    ''' in this order, because it is passed by reference to SendMessage.
    ''' </summary>
    Private Structure CopyData
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Private m_hWnd As IntPtr
    Private m_Window As Control
    Private m_config As dbPacket

    Private Const WM_COPYDATA As Integer = &H4A

    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer

    ''' <summary>
    ''' Returns NOPACKET for an empty string, otherwise the status from Activate. If parsing fails,
    ''' Resume Next continues with pXML Nothing, so Activate answers NOWINDOW or NOPACKET.
    ''' </summary>
    Shared Function initializeForm(ByVal hWnd As IntPtr, ByVal sPacket As String) As String
        On Error GoTo ErrorHandler
        ' GoTo Start skips the handler on normal entry. After DealError, Resume Next carries on
        ' past the failing statement instead of leaving the method.
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.initializeForm")
        Resume Next
Start:
        If Len(sPacket) = 0 Then Return "NOPACKET"

        Dim pXML As dbPacket
        Dim oInteract As clsInteract

        pXML = UCDatabase.StringToPacket(sPacket)

        oInteract = New clsInteract(hWnd, pXML)
        Return oInteract.Activate(pXML)
    End Function

    ''' <summary>
    ''' Returns the packet from Interrogate as XML text, or "" when it gives Nothing, as it does
    ''' when the handle is not a control of this process.
    ''' </summary>
    Shared Function interrogateControl(ByVal hWnd As IntPtr, ByVal sPacket As String) As String
        Dim pRet As dbPacket
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.interrogateControl")
        Resume Next
Start:
        Dim pXML As dbPacket
        Dim oInteract As clsInteract

        pXML = UCDatabase.StringToPacket(sPacket)
        oInteract = New clsInteract(hWnd, pXML)
        pRet = oInteract.Interrogate()
        If pRet Is Nothing Then Return ""

        Return pRet.OuterXml
    End Function

    Sub New(ByVal hWnd As IntPtr, ByVal Packet As dbPacket)
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.New")
        Resume Next
Start:
        m_hWnd = hWnd
        ' Control.FromHandle gives Nothing for a handle that this process does not own as a
        ' control; Activate and Interrogate check for that.
        m_Window = Control.FromHandle(hWnd)
        m_config = Packet
    End Sub

    ''' <summary>
    ''' Only a Form window is searched. Each subpacket of type WINDOWS, compared case-insensitively,
    ''' whose Form value matches the window name names a control to give a button.
    ''' </summary>
    Function Activate(ByVal Packet As dbPacket) As String
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.Activate")
        Resume Next
Start:
        Dim bFound As Boolean = False
        Dim oFrm As Form
        oFrm = TryCast(m_Window, Form)
        If oFrm Is Nothing Then Return "NOWINDOW"

        If Packet Is Nothing Then Return "NOPACKET"
        For Each x As dbPacket In Packet.SubPackets
            If UCase(x.Value("Type", "WINDOWS")) <> "WINDOWS" Then Continue For
            If UCase(m_Window.Name) = UCase(x.Value("Form")) Then

                If SetControl(m_Window, x.Value("Textbox")) Then
                    bFound = True
                End If
            End If
        Next
        ' SUCCESS if at least one subpacket led to a control, NOCONTROL if none did.
        If bFound Then Return "SUCCESS" Else Return "NOCONTROL"

    End Function

    Sub ActivateControl(ByVal Ctl As Control)
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.ActivateControl")
        Resume Next
Start:
        ' The product names of the control's assembly and its form's assembly choose where the
        ' button goes.
        Dim cProGroup As String = UCase(Ctl.ProductName)
        Dim cProName As String = UCase(Ctl.FindForm.ProductName)
        If TypeOf Ctl Is DataGridView Then
            ActivateGridView(Ctl)
            Return
        End If

        Dim btnDial As New Button
        btnDial.Name = "btnDial"
        btnDial.Size = New Size(21, 21)
        btnDial.Text = ""
        btnDial.Image = My.Resources.Makecall16
        AddHandler btnDial.Click, AddressOf btnDial_Click
        ' Parenting the button to the control's container puts it in the same coordinate space as
        ' Ctl.Left and Ctl.Top. The first case below may move it higher.
        btnDial.Parent = Ctl.Parent
        ' Select Case True takes the first true condition, so the product checks come before the
        ' free-space check.
        Select Case True
            Case cProGroup = "PEACHTREE ACCOUNTING BY SAGE"
                Dim iTop, iLeft, i As Integer
                iTop = Ctl.Top
                iLeft = Ctl.Left + Ctl.Width
                btnDial.Parent = Ctl.Parent
                ' Climbs at most ten levels, adding each container's offset, until the new
                ' parent's name ends in TABPAGECONTROL. For example, a control at Left 100, Width
                ' 50, Top 10 in a panel at (5,20) on that tab control ends at (155,30).
                For i = 1 To 10
                    iTop += btnDial.Parent.Top
                    iLeft += btnDial.Parent.Left
                    btnDial.Parent = btnDial.Parent.Parent
                    If Right(UCase(btnDial.Parent.Name), 14) = "TABPAGECONTROL" Then Exit For
                Next
                btnDial.Location = New Point(iLeft, iTop)
                btnDial.Size = New Size(21, 21)
            Case cProGroup = "ACT!"
                Dim dDpi As Double

                Using g As Graphics = Ctl.FindForm.CreateGraphics()
                    ' The scale factor against 96 dpi is 1.5 at 144 dpi.
                    dDpi = g.DpiX / 96
                End Using

                If UCase(Ctl.Name) = "PHONEMASKEDITBOX" And dDpi <> 1 Then

                    ' For example, Left 200 and Width 100 at scale 1.5 give (300-21-20)/1.5 =
                    ' 172.67, which is rounded to 173 for the Point.
                    btnDial.Location = New Point((Ctl.Left + Ctl.Width - btnDial.Width - 20) / dDpi, Ctl.Top)
                Else
                    btnDial.Location = New Point(Ctl.Left + Ctl.Width - btnDial.Width + 1, Ctl.Top - 3)
                End If
            Case cProName = "MMS.PURCHASELEDGER" Or cProName = "MMS.SALESLEDGER"
                btnDial.Location = New Point(Ctl.Left + Ctl.Width - btnDial.Width + 1, Ctl.Top - 1)
                btnDial.Height = 22
            ' For example, a client width of 300 with Ctl.Right at 290 leaves 10, less than 21, so
            ' the button overlaps the control's right edge instead of sitting outside it.
            Case Ctl.Parent.ClientSize.Width - Ctl.Right < btnDial.Width
                btnDial.Location = New Point(Ctl.Left + Ctl.Width - btnDial.Width + 1, Ctl.Top - 3)
            Case Else
                btnDial.Location = New Point(Ctl.Left + Ctl.Width, Ctl.Top - 1)
        End Select

        ' btnDial_Click reads the number from the control kept in Tag. The next tab index puts the
        ' button right after its control in tab order.
        btnDial.Tag = Ctl
        btnDial.TabIndex = Ctl.TabIndex + 1

        btnDial.Visible = True
        btnDial.BringToFront()
    End Sub

    Shared Sub btnDial_Move(ByVal sender As Object, ByVal e As System.EventArgs)
        sender.BringToFront()
    End Sub
    ''' <summary>
    ''' Only a grid with this name directly inside PANELCONTACT is handled. Its buttons are drawn
    ''' later, on each resize or visibility change.
    ''' </summary>
    Sub ActivateGridView(ByVal dv As DataGridView)
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.ActivateGridView")
        Resume Next
Start:
        'exit if not our grid
        If UCase(dv.Name) <> "DATAGRIDVIEWCONTACT" Then Return
        'exit if the parent isn't "panelContact" - this is to prevent multiple load errors in contacts tab
        If dv.Parent Is Nothing Then Return
        If UCase(dv.Parent.Name) <> "PANELCONTACT" Then Return
        AddHandler dv.Resize, AddressOf ActivateGridView2
        AddHandler dv.VisibleChanged, AddressOf ActivateGridView2
    End Sub

    Sub ActivateGridView2(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.ActivateGridView2")
        Resume Next
Start:
        Dim dv As DataGridView = sender

        'remove all previous buttons from gridview
        For i As Integer = 1 To 10
            ' Removing while enumerating would break the enumeration, so each pass removes one
            ' button and restarts. At most ten buttons are cleared per call.
            For Each oCtl In dv.Controls
                If TypeOf oCtl Is Button Then
                    dv.Controls.Remove(oCtl)
                    oCtl.Dispose()
                    Exit For
                End If
            Next
        Next

        'for each record up to 3 draw a button
        If dv.Rows.Count < 1 Then Return
        ' Covers at most the first three rows. For example, two rows give i from 0 to 1.
        For i As Integer = 0 To Math.Min(2, dv.Rows.Count - 1)
            Dim rw As DataGridViewRow = dv.Rows(i)
            Dim oCell As DataGridViewCell
            oCell = rw.Cells(0)
            ' The first cell is written back in upper case, so the label match below ignores case.
            oCell.Value = UCase(oCell.Value)
            Select Case rw.Cells(0).Value
                Case "HOME:", "WORK:", "MOBILE:"
                    Dim btnDial As New Button
                    btnDial.Size = New Size(21, 21)
                    btnDial.Text = ""
                    btnDial.Image = My.Resources.Makecall16
                    AddHandler btnDial.Click, AddressOf btnDial_Click
                    ' Placed at the grid's right edge, one row height per index. For example, a
                    ' row height of 22 at i = 2 gives y = 44.
                    btnDial.Location = New Point(dv.Width - btnDial.Width, rw.Height * i)
                    ' The second cell holds the number. As a DataGridViewTextBoxCell, it is read
                    ' through Value in the click handler.
                    btnDial.Tag = dv.Rows(i).Cells(1)
                    btnDial.TabIndex = dv.TabIndex + 1
                    btnDial.Parent = dv
                    btnDial.Visible = True
                    btnDial.BringToFront()
            End Select
        Next
    End Sub

    Function SetControl(ByVal comp As Control, ByVal sCtlName As String) As Boolean
        Dim bFound As Boolean
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.SetControl")
        Resume Next
Start:

        sCtlName = UCase(sCtlName)

        ' Depth-first search. A match among direct children returns at once. A match deeper
        ' down sets bFound, but the loop goes on, so same-named controls in other branches can
        ' also get buttons. A copy is walked, as a button placed on an ancestor joins a
        ' collection that is being walked.
        For Each oCtl As Control In comp.Controls.Cast(Of Control).ToArray()
            If UCase(oCtl.Name) = sCtlName Then
                ActivateControl(oCtl)
                Return True
            End If
            If oCtl.Controls.Count > 0 Then
                If SetControl(oCtl, sCtlName) = True Then
                    bFound = True
                End If
            End If
        Next

        Return bFound
    End Function

    ''' <summary>
    ''' Describes m_Window: its name and text, a dotted path of ancestors below the form, and the
    ''' form's name, text and product. For a text box or combo box, it also adds the nearest label
    ''' to its left.
    ''' </summary>
    Function Interrogate() As dbPacket
        On Error GoTo ErrorHandler
        GoTo Start
ErrorHandler: DealError(Err().Description & "  @  clsInteract.Interrogate")
        Resume Next
Start:

        Dim sPath As String = ""
        Dim pParent As Control
        Dim pForm As Form = Nothing
        Dim pctlXML As New dbPacket
        Dim pLabel As Control = Nothing
        If m_Window Is Nothing Then Return Nothing

        sPath = m_Window.Name
        pctlXML.Value("Name") = m_Window.Name
        pctlXML.Value("Text") = m_Window.Text
        pParent = m_Window.Parent
        ' For example, txtPhone in panel pnl on form frmMain gives FullName "pnl.txtPhone".
        ' Without a Form ancestor, the path holds every ancestor and no Form keys are set.
        Do While pParent IsNot Nothing
            If TypeOf pParent Is Form Then
                pForm = pParent
                pctlXML.Value("Form\Name") = pForm.Name
                pctlXML.Value("Form\Text") = pForm.Text
                pctlXML.Value("Application\Name") = pForm.ProductName
                Exit Do
            End If
            sPath = pParent.Name & "." & sPath
            pParent = pParent.Parent
        Loop
        pctlXML.Value("FullName") = sPath

        ' Among sibling labels lying left of the control and overlapping it vertically, the one
        ' with the largest Left is kept, being the closest on that side.
        If pForm IsNot Nothing And (TypeOf m_Window Is TextBox Or TypeOf m_Window Is ComboBox) Then
            For Each oCtl As Control In m_Window.Parent.Controls
                If TypeOf oCtl Is Label Then
                    If oCtl.Left < m_Window.Left Then
                        If oCtl.Bottom > m_Window.Top And oCtl.Top < m_Window.Bottom Then
                            If pLabel Is Nothing Then
                                pLabel = oCtl
                            Else
                                If oCtl.Left > pLabel.Left Then pLabel = oCtl
                            End If
                        End If
                    End If
                End If
            Next
            If pLabel IsNot Nothing Then
                pctlXML.Value("Label\Name") = pLabel.Name
                pctlXML.Value("Label\Text") = pLabel.Text
            End If
        End If
        Return pctlXML
    End Function

    ''' <summary>
    ''' Shared, so both ActivateControl and ActivateGridView2 can hook it. Tag is read late-bound as
    ''' a grid cell (Value) or a control (Text), and errors are skipped by On Error Resume Next.
    ''' </summary>
    Public Shared Sub btnDial_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next
        Dim sText As String
        Dim hWnd As Integer
        Dim procid As Integer
        Dim cpyData As CopyData

        If TypeOf sender.tag Is DataGridViewTextBoxCell Then
            sText = "Dial(" & sender.Tag.value & ")"
        Else
            sText = "Dial(" & sender.Tag.text & ")"
        End If
        If sender.tag.parent IsNot Nothing Then
            Dim oParent As Control = sender.tag.parent
            ' The list is wrapped in commas and searched for ",name,", so only a whole product
            ' name matches, without regard to case.
            If InStr(",MMS.PURCHASELEDGER,MMS.SALESLEDGER,", "," & sender.tag.FindForm.productName & ",", CompareMethod.Text) > 0 Then
                ' Sibling controls are found by swapping "Number" in the tag's name. For example,
                ' txtPhoneNumber uses txtPhoneCountryCode and txtPhoneAreaCode, so parts 1, 2 and
                ' 3 give "Dial(+123)".
                sText = "Dial(+" & oParent.Controls.Item(Replace(sender.tag.name, "Number", "CountryCode")).Text & oParent.Controls.Item(Replace(sender.tag.name, "Number", "AreaCode")).Text & sender.tag.text & ")"
            End If
        End If

        hWnd = FindWindow(0, "Phone Splash Screen")
        If hWnd = 0 Then
            Exit Sub
        End If
        GetWindowThreadProcessId(hWnd, procid)
        If procid = 0 Then
            Exit Sub
        End If

        cpyData.dwData = procid
        ' The buffer lives only through the synchronous SendMessage, which returns after the
        ' target has read it.
        cpyData.lpData = Marshal.StringToHGlobalAuto(sText)
        cpyData.cbData = sText.Length * Marshal.SystemDefaultCharSize
        SendMessage(hWnd, WM_COPYDATA, procid, cpyData)
        Marshal.FreeHGlobal(cpyData.lpData)

    End Sub
End Class
