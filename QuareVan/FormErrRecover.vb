''' <summary>
''' Shown when the mail client cannot be started (error 80080005): tells the user how to recover.
''' One source file, compiled into each part, so that each has its own default instance.
''' </summary>
Public Class FormErrRecover
    Inherits System.Windows.Forms.Form

    Friend WithEvents LabelMessage As New System.Windows.Forms.Label
    Friend WithEvents ButtonOK As New System.Windows.Forms.Button

    Public Sub New()
        Text = "Mail client could not be started"
        ClientSize = New System.Drawing.Size(420, 170)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        LabelMessage.SetBounds(12, 12, 396, 110)
        LabelMessage.Text = "The mail client could not be started (error 80080005). It may be running under another user or with other rights than this program." & vbCrLf & vbCrLf & "Close the mail client, start it again under the same user as this program, then send the mails again."
        ButtonOK.SetBounds(320, 130, 88, 28)
        ButtonOK.Text = "OK"
        ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        AcceptButton = ButtonOK
        Controls.Add(LabelMessage)
        Controls.Add(ButtonOK)
    End Sub
End Class
