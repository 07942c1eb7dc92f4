' Shows a modal message box whose owner is a raw window handle wrapped by WindowHandleWrapper. The
' text constructor fixes the icon, the buttons and the default button. Show picks the owner window
' at call time, displays the stored text and returns the button the user chose.
Imports System.Windows.Forms

Partial Friend NotInheritable Class MessageDialog
    Inherits System.ComponentModel.Component

    Private buttons As MessageBoxButtons
    Private components As System.ComponentModel.Container
    Private defaultButton As MessageBoxDefaultButton
    Private messageText As String
    Private captionText As String
    Private icon As MessageBoxIcon

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        GOLIATH()
        icon = MessageBoxIcon.Exclamation
        buttons = CType(GetNumber(48), MessageBoxButtons)
        defaultButton = CType(GetNumber(23), MessageBoxDefaultButton)
        components = Nothing
        messageText = text
    End Sub

    Private Sub GOLIATH()
    End Sub

    ''' <summary>
    ''' Shows the message owned by the foreground window, or by the desktop when no window
    ''' has focus.
    ''' </summary>
    Public Function Show() As DialogResult
        Dim ownerHandle As IntPtr = WindowHandleWrapper.GetForegroundWindow()
        If ownerHandle = IntPtr.Zero Then ownerHandle = WindowHandleWrapper.GetDesktopWindow()
        Return MessageBox.Show(New WindowHandleWrapper(ownerHandle), messageText, captionText, buttons, icon, defaultButton)
    End Function

End Class
