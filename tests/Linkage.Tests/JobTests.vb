Imports System.Drawing
Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32

' One test a job, through Form1 as the program shows it.
Public Class JobTests
    Inherits FormTests

    ''' <summary>
    ''' Checks start-up with the officer card in the slot. The test reads config.json itself so that
    ''' it compares the form against the file rather than against what the form reports. Before any
    ''' sign-in, the form must list exactly one reader, show the host and service in the status
    ''' label, and fill the office code. Its HTTP service must already answer card-info requests.
    ''' </summary>
    <Fact>
    Public Sub StartReadsConfigListsReaderAndListens()
        InsertCard("officer")
        Dim config = JObject.Parse(File.ReadAllText(Path.Combine(Folder, "config.json")))
        Dim form = ShowForm1()
        Assert.Equal(1, form.ComboBox1.Items.Count)
        ' Both combo boxes showing the same text means the single listed reader is the one
        ' selected.
        Assert.Equal(form.ComboBox1.Text, form.ComboBox2.Text)
        Assert.Contains("AMI_HOST=" & config("AMI_HOST").ToString, form.ToolStripStatusLabel1.Text)
        Assert.Contains("AMI_SERVICE=" & config("AMI_SERVICE").ToString, form.ToolStripStatusLabel1.Text)
        Assert.Equal(config("OFFICE_CODE").ToString, form.TextBoxLKOfficeCode.Text)
        ' The "/n" path asks for card info without the photo, so only the PID is checked here.
        Assert.Equal(OfficerPid, Http("/linkage/cardinfo/n")("CardInfo")("Citizenid").ToString)
        ' TrayHidesShowsAndExits clicks this same first menu item to close the form.
        Assert.Equal("Exit", form.NotifyIcon1.ContextMenu.MenuItems(0).Text)
    End Sub

    ''' <summary>
    ''' Button1 signs in with the PIN that InsertCard put on the pad. The checks are length checks,
    ''' because key values change on every sign-in. CID is 16 characters, KEY and TKey are 32 each.
    ''' </summary>
    <Fact>
    Public Sub OfficerSignsInWithCardAndPin()
        InsertCard("officer")
        Dim form = ShowForm1()
        form.Button1.PerformClick()
        Assert.Equal(OfficerPid, form.TextBoxPID.Text.Trim)
        Assert.Equal(16, form.TextBoxCID.Text.Trim.Length)
        Assert.Equal(32, form.TextBoxKEY.Text.Trim.Length)
        Assert.NotEqual("", form.TextBox4.Text.Trim)
        Assert.NotEqual("", form.TextBox5.Text.Trim)
        Assert.Equal(32, form.TextBoxTKey.Text.Trim.Length)
        ' Tkey is Shared, so it outlives a Form1 instance. Other tests either clear it or expect
        ' it empty.
        Assert.Equal(form.TextBoxTKey.Text.Trim, Form1.Tkey)
        Assert.Contains("Authorize LOGIN Success", form.TextBoxOutput.Text)
        Assert.Equal(OfficerPid, Form1.OfficerInfo.Citizenid)
    End Sub

    ''' <summary>
    ''' The "/y" path adds the photo. PhotoRaw must equal the base64 of citizen.png.
    ''' </summary>
    <Fact>
    Public Sub CardInfoWithPhotoReadableByTheAllowedPagesAlone()
        InsertCard("citizen")
        ShowForm1()
        Dim answer = Http("/linkage/cardinfo/y")
        Assert.True(answer("result").ToObject(Of Boolean))
        Assert.Equal(CitizenPid, answer("CardInfo")("Citizenid").ToString)
        Assert.Equal(Photo("citizen"), answer("CardInfo")("PhotoRaw").ToString)

        ' Only the first entry of ALLOWED_ORIGINS is tried.
        Dim allowed = JObject.Parse(File.ReadAllText(Path.Combine(Folder, "config.json")))("ALLOWED_ORIGINS")(0).ToString
        ' A plain WebClient is used instead of Http because the response headers are needed.
        Using page As New WebClient
            For Each origin In {"http://example.org", allowed}
                page.Headers("Origin") = origin
                page.DownloadString("http://localhost:8787/linkage/cardinfo/n")
                ' An unlisted origin gets no CORS header at all (Nothing). The allowed origin is
                ' echoed back exactly.
                Assert.Equal(If(origin = allowed, origin, Nothing), page.ResponseHeaders("Access-Control-Allow-Origin"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The service call must sign in by itself when no token is held. Each item's answer goes under
    ''' a payload key built as OfficeCode-ServiceCode-VersionCode. For example, office 00023,
    ''' service 001, version 01 gives "00023-001-01".
    ''' </summary>
    <Fact>
    Public Sub ServiceByIdSignsInFirstAndAsksTheBrokerPerItem()
        InsertCard("officer")
        Dim form = ShowForm1()
        ' An empty Tkey stands for "not signed in", so the request has to trigger a sign-in.
        Form1.Tkey = ""
        Dim answer = Http("/linkage/service", "{""Id"":""" & CitizenPid & """,""Items"":[" &
            "{""OfficeCode"":""00023"",""VersionCode"":""01"",""ServiceCode"":""001""}," &
            "{""OfficeCode"":""00023"",""VersionCode"":""01"",""ServiceCode"":""038""}]}")
        Assert.True(answer("result").ToObject(Of Boolean))
        Assert.NotEqual("", Form1.Tkey)
        ' The sign-in done inside the request must update both the shared field and the text box.
        Assert.Equal(Form1.Tkey, form.TextBoxTKey.Text.Trim)
        Assert.Equal(OfficerPid, answer("OfficerInfo")("Citizenid").ToString)
        Assert.Equal(CitizenPid, answer("CardInfo")("Citizenid").ToString)
        Assert.Equal(CitizenPid, answer("payload")("00023-001-01")("PID").ToString)
        ' Service 038 returns the card photo under "image" rather than "PID".
        Assert.Equal(Photo("citizen"), answer("payload")("00023-038-01")("image").ToString)
    End Sub

    <Fact>
    Public Sub FacePhotoOfThePidTyped()
        InsertCard("officer")
        Dim form = ShowForm1()
        form.Button1.PerformClick()
        form.TextBoxPIDex.Text = CitizenPid
        form.Button7.PerformClick()
        ' OpenForm returns the first open FormIMG, or Nothing if none is open. A missing form
        ' therefore fails here with a NullReferenceException, not an assert.
        Assert.Equal(New Size(60, 80), OpenForm(Of FormIMG)().PictureBox1.Image.Size)
    End Sub

    ''' <summary>
    ''' Button3 opens Form2 filled from config.json, and ButtonSave writes the file back. The next
    ''' start reads the new value.
    ''' </summary>
    <Fact>
    Public Sub ConfigBrokerSavesConfigForTheNextStart()
        InsertCard("officer")
        Dim configFile = Path.Combine(Folder, "config.json")
        Dim original = File.ReadAllText(configFile)
        Try
            ShowForm1().Button3.PerformClick()
            Dim broker = OpenForm(Of Form2)()
            Assert.Equal(JObject.Parse(original)("AMI_HOST").ToString, broker.TextBoxAmiHost.Text)
            Assert.Equal(JObject.Parse(original)("OFFICE_CODE").ToString, broker.TextBoxOfficeCode.Text)
            broker.TextBoxAmiService.Text = "LINKAGE_TEST"
            broker.ButtonSave.PerformClick()
            ' ShowForm1 drops the default instance, so this is a new Form1 that reads config.json
            ' again.
            Assert.Contains("AMI_SERVICE=LINKAGE_TEST", ShowForm1().ToolStripStatusLabel1.Text)
        Finally
            ' The file is restored even on failure, because the other tests read config.json and
            ' expect its values unchanged.
            File.WriteAllText(configFile, original)
        End Try
    End Sub

    <Fact>
    Public Sub AutoRunRegistersTheProgram()
        ' Under Mono the registry is kept as folders in the home directory. Creating the Run
        ' folder first lets OpenSubKey below find the key.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                               ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/run"))
        InsertCard("officer")
        Dim form = ShowForm1()
        ' A non-null result only proves Button4 showed a message box. AnswerMessageBox clicks its
        ' OK button.
        Assert.NotNull(AnswerMessageBox(Sub() form.Button4.PerformClick()))
        Using run = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            Assert.Equal(Application.ExecutablePath, run.GetValue(Application.ProductName))
            ' The entry is removed so the test leaves no autorun value behind.
            run.DeleteValue(Application.ProductName)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDllOpensTheFolderAndCloses()
        InsertCard("officer")
        Dim form = ShowForm1()
        form.Button2.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub TrayHidesShowsAndExits()
        InsertCard("officer")
        Dim form = ShowForm1()
        ' Minimising: the window manager iconifies the window, and Windows moves it off screen, which raises Move (Mono moves nothing).
        form.WindowState = FormWindowState.Minimized
        Assert.True(WaitFor(Function() form.WindowState = FormWindowState.Minimized))
        ' Moving while minimised is what hides the form, so OnMove is raised by hand.
        Raise(form, "OnMove", EventArgs.Empty)
        Assert.False(form.Visible)
        ' A left double-click on the tray icon must show the form again and restore the Normal
        ' state.
        Raise(form.NotifyIcon1, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Assert.True(form.Visible)
        Assert.True(WaitFor(Function() form.WindowState = FormWindowState.Normal))
        form.NotifyIcon1.ContextMenu.MenuItems(0).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    ''' <summary>
    ''' Calls a protected On* method by name through reflection. If no non-public instance method
    ''' has that name, GetMethod returns Nothing and Invoke throws a NullReferenceException.
    ''' </summary>
    Private Shared Sub Raise(target As Object, method As String, e As EventArgs)
        target.GetType.GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub
End Class
