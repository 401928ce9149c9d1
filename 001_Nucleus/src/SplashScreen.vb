''' <summary>
''' The start-up window of the program: its name, version and the step of the start-up in
''' progress (<see cref="SetProgress"/>). Opened by itself with <see cref="ShowAbout"/>, the same
''' window is the About box, with the versions of the program's parts.
''' </summary>
Public Class SplashScreen
    Inherits Form

    Private ReadOnly _info As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)}
    Private ReadOnly _progress As New Label With {.Dock = DockStyle.Bottom, .Height = 60, .TextAlign = ContentAlignment.MiddleCenter}

    ''' <summary>Builds the window: a (blank) logo, the program's name and version, the progress line.</summary>
    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        BackColor = Color.White
        ClientSize = New Size(460, 280)
        Dim sw = Global.telroZo.Nucleus.NucleusApplication.NucleusApp.SWInfo
        If String.IsNullOrEmpty(sw) Then sw = $"{My.Application.Info.Title} {My.Application.Info.Version}"
        _info.Text = sw & vbCrLf & My.Application.Info.Copyright
        Dim logo As New PictureBox With {.Dock = DockStyle.Top, .Height = 80, .SizeMode = PictureBoxSizeMode.CenterImage, .Image = New Bitmap(64, 64)}
        Controls.AddRange(New Control() {_info, _progress, logo})
    End Sub

    ''' <summary>Shows the step of the start-up in progress and paints it at once.</summary>
    Public Sub SetProgress(text As String)
        _progress.Text = text
        Refresh()
    End Sub

    ''' <summary>Shows the window as the About box with the versions of the signing module, the common modules and the EESZT module.</summary>
    Public Sub ShowAbout(signDllVersion As String, commonBinVersion As String, eesztDllVersion As String)
        Text = "Névjegy"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False : MaximizeBox = False
        _progress.Text = $"Aláíró modul: {signDllVersion}{vbCrLf}Közös modulok: {commonBinVersion}{vbCrLf}EESZT modul: {eesztDllVersion}"
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Controls.Add(ok)
        AcceptButton = ok : CancelButton = ok
        ShowDialog()
    End Sub

End Class
