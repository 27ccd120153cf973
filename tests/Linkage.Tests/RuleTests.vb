' The rules and error paths that the jobs rest on.
Public Class RuleTests
    Inherits FormTests

    ''' <summary>
    ''' Compared verbatim with the "message" field of failed HTTP answers.
    ''' </summary>
    Private Const NoCardMessage As String = "ไม่สามารถดึงข้อมูลจากบัตรได้กรุณาเสียบบัตร"

    ''' <summary>
    ''' Clearing STUB_CARD leaves no reader at all, not just an empty slot. Show must report it in a
    ''' message box and dispose the form.
    ''' </summary>
    <Fact>
    Public Sub Start_WithoutReaderSaysSoAndCloses()
        Environment.SetEnvironmentVariable("STUB_CARD", Nothing)
        Dim form As New Form1()
        Assert.Equal("ไม่พบเครื่องอ่านบัตร", AnswerMessageBox(Sub() form.Show()))
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub SignIn_WrongPinOrNoCardGivesNoKeys()
        ' The PIN 0000 does not match, and the output must report two tries left.
        InsertCard("officer", "0000")
        Dim form = ShowForm1()
        form.Button1.PerformClick()
        Assert.Contains("PIN Incorrect try = 2", form.TextBoxOutput.Text)
        Assert.Equal("", form.TextBox4.Text.Trim)
        Assert.DoesNotContain("Authorize LOGIN Success", form.TextBoxOutput.Text)
        Assert.Equal("", form.TextBoxTKey.Text.Trim)
        ' Tkey is checked as well because it is Shared, so a value from an earlier test would
        ' otherwise go unnoticed.
        Assert.Equal("", Form1.Tkey)

        InsertCard(Nothing)
        form = ShowForm1()
        form.Button1.PerformClick()
        Assert.Equal("", form.TextBoxPID.Text.Trim)
        Assert.Equal("", form.TextBoxKEY.Text.Trim)
        Assert.Equal("", form.TextBoxTKey.Text.Trim)
        ' With the slot empty, sign-in fills nothing. Button1 stays enabled so the user can retry.
        Assert.True(form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub CardInfo_WithoutPhotoAndWithoutCard()
        InsertCard("officer")
        ShowForm1()
        Dim answer = Http("/linkage/cardinfo/n")
        Assert.Equal(OfficerPid, answer("CardInfo")("Citizenid").ToString)
        ' The "/n" answer leaves PhotoRaw out entirely instead of sending it empty.
        Assert.Null(answer("CardInfo")("PhotoRaw"))

        ' The slot is emptied while the form is still running. The service re-reads the slot on
        ' each request instead of keeping the earlier card.
        InsertCard(Nothing)
        answer = Http("/linkage/cardinfo/y")
        Assert.False(answer("result").ToObject(Of Boolean))
        Assert.Equal(NoCardMessage, answer("message").ToString)
    End Sub

    ''' <summary>
    ''' The officer signs in, then the citizen card replaces it. A request without "Id" reads
    ''' whatever card is in the slot. With "Photo" set, PhotoRaw is added to CardInfo.
    ''' </summary>
    <Fact>
    Public Sub Service_ByCardReadsTheCitizensCardAndNeedsOne()
        InsertCard("officer")
        ShowForm1().Button1.PerformClick()
        InsertCard("citizen")
        Const request = "{""Photo"":true,""Items"":[{""OfficeCode"":""00023"",""VersionCode"":""01"",""ServiceCode"":""001""}]}"
        Dim answer = Http("/linkage/service", request)
        Assert.Equal(OfficerPid, answer("OfficerInfo")("Citizenid").ToString)
        Assert.Equal("มาลี", answer("CardInfo")("Th_Firstname").ToString)
        Assert.Equal(Photo("citizen"), answer("CardInfo")("PhotoRaw").ToString)
        Assert.Equal(CitizenPid, answer("payload")("00023-001-01")("PID").ToString)

        InsertCard(Nothing)
        answer = Http("/linkage/service", request)
        Assert.False(answer("result").ToObject(Of Boolean))
        Assert.Equal(NoCardMessage, answer("message").ToString)
    End Sub

    ''' <summary>
    ''' Button7 before sign-in must be refused with a message box, and no FormIMG may open.
    ''' </summary>
    <Fact>
    Public Sub FacePhoto_BeforeSignInIsRefused()
        InsertCard("officer")
        Dim form = ShowForm1()
        form.TextBoxPIDex.Text = CitizenPid
        Assert.NotNull(AnswerMessageBox(Sub() form.Button7.PerformClick()))
        Assert.DoesNotContain("ReturnStatus: 00000", form.TextBoxOutput.Text)
        Assert.Null(OpenForm(Of FormIMG)())
    End Sub
End Class
