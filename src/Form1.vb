Imports System.IO
Imports ThaiNationalIDCard
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ServiceStack
Public Class Form1
    ''' <summary>
    ''' PID read by ReadIDCard from the officer's card, kept untrimmed with the buffer's padding,
    ''' and sent by verifyCardPopulation as the request's ReqPID.
    ''' </summary>
    Public Shared emp13 As String = ""
    ''' <summary>
    ''' Card value that ReadIDCard gets from SCAPI.GetCardInfo on the officer's card.
    ''' verifyCardPopulation reuses it as ReqCID.
    ''' </summary>
    Public Shared cid16 As String = ""
    ''' <summary>
    ''' Trimmed XKey32 from a successful SendPinOffice reply. verifyCardPopulation sends it as
    ''' ReqXXX, and both grantAccess routines hex-encode it as the input for SCAPI.GetRMAC, so it
    ''' must be set before any of these run.
    ''' </summary>
    Public Shared xKeyPin As String = ""
    ''' <summary>
    ''' Holds the strHexIv that GetMatchStatus returns in SendPin. It is copied here and into
    ''' TextBox4, but nothing in this class reads it back.
    ''' </summary>
    Public Shared getMatch As String = ""
    ''' <summary>
    ''' EnvelopeGMSx output from SendPin, stored alongside TextBox5. GenTokenEmp reads the text box
    ''' rather than this field.
    ''' </summary>
    Public Shared EnvelopGMXs As String = ""
    ''' <summary>
    ''' Session token from a successful request to the service. It is empty until sign-in succeeds
    ''' and reset to empty when that reply has a non-"00000" status. HelloService.Post checks it to
    ''' decide whether to sign in again, and sendDataCode and grantAccessLKbyCARD/ById put it into
    ''' their requests.
    ''' </summary>
    Public Shared Tkey As String = ""
    ''' <summary>
    ''' PID of the citizen being looked up. grantAccessLKbyCARD sets it from the second reader's
    ''' card, and HelloService.Post sets it from the request's Id. verifyCardPopulation and
    ''' sendDataCode then send it.
    ''' </summary>
    Public Shared pid13 As String = ""


    ''' <summary>
    ''' Buffer that SCAPI.ListReader fills in Form1_Load. It holds the concatenated reader names,
    ''' each prefixed by a two-digit length, and is consumed down to empty while the combo boxes are
    ''' filled.
    ''' </summary>
    Private list_Reader As String
    ''' <summary>
    ''' Status out-value of the most recent SCAPI/AMI call. Before each call it is reset to -99 (0
    ''' in grantAccessLKbyPIN), so a stale success code is not mistaken for the new result.
    ''' </summary>
    Private status As Integer = -99
    ''' <summary>
    ''' Return code of the most recent native call, where 0 means success. It is reset to 99 before
    ''' each call for the same reason as status.
    ''' </summary>
    Private returnCode As Integer = 99

    Private scapi_stt As New SCAPI.SCAPI_STATUS
    Private ami_stt As New AMI.AMI_STATUS
    Private rc9080 As AMI.Recive9080
    Private rc9081 As AMI.Recive9081
    ''' <summary>
    ''' Session name passed to AMI.AMI_SESSION before every AMI_REQUEST: the product name followed
    ''' by the process id. For example, a product "X" running as process 1234 gives "X1234".
    ''' </summary>
    Private SID As String = Application.ProductName & Process.GetCurrentProcess.Id.ToString
    ''' <summary>
    ''' Personal record of the signed-in officer, read in ReadIDCard. HelloService.Post refuses to
    ''' answer while it is Nothing and otherwise copies it into every response's OfficerInfo.
    ''' </summary>
    Public Shared OfficerInfo As Personal
    ''' <summary>
    ''' CORS origin whitelist loaded from config.json in Form1_Load. It is Shared because the nested
    ''' AppHost reads it in Configure, which runs during Init. For that reason Form1_Load fills it
    ''' before starting the host.
    ''' </summary>
    Private Shared AllowedOrigins As String()
    ''' <summary>
    ''' ThaiIDCard reader object. HelloService.Post uses it through the form's default instance,
    ''' while HelloService.Any creates its own instance per request.
    ''' </summary>
    Private idcard As New ThaiIDCard()
    ''' <summary>
    ''' First step of the officer sign-in started by Button1_Click. It opens the reader chosen in
    ''' ComboBox1, reads the PID and card data from two applets, and leaves them in
    ''' TextBoxPID/TextBoxCID and emp13/cid16 for SendPinOffice. Errors are written to
    ''' TextBoxOutput, and an exception re-enables Button1 so the user can retry.
    ''' </summary>
    Private Function ReadIDCard()
        returnCode = 99 : status = -99
        Try
            ' OpenReader must succeed before any card command. On failure nothing is read, and
            ' only the decoded status is appended to the output.
            returnCode = SCAPI.OpenReader(ComboBox1.Text, status)
            If (returnCode = 0) Then
                returnCode = 99 : status = -99
                ' The native call writes into a preallocated string. Space(100) gives 100 writable
                ' characters, matching ATRsize.
                Dim getcard As String = Space(100)
                Dim ATRLength As Integer = 0
                Dim ATRsize As Integer = 100
                Dim protrol As Integer = -999
                returnCode = SCAPI.GetCardStatus(getcard, ATRLength, ATRsize, protrol, status)

                returnCode = 99 : status = -99
                Dim apduBuff(64) As Byte, apduLen As Integer
                Dim u As New Utilities
                ' Converts the applet id text into bytes in apduBuff and sets apduLen.
                ' SelectApplet receives the first element by reference, so the native side sees
                ' the whole array.
                u.Str2Bin("A000000054480001", apduBuff, apduLen)
                returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)
                If (returnCode = 0) Then
                    returnCode = 99 : status = -99
                    Dim pPID As String = Space(15)
                    ' Reads 13 characters from the selected applet into the 15-character buffer.
                    ' The extra padding stays in pPID and is copied as-is into TextBoxPID and
                    ' emp13.
                    returnCode = SCAPI.ReadData(0, 4, 13, pPID, status)
                    TextBoxPID.Text = pPID
                    ' Kept untrimmed. SendPinOffice trims the text box copy, but
                    ' verifyCardPopulation encodes this field directly.
                    emp13 = pPID
                    ' Reads the officer's full record with photo through the ThaiIDCard library.
                    ' If this fails, OfficerInfo stays as it was and HelloService.Post will later
                    ' answer with the reconnect message.
                    OfficerInfo = idcard.readAllPhoto()
                    ' Switches to the second applet, because GetCardInfo below reads the CID from
                    ' it rather than from the PID applet.
                    u.Str2Bin("A000000084060002", apduBuff, apduLen)
                    returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)
                    Dim pCID As String = Space(16)
                    Dim pName As String = Space(20)
                    Dim pBirth As String = Space(20)
                    Dim pIssue As String = Space(20)
                    Dim pExpire As String = Space(20)
                    ' GetCardInfo fills all five buffers, but only pCID is kept. Name, birth,
                    ' issue and expiry are read and discarded here.
                    returnCode = SCAPI.GetCardInfo(pCID, pIssue, pExpire, pName, pBirth, status)
                    TextBoxCID.Text = pCID
                    cid16 = pCID
                End If
            Else
                ' Reports only the OpenReader failure. A failed applet selection leaves the method
                ' silently with the text boxes unchanged.
                TextBoxOutput.Text &= Environment.NewLine & "[rc=" & returnCode.ToString & "] [st=" & status.ToString & "] " & scapi_stt.GetStatus(status)
            End If
        Catch ex As Exception
            ' Any exception during the card reads ends the sign-in attempt, so the button is
            ' re-enabled to allow another try.
            Button1.Enabled = True
        End Try
    End Function
    ''' <summary>
    ''' Second sign-in step. It sends "9080" with the officer's PID, CID and office code to the AMI
    ''' service, and stores the returned XKey32 in TextBoxKEY and xKeyPin. SendPin and GenTokenEmp
    ''' read TextBoxKEY, so this must run after ReadIDCard and before SendPin.
    ''' </summary>
    Private Function SendPinOffice()
        Dim timeOut As Integer = 1000
        Dim nSize As Integer, nOutSize As Integer
        returnCode = 99 : status = -99
        Try
            Dim reqBuffer As String
            ' The office code occupies a fixed five-character slot. A code of any other trimmed
            ' length is replaced by five spaces, so the request length stays the same: 4 + PID +
            ' CID + 5.
            If TextBoxLKOfficeCode.Text.Trim.Length = 5 Then
                reqBuffer = String.Format("{0}{1}{2}{3}", "9080", TextBoxPID.Text.Trim, TextBoxCID.Text.Trim, TextBoxLKOfficeCode.Text.Trim)
            Else
                reqBuffer = String.Format("{0}{1}{2}{3}", "9080", TextBoxPID.Text.Trim, TextBoxCID.Text.Trim, "     ")
            End If

            ' 64*64*16 = 65,536 bytes of unmanaged memory for the reply. nSize receives the number
            ' of bytes actually written.
            nSize = 0 : nOutSize = 64 * 64 * 16
            Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
            ' The session is set immediately before each request. Every AMI call in this form
            ' repeats the pair with the same SID.
            AMI.AMI_SESSION(SID, SID.Length)
            returnCode = AMI.AMI_REQUEST("", reqBuffer, reqBuffer.Length, pPtr, nOutSize, nSize, timeOut, status)
            If (returnCode <> 0) Then
                TextBoxOutput.Text &= Environment.NewLine & "[rc=" & returnCode.ToString & "] [st=" & status.ToString & "] " & " " & ami_stt.GetStatus3Description(status)
            Else
                ' VB array bounds are inclusive, so b has nSize+1 elements. Marshal.Copy fills the
                ' first nSize bytes and the last stays zero.
                Dim b(nSize) As Byte
                Marshal.Copy(pPtr, b, 0, nSize)
                rc9080 = New AMI.Recive9080(b)
                ' "00000" is the only reply status treated as success. Any other value is parsed
                ' as a Long to look up its text, so a non-numeric status would throw into the
                ' Catch.
                If (rc9080.ReturnStatus5 <> "00000") Then
                    TextBoxOutput.Text &= Environment.NewLine & Environment.NewLine & "[rs=" & rc9080.ReturnStatus5 & "]" & ami_stt.GetReturnStatus5(Long.Parse(rc9080.ReturnStatus5))
                Else
                    ' The displayed key is what SendPin and GenTokenEmp read back, so the text box
                    ' is part of the data path, not just a display.
                    TextBoxKEY.Text = rc9080.XKey32
                    xKeyPin = rc9080.XKey32.Trim
                End If
            End If
            ' Freed on both the success and error branches. An exception thrown before this point
            ' skips the free.
            Marshal.FreeHGlobal(pPtr)
        Catch ex As Exception
            Button1.Enabled = True
        End Try
    End Function
    ''' <summary>
    ''' Third sign-in step. On the second applet it checks that the card supports a PIN, asks SCAPI
    ''' to verify it, and then runs GetMatchStatus and EnvelopeGMSx with the key from TextBoxKEY.
    ''' The envelope output goes to TextBox5 for GenTokenEmp. Whenever the PIN function is present,
    ''' GenTokenEmp runs even if verification or a later step failed, and that call is what
    ''' re-enables Button1.
    ''' </summary>
    Private Function SendPin()
        Dim apduBuff(64) As Byte, apduLen As Integer
        Dim u As New Utilities
        Dim pcAdmInfo As String
        Try
            u.Str2Bin("A000000084060002", apduBuff, apduLen)
            returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)
            ' Output buffers are preallocated strings: 5 characters for the ADM info and 33 for
            ' the company code.
            pcAdmInfo = Space(5)
            Dim pCmpCode As String = Space(33)
            Dim pnLen, pnStatus As Integer
            returnCode = 99 : status = -99
            ' pnLen reports the length of the ADM data. Zero is treated as "card has no PIN
            ' function".
            returnCode = SCAPI.GetInfoADM(pcAdmInfo, 0, pnLen, pCmpCode, status)
            If (returnCode = 0) Then
                ' No PIN support ends the sign-in here, so the button is re-enabled directly
                ' instead of through GenTokenEmp.
                If (pnLen = 0) Then
                    TextBoxOutput.Text &= Environment.NewLine & "Cannot PIN Function"
                    Button1.Enabled = True
                Else
                    returnCode = 99 : status = -99
                    ' Status 1001 is handled separately below. In that case pnStatus carries the
                    ' count shown as the remaining tries.
                    returnCode = SCAPI.VerifyPIN(1, 0, pnStatus, status)
                    If (returnCode <> 0) Then
                        If (status = 1001) Then
                            TextBoxOutput.Text &= Environment.NewLine & "PIN Incorrect try = " & pnStatus.ToString
                        Else
                            TextBoxOutput.Text &= Environment.NewLine & "[rc=" & returnCode.ToString & "] [st=" & status.ToString & "] " & scapi_stt.GetStatus(status)
                        End If
                    Else
                        Dim nKeyType As Integer = 0
                        Dim nKeyNo As Integer = 1
                        Dim strHexKey As String
                        ' The key text returned by SendPinOffice is passed through
                        ' Utilities.Bin2Str with length 32 before it goes to GetMatchStatus.
                        strHexKey = u.Bin2Str(TextBoxKEY.Text, 32)
                        Dim strHexIv As String = Space(64)
                        Dim nIvLenth As Integer = 64
                        Dim nDataLen As Integer = 0
                        returnCode = 99 : status = -99
                        returnCode = SCAPI.GetMatchStatus(nKeyNo, nKeyType, strHexKey, strHexKey.Length, strHexIv, nIvLenth, nDataLen, status)
                        If (returnCode <> 0) Then
                            TextBoxOutput.Text &= Environment.NewLine & "Get Match Status Error [st=" & status.ToString & "] " & scapi_stt.GetStatus(status)
                        Else
                            ' Only a data length of exactly 1 counts as a match. Any other value,
                            ' including 0, stops before the envelope step and leaves TextBox5
                            ' unchanged.
                            If (nDataLen <> 1) Then
                                TextBoxOutput.Text &= Environment.NewLine & "Match Status not match " & nDataLen.ToString
                            Else
                                TextBox4.Text = strHexIv
                                getMatch = strHexIv
                                Dim strHexOutDat As String
                                Dim nOutDatLen1 As Integer = 255
                                strHexOutDat = Space(nOutDatLen1)
                                returnCode = 99 : status = -99
                                ' The first argument is 1 here and in grantAccessLKbyPIN, but 0 in
                                ' the RMAC-based grantAccess routines. The 255-character buffer is
                                ' updated in place, and nOutDatLen1 is passed by reference.
                                returnCode = SCAPI.EnvelopeGMSx(1, strHexIv, nIvLenth, strHexOutDat, nOutDatLen1, status)
                                If (returnCode <> 0) Then
                                    TextBoxOutput.Text &= Environment.NewLine & "Envelop not work"
                                Else
                                    TextBox5.Text = strHexOutDat
                                    EnvelopGMXs = strHexOutDat
                                End If
                            End If
                        End If
                    End If
                    ' Runs on every path where the card has a PIN function. If an earlier step
                    ' failed, TextBox5 may still hold a value from a previous sign-in or be empty.
                    GenTokenEmp()
                End If
            Else
                TextBoxOutput.Text &= Environment.NewLine & "[rc=" & returnCode.ToString & "] [st=" & status.ToString & "] " & scapi_stt.GetStatus(status)
                ' GetInfoADM failed, so GenTokenEmp is never reached. The button is re-enabled
                ' here instead.
                Button1.Enabled = True
            End If
        Catch ex As Exception
            Button1.Enabled = True
        End Try
    End Function
    ''' <summary>
    ''' Final sign-in step. It sends "9081" with the PID, CID, key and the envelope data from
    ''' TextBox5, then stores the returned TKey32 in TextBoxTKey and Tkey. Tkey is kept only when
    ''' the reply status is "00000", so a non-empty Tkey means a completed sign-in. It always
    ''' re-enables Button1, whether the request succeeded or not.
    ''' </summary>
    Private Function GenTokenEmp() As String
        Try
            ' The envelope is sent as its length followed by ":" and the data. For example, a
            ' 128-character envelope becomes "…128:<128 characters>" after the concatenated PID,
            ' CID and key.
            Dim reqBuffer As String = String.Format("{0}{1}{2}{3}{4}:{5}", "9081", TextBoxPID.Text.Trim, TextBoxCID.Text.Trim, TextBoxKEY.Text.Trim, TextBox5.Text.Trim.Length.ToString, TextBox5.Text.Trim)
            Dim timeOut As Integer = 1000
            Dim nSize As Integer, nOutSize As Integer
            nSize = 0 : nOutSize = 64 * 64 * 16
            Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
            returnCode = 99 : status = -99
            AMI.AMI_SESSION(SID, SID.Length)
            returnCode = AMI.AMI_REQUEST("", reqBuffer, reqBuffer.Length, pPtr, nOutSize, nSize, timeOut, status)

            ' Re-enabled before the reply is inspected, so the user can retry regardless of the
            ' outcome below.
            Button1.Enabled = True
            If (returnCode <> 0) Then
                TextBoxOutput.Text &= Environment.NewLine & "[rc=" & returnCode.ToString & " st=" & status.ToString & " " & ami_stt.GetStatus3Description(status) & "]"
            Else
                Dim b(nSize) As Byte
                Marshal.Copy(pPtr, b, 0, nSize)
                rc9081 = New AMI.Recive9081(b)
                TextBoxTKey.Text = rc9081.TKey32
                ' Written first and cleared below on a bad status. TextBoxTKey keeps showing the
                ' returned value even when Tkey is emptied.
                Tkey = TextBoxTKey.Text.Trim
                If rc9081.ReturnStatus5 <> "00000" Then
                    TextBoxOutput.Text &= Environment.NewLine & "[rs=" & rc9081.ReturnStatus5 & "]"
                    ' An empty Tkey makes HelloService.Post run the whole Button1 sign-in again on
                    ' its next request.
                    Tkey = ""
                Else
                    TextBoxOutput.Text &= "Authorize LOGIN Success"
                End If
            End If
            Marshal.FreeHGlobal(pPtr)
        Catch ex As Exception
            Button1.Enabled = True
        End Try

    End Function
    ''' <summary>
    ''' Queries the population record for pid13 with a fixed-layout AMI.GetPOP structure,
    ''' authenticated by the officer's emp13, cid16 and xKeyPin. It appends the PID, name and
    ''' address from the reply to TextBoxOutput. It uses a local status that hides the field, while
    ''' returnCode is still the shared field. Exceptions, including ones from a pid13 longer than 48
    ''' characters, are shown in the output instead of being thrown.
    ''' </summary>
    Private Function verifyCardPopulation()
        Try
            Dim reqPop As AMI.GetPOP
            Dim replyPop As AMI.ReplyPOP
            Dim reqLen As Integer
            ' Both sizes come from the marshaled size of the reply structure, so the native side
            ' is told exactly how much room the struct has.
            Dim nSize As Integer = Marshal.SizeOf(replyPop)
            Dim nOutSize As Integer = Marshal.SizeOf(replyPop)
            reqPop.Reqno = Encoding.Default.GetBytes("0101")
            reqPop.ReqId = Encoding.Default.GetBytes(New String(" "c, 9))
            reqPop.ReqPw = Encoding.Default.GetBytes(New String(" "c, 4))
            ' This local status hides the form field, so the status shown below is this call's
            ' value only.
            Dim timeOut, status As Integer
            Dim reqKey As String = pid13
            ' ReqKey is a 48-character field. A 13-digit PID gets 35 trailing spaces, and a PID
            ' longer than 48 makes the String constructor throw because the count is negative.
            reqKey &= New String(" "c, 48 - reqKey.Length)
            reqPop.ReqKey = Encoding.Default.GetBytes(reqKey)
            reqPop.ReplyCode = Encoding.Default.GetBytes("0")
            reqPop.ReqLevel = Encoding.Default.GetBytes("1")
            ' Sixty-one "1" characters are sent as the active-field mask, one byte per character.
            Dim activeField As String = New String("1"c, 61)
            reqPop.ActiveField = Encoding.Default.GetBytes(activeField)
            ' Encoding.Default uses the system's ANSI code page, so these byte arrays have one
            ' byte per character only for single-byte text such as digits.
            reqPop.ReqPID = Encoding.Default.GetBytes(emp13)
            reqPop.ReqCID = Encoding.Default.GetBytes(cid16)
            ' Needs a prior successful SendPinOffice, because xKeyPin is otherwise empty.
            reqPop.ReqXXX = Encoding.Default.GetBytes(xKeyPin)
            reqLen = Marshal.SizeOf(reqPop)
            timeOut = 50
            returnCode = 99
            status = -99
            AMI.AMI_SESSION(SID, SID.Length)
            ' This overload sends the request struct and receives the reply struct directly, so no
            ' unmanaged buffer is allocated here.
            returnCode = AMI.AMI_REQUEST("", reqPop, reqLen, replyPop, nOutSize, nSize, timeOut, status)
            If (returnCode = 0) Then
                TextBoxOutput.Text &= Environment.NewLine & Environment.NewLine
                TextBoxOutput.Text &= "PID " & Encoding.Default.GetString(replyPop.PID).Trim
                TextBoxOutput.Text &= Environment.NewLine
                TextBoxOutput.Text &= "ชื่อ-สกุล " & Encoding.Default.GetString(replyPop.FNAME).Trim & " " & Encoding.Default.GetString(replyPop.LNAME).Trim
                TextBoxOutput.Text &= Environment.NewLine
                ' Each "#" becomes a space, then one pass collapses pairs of spaces. For example,
                ' "12#Moo 3##Road" becomes "12 Moo 3  Road" and then "12 Moo 3 Road". Runs of
                ' three or more spaces are only partly reduced.
                TextBoxOutput.Text &= "ที่อยู่ " & Encoding.Default.GetString(replyPop.HDesc).Trim.Replace("#", " ").Replace("  ", " ")
                TextBoxOutput.Text &= Environment.NewLine
            Else
                TextBoxOutput.Text &= Environment.NewLine
                TextBoxOutput.Text &= "[rc=" & returnCode.ToString & "] [st=" & status.ToString & "] " & ami_stt.GetStatus3Description(status)
            End If
        Catch ex As Exception
            TextBoxOutput.Text &= Environment.NewLine & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' ServiceStack request DTO: a GET to /linkage/cardinfo/y reads the card with its photo, and
    ''' any other path value reads it without.
    ''' </summary>
    <Route("/linkage/cardinfo/{photo}", "GET")>
    Public Class ServiceCardInfo
        Public Property photo As String

    End Class
    ''' <summary>
    ''' Reply for the card-info route. CardInfo has no type, so it is Object and carries the field
    ''' dictionary built in HelloService.Any.
    ''' </summary>
    Public Class CardInfoResponse
        Public Property result As Boolean
        Public Property CardInfo
        Public Property message As String

    End Class

    ''' <summary>
    ''' ServiceStack request DTO posted to /linkage/service. An empty Id means "read the citizen's
    ''' card", and a non-empty Id looks the citizen up by that value instead.
    ''' </summary>
    <Route("/linkage/service", "POST")>
    Public Class ServiceCode
        Public Property Id As String
        Public Property OfficerPhoto As Boolean
        Public Property Photo As Boolean

        Public Property name As String
        ''' <summary>
        ''' Untyped list of items. HelloService.Post reads OfficeCode, ServiceCode and VersionCode
        ''' from each item by string key through late binding.
        ''' </summary>
        Public Property Items
    End Class
    ''' <summary>
    ''' Reply for the service route. payload holds one parsed JSON result per requested item, and
    ''' CardInfo and OfficerInfo hold the citizen's and the officer's field dictionaries.
    ''' </summary>
    Public Class HelloResponse
        Public Property result As Boolean
        Public Property payload As New Dictionary(Of String, Object)()
        Public Property message As String

        Public Property CardInfo
        Public Property OfficerInfo

    End Class
    ''' <summary>
    ''' ServiceStack service found by AppHost in this assembly. Any answers the card-info route on
    ''' its own card reader object, while Post drives Form1's sign-in, lookup and data requests.
    ''' </summary>
    Public Class HelloService
        Inherits Service
        ''' <summary>
        ''' Handles the card-info route without touching Form1. It reads the card through a fresh
        ''' ThaiIDCard and returns its fields trimmed, with dates formatted as yyyy-MM-dd.
        ''' </summary>
        Public Function Any(ByVal Request As ServiceCardInfo)
            Try
                Dim IDCard As New ThaiIDCard

                Dim Person As Personal

                ' Only the exact lowercase "y" requests the photo, so "Y" or "yes" read without
                ' it.
                If Request.photo = "y" Then
                    Person = IDCard.readAllPhoto()
                Else
                    Person = IDCard.readAll()
                End If
                Dim payload As New Dictionary(Of String, Object)()
                ' Nothing from the card library means no readable card. The caller gets result
                ' False with the Thai message asking for the card to be inserted.
                If IsNothing(Person) Then
                    Return New CardInfoResponse() With {
                        .message = "ไม่สามารถดึงข้อมูลจากบัตรได้กรุณาเสียบบัตร",
                        .result = False
                    }
                End If
                payload("Citizenid") = Person.Citizenid.Trim
                payload("Issuer") = Person.Issuer.Trim
                payload("Address") = Person.Address.Trim
                payload("addrHouseNo") = Person.addrHouseNo.Trim
                payload("addrVillageNo") = Person.addrVillageNo.Trim
                payload("addrLane") = Person.addrLane.Trim
                payload("addrRoad") = Person.addrRoad.Trim
                payload("addrTambol") = Person.addrTambol.Trim
                payload("addrAmphur") = Person.addrAmphur.Trim
                payload("addrProvince") = Person.addrProvince.Trim
                payload("Sex") = Person.Sex.Trim
                payload("Th_Prefix") = Person.Th_Prefix.Trim
                payload("Th_Firstname") = Person.Th_Firstname.Trim
                payload("Th_Lastname") = Person.Th_Lastname.Trim
                payload("En_Prefix") = Person.En_Prefix.Trim
                payload("En_Firstname") = Person.En_Firstname.Trim
                payload("En_Lastname") = Person.En_Lastname.Trim
                ' Dates are formatted as ISO yyyy-MM-dd, so a birthday of 5 March 1990 becomes
                ' "1990-03-05".
                payload("Birthday") = Person.Birthday.ToString("yyyy-MM-dd")
                payload("Expire") = Person.Expire.ToString("yyyy-MM-dd")
                payload("Issue") = Person.Issue.ToString("yyyy-MM-dd")

                ' PhotoRaw is added only when it was requested, because readAll leaves the photo
                ' unread.
                If Request.photo = "y" Then
                    payload("PhotoRaw") = Person.PhotoRaw
                End If
                Return New CardInfoResponse() With {
                    .CardInfo = payload,
                    .result = True
                }
            Catch ex As Exception
                Return New CardInfoResponse() With {.message = ex.Message, .result = False}
            End Try
        End Function

        ''' <summary>
        ''' Serves /linkage/service. It ensures the officer is signed in, identifies the citizen by
        ''' card or by Id, and runs the population check. It then sends one data request per item
        ''' and returns the parsed results together with the citizen's and officer's details. All of
        ''' this works through Form1's Shared state and its controls, so the body runs on the form's
        ''' UI thread.
        ''' </summary>
        Public Function [Post](ByVal Request As ServiceCode)
            Dim shown = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
            ' A request arriving on a listener thread re-enters Post through Invoke. On the UI
            ' thread InvokeRequired is False, so the inner call runs the body below. If no Form1
            ' is open, the body runs on the calling thread.
            If shown IsNot Nothing AndAlso shown.InvokeRequired Then
                SyncLock GetType(HelloService) ' the sign-in and the citizen's Id are Shared: one request at a time
                    Return shown.Invoke(New Func(Of Object)(Function() Post(Request)))
                End SyncLock
            End If
            ' No valid token means the form's default instance runs the full Button1 sign-in (read
            ' card, office request, PIN) before serving.
            If Form1.Tkey = "" Then
                Form1.Button1_Click(Nothing, Nothing)
            End If

            Dim payload As New Dictionary(Of String, Object)()
            Dim Person As Personal
            ' With no Id, the citizen's card in the second reader supplies pid13 through
            ' grantAccessLKbyCARD, and the full record is read for CardInfo.
            If Request.Id = "" Then
                Form1.grantAccessLKbyCARD()
                If Request.Photo Then
                    Person = Form1.idcard.readAllPhoto()
                Else
                    Person = Form1.idcard.readAll()
                End If
            Else
                ' With an Id, pid13 comes from the request and no card record is read. CardInfo
                ' then carries only the Id.
                Form1.pid13 = Request.Id.Trim
                Person = Nothing
                Form1.grantAccessLKbyId()
            End If

            ' Only the card path can fail this way. An Id request always continues with Person
            ' Nothing.
            If IsNothing(Person) And Request.Id = "" Then
                Return New HelloResponse() With {
                       .message = "ไม่สามารถดึงข้อมูลจากบัตรได้กรุณาเสียบบัตร",
                       .result = False}
            End If
            ' The population check runs before the data requests, and its result is only written
            ' to the form's output.
            Form1.verifyCardPopulation()


            Dim items = Request.Items
            ' For each item, sendDataCode sends a "5000" request and returns the reply's JSON
            ' text.
            For Each item In items
                Dim OfficeCode As String = item("OfficeCode")
                Dim ServiceCode As String = item("ServiceCode")
                Dim VersionCode As String = item("VersionCode")
                Dim strResult = Form1.sendDataCode(OfficeCode, VersionCode, ServiceCode)
                Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()

                ' NUL characters are removed first, because the JSON text comes from a fixed
                ' native buffer.
                Dim d = serializer.Deserialize(Of Object)(Regex.Replace(strResult, "[\u0000]", String.Empty))
                ' The key orders the codes as office-service-version, while sendDataCode takes
                ' office-version-service. For example, office "00212", version "01" and service
                ' "002" give the key "00212-002-01".
                payload(OfficeCode + "-" + ServiceCode + "-" + VersionCode) = d


            Next


            Dim payloadCardInfo As New Dictionary(Of String, Object)()
            ' The card path returns the citizen's full record in the same shape as
            ' HelloService.Any. The Id path returns only the Id.
            If Request.Id = "" Then
                payloadCardInfo("Citizenid") = Person.Citizenid.Trim
                payloadCardInfo("Issuer") = Person.Issuer.Trim
                payloadCardInfo("Address") = Person.Address.Trim
                payloadCardInfo("addrHouseNo") = Person.addrHouseNo.Trim
                payloadCardInfo("addrVillageNo") = Person.addrVillageNo.Trim
                payloadCardInfo("addrLane") = Person.addrLane.Trim
                payloadCardInfo("addrRoad") = Person.addrRoad.Trim
                payloadCardInfo("addrTambol") = Person.addrTambol.Trim
                payloadCardInfo("addrAmphur") = Person.addrAmphur.Trim
                payloadCardInfo("addrProvince") = Person.addrProvince.Trim
                payloadCardInfo("Sex") = Person.Sex.Trim
                payloadCardInfo("Th_Prefix") = Person.Th_Prefix.Trim
                payloadCardInfo("Th_Firstname") = Person.Th_Firstname.Trim
                payloadCardInfo("Th_Lastname") = Person.Th_Lastname.Trim
                payloadCardInfo("En_Prefix") = Person.En_Prefix.Trim
                payloadCardInfo("En_Firstname") = Person.En_Firstname.Trim
                payloadCardInfo("En_Lastname") = Person.En_Lastname.Trim
                payloadCardInfo("Birthday") = Person.Birthday.ToString("yyyy-MM-dd")
                payloadCardInfo("Expire") = Person.Expire.ToString("yyyy-MM-dd")
                payloadCardInfo("Issue") = Person.Issue.ToString("yyyy-MM-dd")

                If Request.Photo Then
                    payloadCardInfo("PhotoRaw") = Person.PhotoRaw
                End If
            Else
                ' Echoes the Id exactly as received, without the Trim applied when it was stored
                ' in pid13.
                payloadCardInfo("Citizenid") = Request.Id
            End If
            Dim payloadOfficer As New Dictionary(Of String, Object)()
            ' Checked after the data requests, so those still run even when the officer record is
            ' missing.
            If IsNothing(Form1.OfficerInfo) Then
                Return New HelloResponse() With {
                       .message = "ไม่สามารถเชื่อมต่อได้กรุณายืนยันตัวตนใหม่",
                       .result = False}
            End If
            payloadOfficer("Citizenid") = Form1.OfficerInfo.Citizenid.Trim
            payloadOfficer("Issuer") = Form1.OfficerInfo.Issuer.Trim
            payloadOfficer("Address") = Form1.OfficerInfo.Address.Trim
            payloadOfficer("addrHouseNo") = Form1.OfficerInfo.addrHouseNo.Trim
            payloadOfficer("addrVillageNo") = Form1.OfficerInfo.addrVillageNo.Trim
            payloadOfficer("addrLane") = Form1.OfficerInfo.addrLane.Trim
            payloadOfficer("addrRoad") = Form1.OfficerInfo.addrRoad.Trim
            payloadOfficer("addrTambol") = Form1.OfficerInfo.addrTambol.Trim
            payloadOfficer("addrAmphur") = Form1.OfficerInfo.addrAmphur.Trim
            payloadOfficer("addrProvince") = Form1.OfficerInfo.addrProvince.Trim
            payloadOfficer("Sex") = Form1.OfficerInfo.Sex.Trim
            payloadOfficer("Th_Prefix") = Form1.OfficerInfo.Th_Prefix.Trim
            payloadOfficer("Th_Firstname") = Form1.OfficerInfo.Th_Firstname.Trim
            payloadOfficer("Th_Lastname") = Form1.OfficerInfo.Th_Lastname.Trim
            payloadOfficer("En_Prefix") = Form1.OfficerInfo.En_Prefix.Trim
            payloadOfficer("En_Firstname") = Form1.OfficerInfo.En_Firstname.Trim
            payloadOfficer("En_Lastname") = Form1.OfficerInfo.En_Lastname.Trim
            payloadOfficer("Birthday") = Form1.OfficerInfo.Birthday.ToString("yyyy-MM-dd")
            payloadOfficer("Expire") = Form1.OfficerInfo.Expire.ToString("yyyy-MM-dd")
            payloadOfficer("Issue") = Form1.OfficerInfo.Issue.ToString("yyyy-MM-dd")

            ' The officer's photo is added only when OfficerPhoto is set, independently of the
            ' citizen's Photo flag.
            If Request.OfficerPhoto Then
                payloadOfficer("PhotoRaw") = Form1.OfficerInfo.PhotoRaw
            End If

            Return New HelloResponse() With {
                 .OfficerInfo = payloadOfficer,
                 .CardInfo = payloadCardInfo,
                 .payload = payload,
                 .result = True}
        End Function
    End Class


    ''' <summary>
    ''' Self-hosted ServiceStack host that registers every service in HelloService's assembly.
    ''' Form1_Load starts it on the local base URL.
    ''' </summary>
    Public Class AppHost
        Inherits AppSelfHostBase
        Public Sub New()
            MyBase.New("HttpListener Self-Host", GetType(HelloService).Assembly)
        End Sub
        ''' <summary>
        ''' Runs during Init, so AllowedOrigins must already be loaded. An empty array leaves the
        ''' whitelist empty.
        ''' </summary>
        Public Overrides Sub Configure(ByVal container As Funq.Container)
            Plugins.Add(New CorsFeature(allowOriginWhitelist:=AllowedOrigins))
        End Sub
    End Class

    ''' <summary>
    ''' Sends one "5000" data request for pid13 under the current Tkey and returns the reply's
    ''' DataJSON text. It also writes a summary of codes, status and data to TextBoxOutput. It does
    ''' not check returnCode before parsing the reply buffer, and on any exception it shows a
    ''' message box and returns an empty string.
    ''' </summary>
    Private Function sendDataCode(ByVal OfficeCode As String, ByVal VersionCode As String, ByVal ServiceCode As String) As String
        ' Clearing the output and calling DoEvents repaints the form before the blocking native
        ' call.
        TextBoxOutput.Text = ""
        Application.DoEvents()
        Try

            returnCode = 99
            Dim status As Integer = -99

            Dim nSize As Integer = 0
            Dim nOutSize As Integer = 64 * 64 * 16
            ' The request is the four-character code followed by Tkey, office, version, service
            ' and PID with no separators, so each part must already have its fixed width.
            Dim reqBuffer As String = String.Format("{0}{1}{2}{3}{4}{5}", "5000", Tkey, OfficeCode, VersionCode, ServiceCode, pid13)

            Dim timeOut As Integer = 30
            Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
            AMI.AMI_SESSION(SID, SID.Length)
            returnCode = AMI.AMI_REQUEST("", reqBuffer, reqBuffer.Length, pPtr, nOutSize, nSize, timeOut, status)
            TextBoxOutput.Text &= Environment.NewLine & Environment.NewLine
            ' nSize+1 elements, where the final byte stays zero.
            Dim b(nSize) As Byte
            Marshal.Copy(pPtr, b, 0, nSize)
            Marshal.FreeHGlobal(pPtr)
            Dim rc As New AMI.Recive5000(b)
            TextBoxOutput.Text = "Action: " & rc.ReActioCode4
            TextBoxOutput.Text &= Environment.NewLine & "Office: " & OfficeCode
            TextBoxOutput.Text &= Environment.NewLine & "Version: " & VersionCode
            TextBoxOutput.Text &= Environment.NewLine & "Service: " & ServiceCode
            TextBoxOutput.Text &= Environment.NewLine & "PID: " & pid13
            TextBoxOutput.Text &= Environment.NewLine & "ReturnCode: " + returnCode.ToString
            TextBoxOutput.Text &= Environment.NewLine & "Status: " + status.ToString + " " & ami_stt.GetStatus3Description(status)
            TextBoxOutput.Text &= Environment.NewLine & "ReturnStatus: " + rc.ReturnStatus5
            TextBoxOutput.Text &= Environment.NewLine & "Data JSON: " & Environment.NewLine & rc.DataJSON & ">"
            TextBoxOutput.Text &= Environment.NewLine & " "

            ' The caller parses this text as JSON. HelloService.Post strips NULs first.
            Return rc.DataJSON
        Catch ex As Exception
            ' Shows the error on the form and returns "". The caller still receives a result for
            ' this item instead of an exception.
            MessageBox.Show(ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Loads config.json, sets up the environment and the status bar, and fills both reader lists.
    ''' It then starts the local HTTP host and the tray menu. If no reader list can be read, it
    ''' shows a Thai message and closes the form.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' config.json must sit next to the executable. A missing file makes StreamReader throw
        ' during Load.
        Dim jsonFile As String = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\config.json"
        Dim br As New StreamReader(jsonFile)
        Dim jsonString = br.ReadToEnd
        br.Close()

        Dim parsed = JObject.Parse(jsonString)

        Dim url = parsed("AMI_HOST")

        Dim servicename = parsed("AMI_SERVICE")
        Dim LKOfficecode = parsed("OFFICE_CODE")
        TextBoxLKOfficeCode.Text = LKOfficecode
        ' A missing ALLOWED_ORIGINS key gives an empty array instead of Nothing.
        AllowedOrigins = If(parsed("ALLOWED_ORIGINS"), New JArray()).ToObject(Of String())()
        ' The host and service names from the config are put into this process's environment
        ' before any AMI call, and the status bar reads them back from there.
        Environment.SetEnvironmentVariable("AMI_HOST", url)
        Environment.SetEnvironmentVariable("AMI_SERVICE", servicename)
        ToolStripStatusLabel1.Text = "IP=" & GetTHisIP() & "  AMI_HOST=" & System.Environment.GetEnvironmentVariable("AMI_HOST") & "  AMI_SERVICE=" & System.Environment.GetEnvironmentVariable("AMI_SERVICE")
        list_Reader = Space(1000)
        ' ListReader writes into the 1000-character buffer. Only returnCode 0 is parsed.
        returnCode = SCAPI.ListReader(list_Reader, status)
        If returnCode = 0 Then
            list_Reader = list_Reader.Trim
            list_Reader = list_Reader.Replace(Chr(0), "")
            ' Each entry is a two-digit decimal length followed by the name. For example,
            ' "05ABCDE07READER2" yields "ABCDE" and then "READER2", and the loop ends when the
            ' string is empty.
            Do While list_Reader.Length > 0
                ' A non-numeric length prefix makes Integer.Parse throw out of Form1_Load.
                Dim len As Integer = Integer.Parse(list_Reader.Substring(0, 2))
                ComboBox1.Items.Add(list_Reader.Substring(2, len))
                ComboBox2.Items.Add(list_Reader.Substring(2, len))
                list_Reader = list_Reader.Substring(len + 2)
            Loop
            If ComboBox1.Items.Count > 0 Then
                ComboBox1.SelectedIndex = 0
            End If
            If ComboBox2.Items.Count > 0 Then
                ComboBox2.SelectedIndex = 0
            End If

        Else
            MessageBox.Show("ไม่พบเครื่องอ่านบัตร", Me.Text + " ตรวจสอบเครื่องอ่านบัตร")
            Me.Close()
        End If

        ' The HTTP API listens only on localhost, port 8787.
        Dim baseUrl = "http://localhost:8787/"
        ' Init runs AppHost.Configure before Start begins listening.
        Call New AppHost().Init().Start(baseUrl)

        CreateContextMenu()
        Console.WriteLine("AppHost Created at {0}, listening on {1}",
                           DateTime.Now, baseUrl)
    End Sub
    Private Function GetTHisIP() As String
        Dim thisIPs As String = ""
        For Each thisIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList
            If thisIP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                ' The first address sets the string, and each later address is appended after a
                ' comma.
                If (thisIPs.Length > 1) Then
                    thisIPs &= ("," + Convert.ToString(thisIP))
                Else
                    thisIPs = Convert.ToString(thisIP)
                End If
            End If
        Next
        Return thisIPs
    End Function
    ''' <summary>
    ''' Runs the officer sign-in in its required order: card read, office key request, then the PIN
    ''' and token steps. The button stays disabled until GenTokenEmp or an error path re-enables it.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' Disabling the button blocks a second click while the chain runs. HelloService.Post also
        ' calls this handler directly.
        Button1.Enabled = False

        ReadIDCard()
        SendPinOffice()
        SendPin()

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs)


    End Sub

    Private Sub ButtonSend5000_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Runs the card-based lookup chain by hand and prints the data for one fixed request to the
    ''' console.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs)
        grantAccessLKbyCARD()
        verifyCardPopulation()
        ' Arguments are in office, version, service order, so the request carries "00212", then
        ' "01", then "002".
        Dim result = sendDataCode("00212", "01", "002")
        Console.WriteLine("data {0}", result)
    End Sub
    ''' <summary>
    ''' Grants access for a citizen identified only by pid13. It opens no reader itself and works on
    ''' the reader SCAPI already has open. It reads the CID and the ADM info, builds an RMAC from
    ''' xKeyPin, wraps it with EnvelopeGMSx, and sends "5090" with Tkey, pid13 and that CID. It has
    ''' no Try, so exceptions reach the caller.
    ''' </summary>
    Private Sub grantAccessLKbyId()
        Dim apduBuff(64) As Byte, apduLen As Integer
        Dim u As New Utilities
        Dim pCID As String = Space(16)
        Dim pName As String = Space(20)
        Dim pBirth As String = Space(20)
        Dim pIssue As String = Space(20)
        Dim pExpire As String = Space(20)

        returnCode = 99 : status = -99
        ' Only pCID is used. It goes into the "5090" request below.
        returnCode = SCAPI.GetCardInfo(pCID, pIssue, pExpire, pName, pBirth, status)
        TextBoxOutput.Text &= Environment.NewLine & "pCID=" & pCID
        u.Str2Bin("A000000084060002", apduBuff, apduLen)
        returnCode = 99 : status = -99
        returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)
        Dim pcAdmInfo As String = Space(5)
        Dim nStatus As Integer

        Dim pCmpCode As String = Space(33)
        Dim pnLen As Integer = 0
        returnCode = 99 : status = -99
        ' When pnLen is 0, the whole RMAC and "5090" step is skipped with no message.
        returnCode = SCAPI.GetInfoADM(pcAdmInfo, nStatus, pnLen, pCmpCode, status)
        If (pnLen <> 0) Then
            ' xKeyPin's bytes become uppercase hex with the dashes removed. For example, "AB"
            ' gives "41-42" and then "4142".
            Dim HexRMACParam = BitConverter.ToString(Encoding.Default.GetBytes(xKeyPin)).Replace("-", "")
            Dim cRMac_out As String
            Dim nIn_Len As Integer = HexRMACParam.Length
            Dim nOut_Len As Integer
            cRMac_out = Space(5000)
            nOut_Len = cRMac_out.Length
            returnCode = 99 : status = -99
            ' cRMac_out is a 5000-character buffer, and nOut_Len comes back as the length actually
            ' written.
            returnCode = SCAPI.GetRMAC(HexRMACParam, nIn_Len, cRMac_out, nOut_Len, status)
            If (returnCode <> 0) Then
                TextBoxOutput.Text &= Environment.NewLine & "RMAC rc=" & returnCode.ToString & " st=" & status.ToString
            Else
                TextBoxOutput.Text &= Environment.NewLine & "RMAC=" & nOut_Len.ToString & ":[" & cRMac_out.Trim & "]"
                Dim strHexOutDat As String
                Dim strHexOutDatLen As Integer = 255
                strHexOutDat = Space(strHexOutDatLen)
                returnCode = 99 : status = -99
                ' The envelope's return code is not checked. The request below uses whatever
                ' length and data it left in the buffers.
                returnCode = SCAPI.EnvelopeGMSx(0, cRMac_out, nOut_Len, strHexOutDat, strHexOutDatLen, status)
                returnCode = 99 : status = -99
                Dim nSize As Integer, nOutSize As Integer
                Dim timeOut As Integer = 1000


                Console.WriteLine("send5090_2 Ppid {0} Pcid {1}", pid13, pCID.Trim)
                ' The envelope is sent as a type "2", its length, ":" and the data. For example,
                ' length 128 gives "…2128:<128 characters>". A length above 255 makes Substring
                ' throw.
                Dim tmp5090 As String = String.Format("{0}{1}{2}{3}{4}{5}:{6}", "5090", Tkey, pid13, pCID.Trim, "2", strHexOutDatLen.ToString, strHexOutDat.Substring(0, strHexOutDatLen))
                nSize = 0 : nOutSize = 64 * 64 * 16
                Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
                returnCode = 99 : status = -99
                AMI.AMI_SESSION(SID, SID.Length)


                returnCode = AMI.AMI_REQUEST("", tmp5090, tmp5090.Length, pPtr, nOutSize, nSize, timeOut, status)
                If (returnCode <> 0) Then
                    TextBoxOutput.Text &= Environment.NewLine & "5090 rc=" & returnCode.ToString & " st=" & status.ToString & " " & ami_stt.GetStatus3Description(status)
                Else
                    Dim b(nSize) As Byte
                    Marshal.Copy(pPtr, b, 0, nSize)
                    Dim rc5090 As New AMI.Recive5090(b)
                    ' The status is compared numerically, so "00000" is success. A non-numeric
                    ' status throws.
                    If CDbl(rc5090.ReturnStatus5) <> 0 Then
                        TextBoxOutput.Text &= Environment.NewLine & "5090 " & rc5090.ReturnStatus5
                    Else
                        TextBoxOutput.Text &= Environment.NewLine & "5090 Authorize Success By People CARD"
                    End If
                End If
                Marshal.FreeHGlobal(pPtr)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reads the citizen's card in ComboBox2's reader. It sets pid13 and TextBoxPIDex from the PID
    ''' applet and takes the CID from the second applet. It then builds an RMAC from xKeyPin, wraps
    ''' it with EnvelopeGMSx, and sends "5090" with Tkey and the card's PID and CID. Errors are
    ''' appended to TextBoxOutput instead of being thrown.
    ''' </summary>
    Private Sub grantAccessLKbyCARD()

        Dim apduBuff(64) As Byte, apduLen As Integer
        Try


            TextBoxOutput.Text &= Environment.NewLine
            returnCode = 99 : status = -99
            ' ComboBox2 selects a second reader, so the citizen's card can sit beside the
            ' officer's card in ComboBox1's reader.
            returnCode = SCAPI.OpenReader(ComboBox2.Text, status)
            If (returnCode = 0) Then

                Dim getcard As String = Space(100)
                Dim ATRLength As Integer = 0
                Dim ATRsize As Integer = 100
                Dim protrol As Integer = -999
                returnCode = 99 : status = -99
                returnCode = SCAPI.GetCardStatus(getcard, ATRLength, ATRsize, protrol, status)

                Dim u As New Utilities
                u.Str2Bin("A000000054480001", apduBuff, apduLen)
                returnCode = 99 : status = -99
                returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)

                If (returnCode = 0) Then
                    Dim pPID As String = Space(13)
                    returnCode = 99 : status = -99
                    ' Here the buffer is exactly 13 characters, the length that ReadData writes.
                    returnCode = SCAPI.ReadData(0, 4, 13, pPID, status)
                    TextBoxOutput.Text &= Environment.NewLine & "pPID=" & pPID
                    TextBoxPIDex.Text = pPID
                    ' pid13 is set before the RMAC and "5090" steps, so verifyCardPopulation and
                    ' sendDataCode see this citizen even if those steps fail.
                    pid13 = pPID.Trim

                    Dim pCID As String = Space(16)
                    Dim pName As String = Space(20)
                    Dim pBirth As String = Space(20)
                    Dim pIssue As String = Space(20)
                    Dim pExpire As String = Space(20)
                    returnCode = 99 : status = -99
                    returnCode = SCAPI.GetCardInfo(pCID, pIssue, pExpire, pName, pBirth, status)
                    TextBoxOutput.Text &= Environment.NewLine & "pCID=" & pCID
                    u.Str2Bin("A000000084060002", apduBuff, apduLen)
                    returnCode = 99 : status = -99
                    returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)
                    Dim pcAdmInfo As String = Space(5)
                    Dim nStatus As Integer

                    Dim pCmpCode As String = Space(33)
                    Dim pnLen As Integer = 0
                    returnCode = 99 : status = -99
                    returnCode = SCAPI.GetInfoADM(pcAdmInfo, nStatus, pnLen, pCmpCode, status)
                    ' The same hex encoding as in grantAccessLKbyId. Here the RMAC step runs even
                    ' when pnLen is 0.
                    Dim HexRMACParam = BitConverter.ToString(Encoding.Default.GetBytes(xKeyPin)).Replace("-", "")
                    Dim cRMac_out As String
                    Dim nIn_Len As Integer = HexRMACParam.Length
                    Dim nOut_Len As Integer
                    cRMac_out = Space(5000)
                    nOut_Len = cRMac_out.Length
                    returnCode = 99 : status = -99
                    returnCode = SCAPI.GetRMAC(HexRMACParam, nIn_Len, cRMac_out, nOut_Len, status)
                    If (returnCode <> 0) Then
                        TextBoxOutput.Text &= Environment.NewLine & "RMAC rc=" & returnCode.ToString & " st=" & status.ToString
                    Else
                        TextBoxOutput.Text &= Environment.NewLine & "RMAC=" & nOut_Len.ToString & ":[" & cRMac_out.Trim & "]"
                        Dim strHexOutDat As String
                        Dim strHexOutDatLen As Integer = 255
                        strHexOutDat = Space(strHexOutDatLen)
                        returnCode = 99 : status = -99
                        returnCode = SCAPI.EnvelopeGMSx(0, cRMac_out, nOut_Len, strHexOutDat, strHexOutDatLen, status)
                        returnCode = 99 : status = -99
                        Dim nSize As Integer, nOutSize As Integer
                        Dim timeOut As Integer = 1000
                        Dim tmp5090 As String
                        Console.WriteLine("send5090_2 Ppid {0} Pcid {1}", pPID.Trim, pCID.Trim)

                        ' Identical layout to grantAccessLKbyId's "5090" request, but the PID
                        ' comes from the card just read instead of from pid13.
                        tmp5090 = String.Format("{0}{1}{2}{3}{4}{5}:{6}", "5090", Tkey, pPID.Trim, pCID.Trim, "2", strHexOutDatLen.ToString, strHexOutDat.Substring(0, strHexOutDatLen))

                        nSize = 0 : nOutSize = 64 * 64 * 16


                        Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
                        returnCode = 99 : status = -99


                        AMI.AMI_SESSION(SID, SID.Length)
                        returnCode = AMI.AMI_REQUEST("", tmp5090, tmp5090.Length, pPtr, nOutSize, nSize, timeOut, status)
                        If (returnCode <> 0) Then
                            TextBoxOutput.Text &= Environment.NewLine & "5090 rc=" & returnCode.ToString & " st=" & status.ToString & " " & ami_stt.GetStatus3Description(status)
                        Else

                            Dim b(nSize) As Byte
                            Marshal.Copy(pPtr, b, 0, nSize)
                            Dim rc5090 As New AMI.Recive5090(b)
                            ' A non-numeric status throws into the Catch below and ends up as a
                            ' message in the output.
                            If CDbl(rc5090.ReturnStatus5) <> 0 Then
                                TextBoxOutput.Text &= Environment.NewLine & "5090 " & rc5090.ReturnStatus5
                            Else
                                TextBoxOutput.Text &= Environment.NewLine & "5090 Authorize Success By People CARD"
                            End If

                        End If
                        Marshal.FreeHGlobal(pPtr)

                    End If
                End If
            Else
                TextBoxOutput.Text &= Environment.NewLine & "rc=" & returnCode.ToString & " st=" & status.ToString
            End If

        Catch ex As Exception
            TextBoxOutput.Text &= Environment.NewLine & ex.Message
        End Try

    End Sub
    ''' <summary>
    ''' A PIN-based variant of the citizen access. It reads the citizen's card from ComboBox2,
    ''' verifies its PIN, and runs GetMatchStatus and EnvelopeGMSx with TextBoxKEY. It then sends
    ''' "5090" with type "1" and the token from TextBoxTKey. Unlike the other routines it resets
    ''' codes to 0, and it needs a Button as sender for its error dialog.
    ''' </summary>
    Private Sub grantAccessLKbyPIN(sender As Object, e As EventArgs)


        ' The sentinel here is 0, not 99/-99, so a call that never sets the values reads as
        ' success.
        returnCode = 0 : status = 0
        Try

            TextBoxOutput.Text &= Environment.NewLine

            returnCode = SCAPI.OpenReader(ComboBox2.Text, status)
            If (returnCode = 0) Then
                returnCode = 0 : status = 0


                Dim getcard As String = Space(100)
                Dim ATRLength As Integer = 0
                Dim ATRsize As Integer = 100
                Dim protrol As Integer = -999
                returnCode = SCAPI.GetCardStatus(getcard, ATRLength, ATRsize, protrol, status)
                returnCode = 0 : status = 0
                Dim apduBuff(64) As Byte, apduLen As Integer
                Dim u As New Utilities
                u.Str2Bin("A000000054480001", apduBuff, apduLen)
                returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)

                If (returnCode = 0) Then
                    returnCode = 0 : status = 0
                    Dim pPID As String = Space(13)
                    returnCode = SCAPI.ReadData(0, 4, 13, pPID, status)
                    TextBoxOutput.Text &= Environment.NewLine & "pPID=" & pPID
                    TextBoxPIDex.Text = pPID


                    Dim pCID As String = Space(16)
                    Dim pName As String = Space(20)
                    Dim pBirth As String = Space(20)
                    Dim pIssue As String = Space(20)
                    Dim pExpire As String = Space(20)
                    returnCode = 0 : status = 0
                    returnCode = SCAPI.GetCardInfo(pCID, pIssue, pExpire, pName, pBirth, status)
                    TextBoxOutput.Text &= Environment.NewLine & "pCID=" & pCID
                    u.Str2Bin("A000000084060002", apduBuff, apduLen)
                    returnCode = SCAPI.SelectApplet(apduBuff(0), apduLen, status)
                    Dim pcAdmInfo As String = Space(5)
                    Dim nStatus As Integer

                    Dim pCmpCode As String = Space(33)
                    Dim pnLen As Integer = 0
                    returnCode = SCAPI.GetInfoADM(pcAdmInfo, nStatus, pnLen, pCmpCode, status)
                    ' Without a PIN function on the card the request is never sent.
                    If (pnLen = 0) Then
                        TextBoxOutput.Text &= Environment.NewLine & "5090 Cannot PIN Function"
                    Else
                        Dim pnStatus As Integer
                        returnCode = SCAPI.VerifyPIN(1, 0, pnStatus, status)
                        If (returnCode <> 0) Then
                            ' Other VerifyPIN failures produce no message here.
                            If (status = 1001) Then
                                TextBoxOutput.Text &= Environment.NewLine & "5090 PIN Incorrect try = " & pnStatus.ToString
                            End If
                        Else
                            Dim nKeyType As Integer = 0
                            Dim nKeyNo As Integer = 1
                            Dim strHexKey As String
                            strHexKey = u.Bin2Str(TextBoxKEY.Text, 32)
                            Dim strHexIv As String = Space(64)
                            Dim nIvLenth As Integer = 64
                            Dim nDataLen As Integer = 0
                            returnCode = SCAPI.GetMatchStatus(nKeyNo, nKeyType, strHexKey, strHexKey.Length, strHexIv, nIvLenth, nDataLen, status)
                            If (returnCode <> 0) Then
                                TextBoxOutput.Text &= Environment.NewLine & "5090 Get Match Status Error " & status.ToString
                            Else
                                If (nDataLen <> 1) Then
                                    TextBoxOutput.Text &= Environment.NewLine & "5090 Match Status not match " & nDataLen.ToString
                                Else
                                    TextBox4.Text = strHexIv
                                    Dim strHexOutDat As String
                                    Dim nOutDatLen1 As Integer = 255
                                    strHexOutDat = Space(nOutDatLen1)
                                    returnCode = SCAPI.EnvelopeGMSx(1, strHexIv, nIvLenth, strHexOutDat, nOutDatLen1, status)
                                    If (returnCode <> 0) Then
                                        TextBoxOutput.Text &= Environment.NewLine & "5090 Envelop not work"
                                    Else
                                        TextBox5.Text = strHexOutDat
                                        Dim nSize As Integer, nOutSize As Integer
                                        returnCode = 0 : status = 0

                                        Dim timeOut As Integer = 1000
                                        ' Type "1" marks this PIN envelope, against "2" in the
                                        ' RMAC routines. The token is read from the text box,
                                        ' which may differ from Tkey after a rejected sign-in.
                                        Dim tmp5090 As String = String.Format("{0}{1}{2}{3}{4}{5}:{6}", "5090", TextBoxTKey.Text.Trim, pPID.Trim, pCID.Trim, "1", nOutDatLen1, strHexOutDat.Substring(0, nOutDatLen1))

                                        nSize = 0 : nOutSize = 64 * 64 * 16
                                        Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
                                        returnCode = 99 : status = -99

                                        AMI.AMI_SESSION(SID, SID.Length)
                                        returnCode = AMI.AMI_REQUEST("", tmp5090, tmp5090.Length, pPtr, nOutSize, nSize, timeOut, status)
                                        If (returnCode <> 0) Then
                                            TextBoxOutput.Text &= Environment.NewLine & "5090 [rc=" & returnCode.ToString & "] [st=" & status.ToString & "] " & ami_stt.GetStatus3Description(status)
                                        Else

                                            Dim b(nSize) As Byte
                                            Marshal.Copy(pPtr, b, 0, nSize)
                                            Dim rc5090 As New AMI.Recive5090(b)
                                            If CDbl(rc5090.ReturnStatus5) <> 0 Then
                                                TextBoxOutput.Text &= Environment.NewLine & "5090 [rs=" & rc5090.ReturnStatus5 & "] " & ami_stt.GetReturnStatus5(Long.Parse(rc5090.ReturnStatus5))

                                            Else
                                                TextBoxOutput.Text &= Environment.NewLine & "5090 Authorize Success By People PINCODE"
                                            End If
                                        End If
                                        Marshal.FreeHGlobal(pPtr)


                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                TextBoxOutput.Text &= Environment.NewLine & "rc=" & returnCode.ToString & " st=" & status.ToString
            End If
        Catch ex As Exception
            ' The error dialog is titled with the clicked button's text, so this handler needs a
            ' Button as sender.
            Dim clickedButton = CType(sender, Button)
            MessageBox.Show(ex.Message, clickedButton.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one fixed "5000" request for the PID in TextBoxPIDex and writes the reply summary to
    ''' the output. It then shows the reply's image in a separate window.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click

        TextBoxOutput.Text = ""
        Application.DoEvents()
        Try

            returnCode = 99
            Dim status As Integer = -99

            Dim nSize As Integer = 0
            Dim nOutSize As Integer = 64 * 64 * 16
            ' Office "00023", version "01" and service "038" are fixed here. The
            ' Office/Version/Service lines printed below come from their text boxes, not from
            ' these values.
            Dim reqBuffer As String = String.Format("{0}{1}{2}{3}{4}{5}", "5000", TextBoxTKey.Text.Trim, "00023", "01", "038", TextBoxPIDex.Text.Trim)

            Dim timeOut As Integer = 30
            Dim pPtr As IntPtr = Marshal.AllocHGlobal(nOutSize)
            AMI.AMI_SESSION(SID, SID.Length)
            returnCode = AMI.AMI_REQUEST("", reqBuffer, reqBuffer.Length, pPtr, nOutSize, nSize, timeOut, status)
            TextBoxOutput.Text &= Environment.NewLine & Environment.NewLine
            Dim b(nSize) As Byte
            Marshal.Copy(pPtr, b, 0, nSize)
            Marshal.FreeHGlobal(pPtr)
            Dim rc As New AMI.Recive5000(b)
            TextBoxOutput.Text = "Action: " & rc.ReActioCode4
            TextBoxOutput.Text &= Environment.NewLine & "Office: " & TextBoxOfficeCode5.Text.Trim
            TextBoxOutput.Text &= Environment.NewLine & "Version: " & TextBoxVersionCode2.Text.Trim
            TextBoxOutput.Text &= Environment.NewLine & "Service: " & TextBoxServiceCode3.Text.Trim
            TextBoxOutput.Text &= Environment.NewLine & "PID: " & TextBoxPIDex.Text.Trim
            TextBoxOutput.Text &= Environment.NewLine & "ReturnCode: " + returnCode.ToString
            TextBoxOutput.Text &= Environment.NewLine & "Status: " + status.ToString + " " & ami_stt.GetStatus3Description(status)
            TextBoxOutput.Text &= Environment.NewLine & "ReturnStatus: " + rc.ReturnStatus5
            TextBoxOutput.Text &= Environment.NewLine & "Data JSON: " & Environment.NewLine & rc.DataJSON & ">"
            TextBoxOutput.Text &= Environment.NewLine & " "
            ' The reply's JSON must match LK_00023_01_038 and carry a base64 image. Otherwise
            ' showImage throws into the Catch.
            showImage(rc.DataJSON)
        Catch ex As Exception
            Dim clickedButton = CType(sender, Button)
            MessageBox.Show(ex.Message, clickedButton.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try
    End Sub
    ''' <summary>
    ''' Parses the JSON into LK_00023_01_038, base64-decodes its image field, and shows the picture
    ''' in a new FormIMG window.
    ''' </summary>
    Private Sub showImage(ByVal jsonInput As String)
        Dim photoForm = New FormIMG()
        Dim photo = JsonConvert.DeserializeObject(Of LK_00023_01_038)(jsonInput)
        Dim b As Byte() = Convert.FromBase64String(photo.image)
        ' The stream is left open, because Image.FromStream needs its source stream for as long as
        ' the image is used.
        Dim ms = New IO.MemoryStream(b)
        photoForm.PictureBox1.Image = Image.FromStream(ms)
        photoForm.Show()
        photoForm.Focus()
    End Sub
    Private Sub ToolStripStatusLabel1_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Opens Windows' advanced system properties dialog from the System32 folder under %windir%.
    ''' </summary>
    Private Sub Button8_Click(sender As Object, e As EventArgs)

        Process.Start(Environment.ExpandEnvironmentVariables("%windir%\System32") & "\SystemPropertiesAdvanced.exe")

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged

    End Sub

    Private Sub TextBox5_TextChanged(sender As Object, e As EventArgs) Handles TextBox5.TextChanged

    End Sub

    Private Sub TextBoxTKey_TextChanged(sender As Object, e As EventArgs) Handles TextBoxTKey.TextChanged

    End Sub

    Private Sub TextBoxPIDex_TextChanged(sender As Object, e As EventArgs) Handles TextBoxPIDex.TextChanged

    End Sub

    Private Sub TextBoxPID_TextChanged(sender As Object, e As EventArgs) Handles TextBoxPID.TextChanged

    End Sub

    Private Sub TextBox4_TextChanged(sender As Object, e As EventArgs) Handles TextBox4.TextChanged

    End Sub

    Private Sub TextBoxKEY_TextChanged(sender As Object, e As EventArgs) Handles TextBoxKEY.TextChanged

    End Sub

    Private Sub Label14_Click(sender As Object, e As EventArgs) Handles Label14.Click

    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged

    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Private Sub StatusStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles StatusStrip1.ItemClicked

    End Sub

    Private Sub TextBoxOutput_TextChanged(sender As Object, e As EventArgs) Handles TextBoxOutput.TextChanged

    End Sub

    ''' <summary>
    ''' Opens the current working directory in the platform's file browser and then closes this
    ''' form.
    ''' </summary>
    Private Sub Button2_Click_1(sender As Object, e As EventArgs) Handles Button2.Click

        Dim directoryName As String
        directoryName = Directory.GetCurrentDirectory()

        Try
            Process.Start(directoryName)
        Catch ex As System.ComponentModel.Win32Exception
            Process.Start("xdg-open", directoryName) ' Mono's shell opens no folder: the desktop's opener does
        End Try
        Me.Close()

    End Sub

    ''' <summary>
    ''' Shows Form2 through VB's default form instance, so repeated clicks reuse the same window.
    ''' </summary>
    Private Sub Button3_Click_1(sender As Object, e As EventArgs) Handles Button3.Click

        Form2.Show()
    End Sub

    Private Sub TextBoxLKOfficeCode_TextChanged(sender As Object, e As EventArgs) Handles TextBoxLKOfficeCode.TextChanged

    End Sub

    ''' <summary>
    ''' Restores the window hidden by Form1_move when the tray icon is double-clicked.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Minimizing hides the form, leaving only the tray icon, so NotifyIcon1 becomes the only way
    ''' back.
    ''' </summary>
    Private Sub Form1_move(sender As Object, e As EventArgs) Handles Me.Move
        If (Me.WindowState = FormWindowState.Minimized) Then
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Gives the tray icon a menu with one Exit item that closes the form, which is the way to quit
    ''' while the window is hidden.
    ''' </summary>
    Sub CreateContextMenu()
        Dim contextMenu As New ContextMenu
        Dim menuItem As New MenuItem("Exit")
        contextMenu.MenuItems.Add(menuItem)
        NotifyIcon1.ContextMenu = contextMenu
        AddHandler menuItem.Click, AddressOf MenuItem_Click
    End Sub

    Private Sub MenuItem_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Registers the executable under the current user's Run key, so Windows starts it at that
    ''' user's logon. A confirmation message in Thai follows.
    ''' </summary>
    Private Sub Button4_Click_1(sender As Object, e As EventArgs) Handles Button4.Click

        Dim RegH As Microsoft.Win32.RegistryKey
        ' Opened writable, because SetValue needs write access. The value name is the product
        ' name, so clicking again overwrites the same entry.
        RegH = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        RegH.SetValue(Application.ProductName, Application.ExecutablePath)
        RegH.Close()
        MessageBox.Show("ตั่งค่าโปรแกรมให้เปิดใช้งานอัตโนมัติเรียบร้อยแล้ว")

    End Sub

End Class
