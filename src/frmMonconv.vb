''' <summary>The Monconv dialog: OK converts the active document, Cancel leaves it as it is.</summary>
Public Class frmMonconv
    Inherits Form

    Public Sub New()
        Dim lblInfo As New Label With {.Text = "Convert the active document to UTF-8 using Monconv?", .AutoSize = True, .Left = 12, .Top = 12}
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 12, .Top = 44}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = 96, .Top = 44}
        Text = "Monconv 1.1 for MS office!"
        Width = 360
        Height = 120
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange({lblInfo, btnOK, btnCancel})
    End Sub
End Class
