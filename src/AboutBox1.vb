''' <summary>
''' Shows the program's name, version and description from the assembly.
''' </summary>
Public Class AboutBox1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Text = "About " & My.Application.Info.Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(300, 120)
        Dim info As New Label With {.Location = New Point(12, 12), .Size = New Size(276, 60)}
        ' My.Application.Info reads the assembly attributes, and Version.ToString gives all four
        ' parts, so an assembly version of 1.2 shows as 1.2.0.0.
        info.Text = My.Application.Info.Title & vbCrLf & "Version " & My.Application.Info.Version.ToString & vbCrLf & My.Application.Info.Description
        Dim buttonOK As New Button With {.Location = New Point(213, 85), .Text = "OK", .DialogResult = DialogResult.OK}
        Controls.AddRange({info, buttonOK})
        ' Enter and Esc both press the one button, and its DialogResult closes a modally shown box
        ' with OK either way.
        AcceptButton = buttonOK
        CancelButton = buttonOK
    End Sub
End Class
