''' <summary>
''' A form class whose two handlers, for the msg control's size change and for the form's resize,
''' are empty.
''' </summary>
Public Class InfoForm

    Private Sub msg_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles msg.SizeChanged

    End Sub

    Private Sub InfoForm_Resize( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

End Class
