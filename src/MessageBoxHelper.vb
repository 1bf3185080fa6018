''' <summary>
''' Shows a message box owned by a form. When called from another thread, it calls itself again
''' through the form's Invoke, so the dialog opens on the form's UI thread and the caller still gets
''' the DialogResult. A null owner throws ArgumentNullException.
''' </summary>
Public Class MessageBoxHelper
    Public Shared Function Show(owner As Form, message As String, title As String, buttons As MessageBoxButtons, msgboxicn As MessageBoxIcon) As DialogResult
        If owner Is Nothing Then
            Throw New ArgumentNullException("owner", "Owner form cannot be null.")
        End If

        If owner.InvokeRequired Then
            Return CType(owner.Invoke(New Func(Of Form, String, String, MessageBoxButtons, MessageBoxIcon, DialogResult)(AddressOf Show), owner, message, title, buttons, msgboxicn), DialogResult)
        Else
            Return MessageBox.Show(owner, message, title, buttons, msgboxicn)
        End If
    End Function
End Class
