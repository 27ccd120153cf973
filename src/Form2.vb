Imports System.IO
Imports Newtonsoft.Json.Linq

' Config Broker: AMI_HOST, AMI_SERVICE and OFFICE_CODE of config.json beside the program; Form1 reads them at its next start.
Public Class Form2
    ''' <summary>
    ''' The path is built from the executable's folder, not the working directory, so the same
    ''' config.json is used however the program is started.
    ''' </summary>
    Private ReadOnly configFile As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "config.json")

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim config = JObject.Parse(File.ReadAllText(configFile))
        TextBoxAmiHost.Text = config("AMI_HOST")
        TextBoxAmiService.Text = config("AMI_SERVICE")
        TextBoxOfficeCode.Text = config("OFFICE_CODE")
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        ' The file is read again and only these three keys are replaced, so any other keys in
        ' config.json survive the save.
        Dim config = JObject.Parse(File.ReadAllText(configFile))
        config("AMI_HOST") = TextBoxAmiHost.Text.Trim
        config("AMI_SERVICE") = TextBoxAmiService.Text.Trim
        config("OFFICE_CODE") = TextBoxOfficeCode.Text.Trim
        ' JObject.ToString writes the JSON indented.
        File.WriteAllText(configFile, config.ToString)
        Me.Close()
    End Sub
End Class
