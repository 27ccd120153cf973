Imports System.Net
Imports System.Reflection

' What the tests share: the stand-in reader's slot, Form1 as the program shows it, its message boxes and its HTTP service.
Friend Module TestSupport
    Public Const OfficerPid As String = "3100500123458"
    Public Const CitizenPid As String = "1101700987655"
    Public Const OfficerPin As String = "1234"
    Public ReadOnly Folder As String = Path.GetDirectoryName(GetType(TestSupport).Assembly.Location)

    ' Puts officer.card or citizen.card into the reader's slot (Nothing: empty slot) and types the PIN on its pad.
    Public Sub InsertCard(card As String, Optional pin As String = OfficerPin)
        Dim slot = Path.Combine(Folder, "cards", "reader.card")
        Environment.SetEnvironmentVariable("STUB_CARD", slot)
        Environment.SetEnvironmentVariable("STUB_PIN", pin)
        File.Delete(slot)
        If card IsNot Nothing Then File.Copy(Path.Combine(Folder, "cards", card & ".card"), slot)
    End Sub

    ' A new start of the program's main form: Form1's default instance on this thread, as the program shows it.
    Public Function ShowForm1() As Form1
        Global.Linkage.My.MyProject.Forms.Form1 = Nothing
        Dim form = Global.Linkage.My.MyProject.Forms.Form1
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ' Runs the action and answers the message box it shows with OK, as a user would; returns the box's text.
    Public Function AnswerMessageBox(action As Action) As String
        Dim text As String = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
                        text = CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                        CType(box.GetType.GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box), Button())(0).PerformClick()
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return text
    End Function

    ' Lets the window system answer (the window manager minimises asynchronously) until the condition holds, at most 5 s.
    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim until = DateTime.Now.AddSeconds(5)
        Do Until condition() OrElse DateTime.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T).FirstOrDefault
    End Function

    ' A call to the program's HTTP service on localhost:8787, with this thread's forms kept answering meanwhile.
    Public Function Http(path As String, Optional body As String = Nothing) As JObject
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            If body IsNot Nothing Then client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Dim answer = Task.Run(Function() If(body Is Nothing, client.DownloadString("http://localhost:8787" & path),
                                                client.UploadString("http://localhost:8787" & path, body)))
            Assert.True(WaitFor(Function() answer.IsCompleted))
            Return JObject.Parse(answer.Result)
        End Using
    End Function

    Public Function Photo(card As String) As String
        Return Convert.ToBase64String(File.ReadAllBytes(Path.Combine(Folder, "cards", card & ".png")))
    End Function
End Module

' Each test closes the forms it leaves open.
Public MustInherit Class FormTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In Application.OpenForms.Cast(Of Form).ToList
            form.Dispose()
        Next
    End Sub
End Class
