' Stand-in for AMI, the client library of the AMI server (the data broker named by AMI_HOST and
' AMI_SERVICE), and a plain stand-in of that server in one: the requests are answered here, in this
' process, without a network. The people it knows are the .card files of the cards folder beside the
' program. An answer is action code (4) + return status (5, "00000" is success) + payload.

Imports Newtonsoft.Json

Public Class AMI
    Public Const ST_OK As Integer = 0
    Public Const ST_NOT_CONFIGURED As Integer = 101
    Public Const ST_BAD_REQUEST As Integer = 102
    Public Const ST_BUFFER_TOO_SMALL As Integer = 103
    Public Const ST_NOT_FOUND As Integer = 104

    Public Const RS_OK As String = "00000"
    Public Const RS_NOT_CARD_OWNER As String = "10001"
    Public Const RS_UNKNOWN_XKEY As String = "10002"
    Public Const RS_UNKNOWN_TKEY As String = "10003"
    Public Const RS_UNKNOWN_PID As String = "10004"
    Public Const RS_WRONG_ENVELOPE As String = "10005"

    Private Shared ReadOnly xKeys As New Dictionary(Of String, String)
    Private Shared ReadOnly tKeys As New HashSet(Of String)
    Private Shared ReadOnly random As New Random()

    Public Structure GetPOP
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Reqno As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=9)> Public ReqId As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public ReqPw As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=48)> Public ReqKey As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public ReplyCode As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public ReqLevel As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=61)> Public ActiveField As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public ReqPID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public ReqCID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public ReqXXX As Byte()
    End Structure

    Public Structure ReplyPOP
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)> Public PID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public FNAME As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public LNAME As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=400)> Public HDesc As Byte()
    End Structure

    Public Class AMI_STATUS
        Public Function GetStatus3Description(status As Integer) As String
            Select Case status
                Case ST_OK : Return "Success"
                Case ST_NOT_CONFIGURED : Return "AMI_HOST or AMI_SERVICE is not set"
                Case ST_BAD_REQUEST : Return "Unknown or malformed request"
                Case ST_BUFFER_TOO_SMALL : Return "Answer larger than the buffer"
                Case ST_NOT_FOUND : Return "Person not found"
                Case Else : Return "Unknown status " & status.ToString
            End Select
        End Function

        Public Function GetReturnStatus5(code As Long) As String
            Select Case code.ToString("00000")
                Case RS_OK : Return "Success"
                Case RS_NOT_CARD_OWNER : Return "The card is not that person's"
                Case RS_UNKNOWN_XKEY : Return "XKey not given to that person"
                Case RS_UNKNOWN_TKEY : Return "Not signed in (unknown TKey)"
                Case RS_UNKNOWN_PID : Return "Person not found"
                Case RS_WRONG_ENVELOPE : Return "Envelope not the card's answer to the XKey after a verified PIN"
                Case Else : Return "Unknown return status " & code.ToString
            End Select
        End Function
    End Class

    ' An answer: action code (4), return status (5), then the payload without its trailing NULs.
    Public Class Recive
        Public ReadOnly ReActioCode4 As String
        Public ReadOnly ReturnStatus5 As String
        Protected ReadOnly Payload As String
        Public Sub New(b As Byte())
            Dim text = Encoding.Default.GetString(b).TrimEnd(ChrW(0))
            ReActioCode4 = Left(text, 4)
            ReturnStatus5 = Mid(text, 5, 5)
            Payload = Mid(text, 10)
        End Sub
    End Class

    Public Class Recive9080
        Inherits Recive
        Public ReadOnly XKey32 As String
        Public Sub New(b As Byte())
            MyBase.New(b)
            XKey32 = Left(Payload, 32)
        End Sub
    End Class

    Public Class Recive9081
        Inherits Recive
        Public ReadOnly TKey32 As String
        Public Sub New(b As Byte())
            MyBase.New(b)
            TKey32 = Left(Payload, 32)
        End Sub
    End Class

    Public Class Recive5090
        Inherits Recive
        Public Sub New(b As Byte())
            MyBase.New(b)
        End Sub
    End Class

    Public Class Recive5000
        Inherits Recive
        Public ReadOnly DataJSON As String
        Public Sub New(b As Byte())
            MyBase.New(b)
            DataJSON = Payload
        End Sub
    End Class

    ' The stand-in server keeps no sessions.
    Public Shared Function AMI_SESSION(sid As String, length As Integer) As Integer
        Return 0
    End Function

    ' A text request; the answer is written into the caller's buffer of outSize bytes.
    Public Shared Function AMI_REQUEST(serviceName As String, request As String, requestLength As Integer, answer As IntPtr, outSize As Integer, ByRef size As Integer, timeOut As Integer, ByRef status As Integer) As Integer
        If Not Configured(status) Then Return -1
        Dim reply = Serve(Left(request, requestLength))
        If reply Is Nothing Then Return Fail(status, ST_BAD_REQUEST)
        Dim bytes = Encoding.Default.GetBytes(reply)
        If bytes.Length > outSize Then Return Fail(status, ST_BUFFER_TOO_SMALL)
        Marshal.Copy(bytes, 0, answer, bytes.Length)
        size = bytes.Length
        status = ST_OK
        Return 0
    End Function

    ' The population check (0101): the names and address of ReqKey's person.
    Public Shared Function AMI_REQUEST(serviceName As String, request As GetPOP, requestLength As Integer, ByRef reply As ReplyPOP, outSize As Integer, ByRef size As Integer, timeOut As Integer, ByRef status As Integer) As Integer
        If Not Configured(status) Then Return -1
        If Encoding.Default.GetString(request.Reqno) <> "0101" Then Return Fail(status, ST_BAD_REQUEST)
        Dim person = FindPerson(Encoding.Default.GetString(request.ReqKey).Trim)
        If person Is Nothing Then Return Fail(status, ST_NOT_FOUND)
        Dim name = Field(person, "TH_NAME").Split("#"c)
        reply.PID = Fixed(Field(person, "PID"), 13)
        reply.FNAME = Fixed(name(0) & name(1), 100)
        reply.LNAME = Fixed(name(name.Length - 1), 100)
        reply.HDesc = Fixed(Field(person, "ADDRESS"), 400)
        size = Marshal.SizeOf(reply)
        status = ST_OK
        Return 0
    End Function

    Private Shared Function Configured(ByRef status As Integer) As Boolean
        status = If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("AMI_HOST")) OrElse
                    String.IsNullOrEmpty(Environment.GetEnvironmentVariable("AMI_SERVICE")), ST_NOT_CONFIGURED, ST_OK)
        Return status = ST_OK
    End Function

    Private Shared Function Fail(ByRef status As Integer, code As Integer) As Integer
        status = code
        Return -1
    End Function

    ' Text padded with spaces (or cut) to a field of n bytes.
    Private Shared Function Fixed(text As String, n As Integer) As Byte()
        Dim b = Encoding.Default.GetBytes(text.PadRight(n))
        Array.Resize(b, n)
        Return b
    End Function

    Private Shared Function FindPerson(pid As String) As Dictionary(Of String, String)
        Return Directory.GetFiles(CardsFolder(), "*.card").Select(AddressOf ReadCard).FirstOrDefault(Function(c) Field(c, "PID") = pid)
    End Function

    Private Shared Function NewKey() As String
        Dim b(15) As Byte
        random.NextBytes(b)
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    ' The server's answer to a text request; Nothing for an unknown action.
    Private Shared Function Serve(request As String) As String
        Dim action = Left(request, 4)
        SyncLock tKeys
            Select Case action
                Case "9080" ' PID(13) CID(16) OFFICE(5): a new XKey for the card's owner
                    Dim pid = Mid(request, 5, 13), person = FindPerson(pid)
                    If person Is Nothing OrElse Field(person, "CID") <> Mid(request, 18, 16) Then Return action & RS_NOT_CARD_OWNER
                    xKeys(pid) = NewKey()
                    Return action & RS_OK & xKeys(pid)
                Case "9081" ' PID(13) CID(16) XKEY(32) LEN:ENVELOPE: a new TKey for the XKey given to that PID
                    Dim xKey As String = Nothing, pid = Mid(request, 5, 13)
                    If Not xKeys.TryGetValue(pid, xKey) OrElse xKey <> Mid(request, 34, 32) Then Return action & RS_UNKNOWN_XKEY
                    ' The envelope that the PID's card makes after a verified PIN: GetMatchStatus(1, 0, the XKey in hex), then EnvelopeGMSx(1, ...).
                    Dim cid = Field(FindPerson(pid), "CID")
                    Dim envelope = CardAnswer("ENV1", CardAnswer("1:0", BitConverter.ToString(Encoding.Default.GetBytes(xKey)).Replace("-", ""), cid), cid)
                    If Mid(request, 66) <> envelope.Length & ":" & envelope Then Return action & RS_WRONG_ENVELOPE
                    Dim tKey = NewKey()
                    tKeys.Add(tKey)
                    Return action & RS_OK & tKey
                Case "5090" ' TKEY(32) PID(13) CID(16) MODE(1) LEN:ENVELOPE: access granted to a signed-in officer
                    Return action & If(tKeys.Contains(Mid(request, 5, 32)), RS_OK, RS_UNKNOWN_TKEY)
                Case "5000" ' TKEY(32) OFFICE(5) VERSION(2) SERVICE(3) PID(13): the person's data
                    If Not tKeys.Contains(Mid(request, 5, 32)) Then Return action & RS_UNKNOWN_TKEY
                    Dim person = FindPerson(Mid(request, 47, 13))
                    If person Is Nothing Then Return action & RS_UNKNOWN_PID
                    If Mid(request, 37, 10) = "0002301038" Then
                        Dim photo = IO.File.ReadAllBytes(Path.Combine(CardsFolder(), Field(person, "PHOTO")))
                        Return action & RS_OK & JsonConvert.SerializeObject(New With {.image = Convert.ToBase64String(photo)})
                    End If
                    person.Remove("PIN")
                    Return action & RS_OK & JsonConvert.SerializeObject(person)
                Case Else
                    Return Nothing
            End Select
        End SyncLock
    End Function
End Class
