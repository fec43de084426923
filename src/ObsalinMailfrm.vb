''' <summary>
''' A form whose MailAbort button disables itself when clicked, so later clicks do nothing; its Load
''' handler is empty.
''' </summary>
Friend Class OBSALINMailFrm

    Private Sub MailAbort_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MailAbort.Click
        MailAbort.Enabled = False
    End Sub

    Private Sub OBSALINMailFrm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
