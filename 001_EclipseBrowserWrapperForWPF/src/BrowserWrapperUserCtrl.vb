' Hosts the browser in a WinForms user control and calls the C runtime's floating-point reset at
' the start of every member, the load handler and each window message, so the reset runs whenever
' control passes through this control. SetSize turns edge coordinates into a size, and ShowControl
' and HideControl change visibility only when it differs.
Imports System.Runtime.InteropServices
Imports EclipseBrowserWPF.EclipseBrowser

Public Class BrowserWrapperUserCtrl
    'Workaround for CEF bug forcing the declaration of _fpreset() function within
    '.NET environments rather than using the _fpreset() within the CRT library
    <DllImport("msvcr120.dll", EntryPoint:="_fpreset", CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function _fpreset() As Integer
    End Function

    Public ReadOnly Property Browser As Browser
        Get
            _fpreset()
            ' The hosted child is returned as Browser; a child of any other type fails the
            ' conversion at run time.
            Return BrowserElementHost.Child
        End Get
    End Property

    Public Sub SetSize(left As Integer, top As Integer, right As Integer, bottom As Integer)
        _fpreset()
        ' Example: SetSize(10, 20, 110, 70) places the control at (10, 20) with width 100 and
        ' height 50.
        Me.SetBounds(left, top, right - left, bottom - top)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        _fpreset()
        MyBase.WndProc(m)
    End Sub

    Private Sub BrowserWrapperUserCtrl_Load(sender As Object, e As EventArgs) Handles Me.Load
        _fpreset()
    End Sub

    Public Sub ShowControl()
        _fpreset()
        If Not Me.Visible Then
            Me.Show()
        End If
    End Sub

    Public Sub HideControl()
        _fpreset()
        If Me.Visible Then
            Me.Hide()
        End If
    End Sub
End Class
