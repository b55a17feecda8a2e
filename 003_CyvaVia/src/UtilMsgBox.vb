''' <summary>
''' The supervisor's message boxes (Windows Forms, which also work under Mono).
''' </summary>
Public Class UtilMsgBox

    Private Const TITULO As String = "Lansaro"

    Public Shared Sub ExibaMsgAdvertencia(ByVal Mensagem As String)
        System.Windows.Forms.MessageBox.Show(Mensagem, TITULO, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
    End Sub

    Public Shared Sub ExibaMsgSucesso(ByVal Mensagem As String)
        System.Windows.Forms.MessageBox.Show(Mensagem, TITULO, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

End Class
