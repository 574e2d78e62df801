''' <summary>
''' Modal About dialog with the program's name and the running version.
''' </summary>
Friend Class AboutForm
    Inherits Form

    Friend Sub New()

        Dim assemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Text = "About RX888toRSS"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(300, 130)
        Dim lblName As New Label With {.AutoSize = True, .Location = New Point(20, 18),
            .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .Text = "RX888toRSS"}
        Dim lblVersion As New Label With {.AutoSize = True, .Location = New Point(20, 50),
            .Text = $"Version {assemblyVersion.Major}.{assemblyVersion.Minor}.{assemblyVersion.Build}"}
        ' DialogResult.OK makes a click close the modal dialog with that result, and AcceptButton
        ' lets Enter do the same.
        Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK,
            .Location = New Point(200, 88), .Size = New Size(80, 28)}
        Controls.AddRange(New Control() {lblName, lblVersion, btnOk})
        AcceptButton = btnOk

    End Sub

End Class
