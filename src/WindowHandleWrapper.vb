' Wraps a raw window handle as an IWin32Window so MessageBox can take it as owner. Two user32
' functions are declared here to supply such handles; their bodies are empty because DllImport
' forwards each call to the native export.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Friend Class WindowHandleWrapper
    Implements IWin32Window

    Private handleValue As IntPtr

    <DllImport("user32.dll", EntryPoint:="GetDesktopWindow")>
    Public Shared Function GetDesktopWindow() As IntPtr
    End Function

    <DllImport("User32.dll", EntryPoint:="GetForegroundWindow")>
    Public Shared Function GetForegroundWindow() As IntPtr
    End Function

    Public Sub New(ByVal windowHandle As IntPtr)
        handleValue = windowHandle
    End Sub

    Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
        Get
            Return handleValue
        End Get
    End Property

End Class
