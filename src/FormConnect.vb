''' <summary>
''' Asks for the server, the port and the slow connection, and hands them to FormMain on OK.
''' </summary>
Public Class FormConnect
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBoxServer As New TextBox With {.Location = New Point(100, 12), .Width = 200}
    Friend WithEvents TextBoxPort As New TextBox With {.Location = New Point(100, 40), .Width = 60}
    Friend WithEvents CheckBoxSlow As New CheckBox With {.Location = New Point(100, 68), .Width = 200, .Text = "&Slow connection"}
    Friend WithEvents ButtonOK As New Button With {.Location = New Point(144, 100), .Text = "OK", .DialogResult = DialogResult.OK}
    Friend WithEvents ButtonCancel As New Button With {.Location = New Point(225, 100), .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Connect"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(312, 135)
        Controls.Add(New Label With {.Location = New Point(12, 15), .AutoSize = True, .Text = "S&erver:"})
        Controls.Add(TextBoxServer)
        Controls.Add(New Label With {.Location = New Point(12, 43), .AutoSize = True, .Text = "&Port:"})
        Controls.AddRange({TextBoxPort, CheckBoxSlow, ButtonOK, ButtonCancel})
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
    End Sub

    ''' <summary>
    ''' The boxes are refilled from FormMain's current values on every load, so a reopened dialog
    ''' shows the last accepted settings, and the port shows as a number (0 after an entry that did
    ''' not parse).
    ''' </summary>
    Private Sub FormConnect_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBoxServer.Text = FormMain.connectServer
        TextBoxPort.Text = FormMain.connectPort
        CheckBoxSlow.Checked = FormMain.connectSlow
    End Sub

    ''' <summary>
    ''' This runs before the dialog closes through the button's DialogResult. Cancel or Esc skips
    ''' it, so FormMain's values stay unchanged.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' A port that is not a number gives 0.
        Dim port As Integer
        ' The result of TryParse is not checked and no range is applied. " 23 " gives 23, since
        ' surrounding spaces are allowed. "70000" or "-5" are stored as they are, and a number
        ' past Integer's range also gives 0.
        Integer.TryParse(TextBoxPort.Text, port)
        FormMain.connectServer = TextBoxServer.Text.Trim()
        FormMain.connectPort = port
        FormMain.connectSlow = CheckBoxSlow.Checked
    End Sub
End Class
