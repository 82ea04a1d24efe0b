' Turns a 22x22 button into a one-click dialer. A click wraps the text of the control held in Tag
' as "Dial(text)". It finds the window titled "Phone Splash Screen" and sends the string to it
' with WM_COPYDATA. It does nothing when Tag is empty, the window is missing or its process id is
' zero.
Imports System.Runtime.InteropServices

Public Class btnDial
    Inherits Button

    Private Structure CopyData
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Private Const WM_COPYDATA As Integer = &H4A
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer
    Private Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyData) As Boolean

    Sub New()
        MyBase.New()
        Me.Size = New Size(22, 22)
        Me.Text = ""
        Me.Image = My.Resources.Makecall16

    End Sub

    Private Sub btnDial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        On Error Resume Next
        Dim sText As String
        Dim hWnd As Integer
        Dim procid As Integer
        Dim cpyData As CopyData

        ' Tag is read late-bound, so whatever it holds must expose a text member; an empty Tag
        ' leaves sText Nothing and ends the click.
        If Me.Tag IsNot Nothing Then sText = "Dial(" & Me.Tag.text & ")"
        If sText Is Nothing Then Exit Sub

        hWnd = FindWindow(0, "Phone Splash Screen")
        If hWnd = 0 Then Exit Sub


        GetWindowThreadProcessId(hWnd, procid)
        If procid = 0 Then Exit Sub


        cpyData.dwData = procid
        ' The string is copied to unmanaged memory for the message. SendMessage returns only after
        ' the target has handled it, so freeing the buffer right after is in order.
        cpyData.lpData = Marshal.StringToHGlobalAuto(sText)
        cpyData.cbData = sText.Length * Marshal.SystemDefaultCharSize
        SendMessage(hWnd, WM_COPYDATA, procid, cpyData)
        Marshal.FreeHGlobal(cpyData.lpData)

    End Sub

End Class
