' Stand-in for SCAPI, the smart-card library of the ID card reader (a device that is not here).
' The reader is a slot: environment STUB_CARD names a file; the card in it is that .card file,
' read afresh at each call (STUB_CARD unset: no reader; no file: no card). STUB_PIN is the PIN
' typed on the reader's pad. Strings come ByRef and are filled within the caller's buffer,
' as a native library fills a Space(n) buffer.
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices

Friend Module StubReader
    Public Const ReaderName As String = "Stub Smart Card Reader 0"

    ' The folder of the stand-in cards, beside the program.
    Public Function CardsFolder() As String
        Return Path.Combine(Path.GetDirectoryName(GetType(StubReader).Assembly.Location), "cards")
    End Function

    ' KEY=value lines of a .card file; lines starting with # are comments.
    Public Function ReadCard(file As String) As Dictionary(Of String, String)
        Dim card As New Dictionary(Of String, String)
        For Each line In IO.File.ReadAllLines(file, Encoding.UTF8)
            Dim eq = line.IndexOf("="c)
            If eq > 0 AndAlso Not line.StartsWith("#") Then card(line.Substring(0, eq).Trim) = line.Substring(eq + 1).Trim
        Next
        Return card
    End Function

    Public Function HasReader() As Boolean
        Return Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("STUB_CARD"))
    End Function

    ' The card in the slot, or Nothing when there is no reader or no card.
    Public Function InsertedCard() As Dictionary(Of String, String)
        If Not HasReader() OrElse Not IO.File.Exists(Environment.GetEnvironmentVariable("STUB_CARD")) Then Return Nothing
        Return ReadCard(Environment.GetEnvironmentVariable("STUB_CARD"))
    End Function

    Public Function Field(card As Dictionary(Of String, String), key As String) As String
        Dim value As String = Nothing
        Return If(card.TryGetValue(key, value), value, "")
    End Function

    Public Function Sha256Hex(text As String) As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
        End Using
    End Function

    ' What the card of that CID answers to an input: GetMatchStatus (kind "keyNo:keyType"), EnvelopeGMSx, GetRMAC.
    ' The AMI stand-in server checks an envelope with it.
    Public Function CardAnswer(kind As String, input As String, cid As String) As String
        Return Sha256Hex(kind & ":" & input & ":" & cid)
    End Function
End Module

Public Class SCAPI
    Public Const ST_OK As Integer = 0
    Public Const ST_WRONG_PIN As Integer = 1001
    Public Const ST_PIN_NOT_VERIFIED As Integer = 1002
    Public Const ST_NO_READER As Integer = 2001
    Public Const ST_NO_CARD As Integer = 2002
    Public Const ST_UNKNOWN_APPLET As Integer = 2003
    Public Const ST_NO_APPLET As Integer = 2004
    Private Const PinTries As Integer = 3

    Private Shared opened As Boolean
    Private Shared applet As String = ""
    Private Shared verifiedCid As String = ""
    Private Shared ReadOnly wrongPins As New Dictionary(Of String, Integer)
    ' The card's applets and the card field that each one's data holds.
    Private Shared ReadOnly applets As New Dictionary(Of String, String) From {{"A000000054480001", "PID"}, {"A000000084060002", "CID"}}

    Public Class SCAPI_STATUS
        Public Function GetStatus(status As Integer) As String
            Select Case status
                Case ST_OK : Return "Success"
                Case ST_WRONG_PIN : Return "PIN incorrect"
                Case ST_PIN_NOT_VERIFIED : Return "PIN not verified"
                Case ST_NO_READER : Return "Card reader not found"
                Case ST_NO_CARD : Return "No card in the reader"
                Case ST_UNKNOWN_APPLET : Return "Applet not found on the card"
                Case ST_NO_APPLET : Return "No applet selected"
                Case Else : Return "Unknown status " & status.ToString
            End Select
        End Function
    End Class

    ' Writes value into the caller's buffer without growing it.
    Private Shared Sub Fill(ByRef buffer As String, value As String)
        If value.Length >= buffer.Length Then
            buffer = value.Substring(0, buffer.Length)
        Else
            buffer = value & buffer.Substring(value.Length)
        End If
    End Sub

    Private Shared Function Fail(ByRef status As Integer, code As Integer) As Integer
        status = code
        Return -1
    End Function

    ' The card in the opened reader; status and Nothing when there is none.
    Private Shared Function Card(ByRef status As Integer) As Dictionary(Of String, String)
        If Not opened OrElse Not HasReader() Then
            status = ST_NO_READER
            Return Nothing
        End If
        Dim c = InsertedCard()
        If c Is Nothing Then
            status = ST_NO_CARD
        ElseIf Field(c, "CID") <> verifiedCid Then
            verifiedCid = ""
        End If
        Return c
    End Function

    Public Shared Function ListReader(ByRef list As String, ByRef status As Integer) As Integer
        If Not HasReader() Then Return Fail(status, ST_NO_READER)
        Fill(list, ReaderName.Length.ToString("00") & ReaderName)
        status = ST_OK
        Return 0
    End Function

    Public Shared Function OpenReader(name As String, ByRef status As Integer) As Integer
        opened = HasReader() AndAlso (name = "" OrElse name = ReaderName)
        applet = "" : verifiedCid = ""
        If Not opened Then Return Fail(status, ST_NO_READER)
        status = ST_OK
        Return 0
    End Function

    Public Shared Function GetCardStatus(ByRef atr As String, ByRef atrLength As Integer, atrSize As Integer, ByRef protocol As Integer, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        Dim hex = "3B" & Sha256Hex(Field(c, "CID")).Substring(0, 2 * 15)
        Fill(atr, Left(hex, 2 * atrSize))
        atrLength = hex.Length \ 2
        protocol = 2
        status = ST_OK
        Return 0
    End Function

    ' The AID is read from the caller's byte buffer, whose first byte comes ByRef.
    Public Shared Function SelectApplet(ByRef aid As Byte, aidLength As Integer, ByRef status As Integer) As Integer
        Dim hex As New StringBuilder
        For i = 0 To aidLength - 1
            hex.Append(Unsafe.Add(aid, i).ToString("X2"))
        Next
        If Card(status) Is Nothing Then Return -1
        If Not applets.ContainsKey(hex.ToString) Then
            applet = ""
            Return Fail(status, ST_UNKNOWN_APPLET)
        End If
        applet = hex.ToString
        status = ST_OK
        Return 0
    End Function

    Public Shared Function ReadData(block As Integer, offset As Integer, length As Integer, ByRef data As String, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        If applet = "" Then Return Fail(status, ST_NO_APPLET)
        ' The applet's data: the length of its field in four digits, then the field.
        Dim all = Field(c, applets(applet)).Length.ToString("0000") & Field(c, applets(applet))
        Fill(data, Left(Mid(all, offset + 1), length))
        status = ST_OK
        Return 0
    End Function

    Public Shared Function GetCardInfo(ByRef cid As String, ByRef issue As String, ByRef expire As String, ByRef name As String, ByRef birth As String, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        Fill(cid, Field(c, "CID"))
        Fill(issue, Field(c, "ISSUE"))
        Fill(expire, Field(c, "EXPIRE"))
        Fill(name, Field(c, "TH_NAME"))
        Fill(birth, Field(c, "BIRTH"))
        status = ST_OK
        Return 0
    End Function

    ' A card without a PIN has no PIN function: length 0.
    Public Shared Function GetInfoADM(ByRef admInfo As String, nStatus As Integer, ByRef length As Integer, ByRef cmpCode As String, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        length = If(Field(c, "PIN") = "", 0, admInfo.Length)
        Fill(admInfo, If(length = 0, "", "PIN01"))
        Fill(cmpCode, Sha256Hex("ADM" & Field(c, "CID")))
        status = ST_OK
        Return 0
    End Function

    ' Compares the PIN typed on the pad (STUB_PIN) with the card's; triesLeft counts down on a wrong one.
    Public Shared Function VerifyPIN(pinNo As Integer, mode As Integer, ByRef triesLeft As Integer, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        Dim cid = Field(c, "CID")
        Dim wrong As Integer = 0
        wrongPins.TryGetValue(cid, wrong)
        If wrong >= PinTries OrElse Environment.GetEnvironmentVariable("STUB_PIN") <> Field(c, "PIN") Then
            wrongPins(cid) = Math.Min(PinTries, wrong + 1)
            triesLeft = PinTries - wrongPins(cid)
            Return Fail(status, ST_WRONG_PIN)
        End If
        wrongPins(cid) = 0
        triesLeft = PinTries
        verifiedCid = cid
        status = ST_OK
        Return 0
    End Function

    ' After a verified PIN: the card's answer to a 32-byte key (64 hex characters); dataLen 1 when it matches.
    Public Shared Function GetMatchStatus(keyNo As Integer, keyType As Integer, hexKey As String, keyLength As Integer, ByRef hexIv As String, ByRef ivLength As Integer, ByRef dataLen As Integer, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        If verifiedCid = "" Then Return Fail(status, ST_PIN_NOT_VERIFIED)
        Dim iv = CardAnswer(keyNo & ":" & keyType, Left(hexKey, keyLength), verifiedCid)
        Fill(hexIv, iv)
        ivLength = Math.Min(iv.Length, hexIv.Length)
        dataLen = If(keyLength = 64 AndAlso System.Text.RegularExpressions.Regex.IsMatch(hexKey, "^[0-9A-Fa-f]{64}$"), 1, 0)
        status = ST_OK
        Return 0
    End Function

    Public Shared Function EnvelopeGMSx(mode As Integer, data As String, dataLength As Integer, ByRef hexOut As String, ByRef outLength As Integer, ByRef status As Integer) As Integer
        Return Derive("ENV" & mode, Left(data, dataLength), hexOut, outLength, status)
    End Function

    Public Shared Function GetRMAC(hexIn As String, inLength As Integer, ByRef hexOut As String, ByRef outLength As Integer, ByRef status As Integer) As Integer
        Return Derive("RMAC", Left(hexIn, inLength), hexOut, outLength, status)
    End Function

    ' An answer derived from the input and the card's CID, written within the caller's buffer.
    Private Shared Function Derive(kind As String, input As String, ByRef hexOut As String, ByRef outLength As Integer, ByRef status As Integer) As Integer
        Dim c = Card(status)
        If c Is Nothing Then Return -1
        Dim result = CardAnswer(kind, input, Field(c, "CID"))
        Fill(hexOut, result)
        outLength = Math.Min(result.Length, hexOut.Length)
        status = ST_OK
        Return 0
    End Function
End Class
