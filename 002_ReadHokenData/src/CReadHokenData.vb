' A command-line tool that runs one step of a token-based JSON web API session per launch. Main2
' reads the command and its arguments into shared fields, calls the matching step method, then
' writes the caller's identifier to a response file. Each step method posts a JSON body built with
' Newtonsoft.Json through WebClient and records its outcome, success or failure, with
' CJACCESS2.CResponse.To_DB. Session state is kept in the database between launches: execLogin
' stores an authentication session, execPassCode exchanges it for tokens, and the other commands
' load those tokens and refuse to run unless the stored stage allows it. Get_URL and Get_Host both
' choose the endpoint from the institution code, so they must stay in agreement.
Imports Newtonsoft.Json

Public Class CReadHokenData
    ''' <summary>
    ''' Session stage and tokens for the current command. Each step method replaces it with a new
    ''' CState, which is loaded with From_DB in every step except execLogin, and saves it with To_DB
    ''' only when the server reports success.
    ''' </summary>
    Public Shared MyNumState As CJACCESS2.CState

    Public Shared MedicalInstitutionCode As String = ""

    ''' <summary>
    ''' Main2 overwrites this with a fixed value before any command runs, so every request header
    ''' carries the same vendor value.
    ''' </summary>
    Public Shared VendorCode As String = ""
    Public Shared Loginid As String = ""
    ''' <summary>
    ''' This is a default only, because every command overwrites it from argument 2. The response
    ''' file name is appended with no separator, so the value must end with a backslash, as this
    ''' default does.
    ''' </summary>
    Public Shared Path_KDATA As String = "C:\Albebex\KDATA\"
    ''' <summary>
    ''' Read only by execLogin.
    ''' </summary>
    Public Shared Password As String = ""
    ''' <summary>
    ''' Filled only by authMFA, and sent together with the authentication session that execLogin
    ''' saved.
    ''' </summary>
    Public Shared Passcode As String = ""

    ''' <summary>
    ''' Filled by count and search, and copied into the inquiry request unchanged.
    ''' </summary>
    Public Shared SearchStartDateTime As String = ""

    Public Shared SearchEndDateTime As String = ""

    ''' <summary>
    ''' Holds argument 8 minus its first eight characters. It keeps its empty default when that
    ''' argument has eight or fewer characters.
    ''' </summary>
    Public Shared SearchQualificationConfirmationLoginId As String = ""

    ''' <summary>
    ''' For count and search this is argument 9 minus its first seven characters. For regist it is
    ''' argument 6, taken whole.
    ''' </summary>
    Public Shared ReferenceNumber As String = ""

    ''' <summary>
    ''' Parsed with Val from the search arguments, so text that does not start with a number yields
    ''' 0.
    ''' </summary>
    Public Shared PageIndex As Integer = 0

    Public Shared PageCount As Integer = 0

    ''' <summary>
    ''' Declared without a type, so it is an Object holding the argument-3 string. It is echoed in
    ''' every request header, every recorded CResponse and the response file, which ties each result
    ''' to the call that made it.
    ''' </summary>
    Public Shared ArbitraryIdentifier = ""


    ''' <summary>
    ''' These four card fields are set only by the regist command and are sent exactly as given.
    ''' </summary>
    Public Shared InsurerNumber As String = ""
    Public Shared InsuredCardSymbol As String = ""
    Public Shared InsuredIdentificationNumber As String = ""
    Public Shared InsuredBranchNumber As String = ""

    ''' <summary>
    ''' Read only by Main; set it in code to let exceptions reach the debugger.
    ''' </summary>
    Public Shared DevelopMode As Boolean = False

    Public Shared Sub Main()
        ' With DevelopMode set, exceptions are left unhandled so they stop in the debugger.
        ' Otherwise they end in a message box, and the response file is not written.
        If DevelopMode = True Then
            Main2()
        Else
            Try
                Main2()
            Catch ex As Exception
                ' The full exception text, stack trace included, is shown in a critical-style box.
                MsgBox(ex.ToString, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Parses the command line, runs one command and writes the response file. Argument 0 is the
    ''' program path. The common layout is 1 command, 2 data folder, 3 identifier, 4 institution
    ''' code and 5 login ID, followed by the command's own arguments. Each command checks for its
    ''' exact total count; for example, execLogin needs 7, the program path plus six arguments.
    ''' </summary>
    Public Shared Sub Main2()
        ' Adds TLS 1.2 to whatever protocols are already enabled, rather than replacing them, so
        ' the HTTPS calls below can negotiate it.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12

        ' A count of 1 means only the program path was given, so the program exits without a
        ' message and without writing a response file.
        If Environment.GetCommandLineArgs.Count = 1 Then
            '何もしない
            Return
        End If

        ' A quick rejection before the per-command checks. A total of 5 still passes here, and is
        ' then rejected by the exact count each command requires, the smallest of which is 6.
        If Environment.GetCommandLineArgs.Count < 5 Then
            MessageBox.Show("パラメータの数が間違っています")
            Return
        End If


        VendorCode = "VENDOR_CODE"
        Dim Ret As String = ""
        Select Case Environment.GetCommandLineArgs(1)
            Case "execLogin"
                ' execLogin takes the common arguments plus a password as argument 6.
                If Environment.GetCommandLineArgs.Count <> 7 Then
                    MessageBox.Show("パラメータの数が間違っています")
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)
                Password = Environment.GetCommandLineArgs(6)

                Ret = execLogin()
            '#158 ADD 資格確認コード
            Case "authMFA"
                If Environment.GetCommandLineArgs.Count <> 7 Then
                    MessageBox.Show("パラメータの数が間違っています")
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)
                Passcode = Environment.GetCommandLineArgs(6)

                Ret = execPassCode()
            '#158 ADD 資格確認コード
            Case "count"
                ' count adds the search start and end, plus two arguments whose leading characters
                ' are dropped before use.
                If Environment.GetCommandLineArgs.Count <> 10 Then
                    MessageBox.Show("パラメータの数が間違っています:" + Environment.CommandLine)
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)
                SearchStartDateTime = Environment.GetCommandLineArgs(6)
                SearchEndDateTime = Environment.GetCommandLineArgs(7)
                ' Keeps the text after the first eight characters; for example, a 12-character
                ' argument leaves its last 4. With eight or fewer characters the field keeps its
                ' empty default. Argument 9 is handled the same way but drops seven characters.
                If Len(Environment.GetCommandLineArgs(8)) > 8 Then
                    SearchQualificationConfirmationLoginId = Mid(Environment.GetCommandLineArgs(8), 9)
                End If
                If Len(Environment.GetCommandLineArgs(9)) > 7 Then
                    ReferenceNumber = Mid(Environment.GetCommandLineArgs(9), 8)
                End If

                Ret = GetCount()
            '#158 ADD 資格確認コード
            Case "search"
                ' search takes the same arguments as count plus a page index and page count, for a
                ' total of 12.
                If Environment.GetCommandLineArgs.Count <> 12 Then
                    MessageBox.Show("パラメータの数が間違っています:" + Environment.CommandLine)
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)
                SearchStartDateTime = Environment.GetCommandLineArgs(6)
                SearchEndDateTime = Environment.GetCommandLineArgs(7)
                If Len(Environment.GetCommandLineArgs(8)) > 8 Then
                    SearchQualificationConfirmationLoginId = Mid(Environment.GetCommandLineArgs(8), 9)
                End If
                If Len(Environment.GetCommandLineArgs(9)) > 7 Then
                    ReferenceNumber = Mid(Environment.GetCommandLineArgs(9), 8)
                End If
                ' Val takes the leading number of the text and returns 0 when there is none, so a
                ' malformed page argument becomes 0 instead of raising. The Double result is
                ' converted to Integer.
                PageIndex = Val(Environment.GetCommandLineArgs(10))
                PageCount = Val(Environment.GetCommandLineArgs(11))

                Ret = GetData()
            '#158 ADD 資格確認コード
            Case "execLogout"
                ' execLogout and refreshToken take only the common arguments, for a total of 6.
                If Environment.GetCommandLineArgs.Count <> 6 Then
                    MessageBox.Show("パラメータの数が間違っています")
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)

                Ret = execLogout()
            '#158 ADD 資格確認コード
            Case "refreshToken"
                If Environment.GetCommandLineArgs.Count <> 6 Then
                    MessageBox.Show("パラメータの数が間違っています")
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)

                Ret = RefreshToken()

            Case "regist"
                ' regist takes the common arguments plus five fields, for a total of 11.
                If Environment.GetCommandLineArgs.Count <> 11 Then
                    MessageBox.Show("パラメータの数が間違っています")
                    Return
                End If

                Path_KDATA = Environment.GetCommandLineArgs(2)
                ArbitraryIdentifier = Environment.GetCommandLineArgs(3)
                MedicalInstitutionCode = Environment.GetCommandLineArgs(4)
                Loginid = Environment.GetCommandLineArgs(5)
                ' Unlike count and search, regist takes the reference number as given, without
                ' removing any leading characters.
                ReferenceNumber = Environment.GetCommandLineArgs(6)
                InsurerNumber = Environment.GetCommandLineArgs(7)
                InsuredCardSymbol = Environment.GetCommandLineArgs(8)
                InsuredIdentificationNumber = Environment.GetCommandLineArgs(9)
                InsuredBranchNumber = Environment.GetCommandLineArgs(10)
                Ret = Regist()
            ' An unknown command shows a message and returns before the response file is written.
            Case Else
                MessageBox.Show("コマンドが間違っています")
                Return
        End Select

        ' Reached only after a command method has returned, whatever its outcome, which is
        ' recorded in the database. The file is overwritten (append is False) in Shift_JIS with
        ' the identifier as its only line. Any early return above leaves a previous file
        ' untouched.
        Dim objWriter As New System.IO.StreamWriter(Path_KDATA + "ReadHokenDataRes.txt", False, System.Text.Encoding.GetEncoding("shift_jis"))
        objWriter.WriteLine(ArbitraryIdentifier)
        objWriter.Close()

    End Sub
    Public Shared Sub OutPutError(ByVal S As String)


    End Sub


    ''' <summary>
    ''' First step of a session. It starts from a fresh CState instead of loading the stored one, so
    ''' any earlier stage is ignored. On success the stored state becomes stage Login with the
    ''' server's authentication session, which execPassCode requires next. Returns the raw reply
    ''' text, or an empty string when the request itself failed.
    ''' </summary>
    Public Shared Function execLogin() As String
        MyNumState = New CJACCESS2.CState

        Dim Url As String = Get_URL("execLogin")

        Dim Req_SKG_IF_001 As New CMyNumAPI.CRequestBody_SKG_IF_001
        Req_SKG_IF_001.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
        Req_SKG_IF_001.MessageHeader.VendorCode = VendorCode
        Req_SKG_IF_001.MessageHeader.LoginId = Loginid
        Req_SKG_IF_001.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
        Req_SKG_IF_001.MessageBody.Password = Password

        Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_001)

        ' The body is sent as UTF-8, and the Host header is set explicitly from Get_Host so it
        ' matches the URL that Get_URL chose.
        Dim Client As New System.Net.WebClient
        Client.Encoding = Text.Encoding.UTF8
        Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        Client.Headers.Add("Host", Get_Host)

        ' Debug.Write takes effect only in builds with DEBUG defined.
        Debug.Write(Json)

        ' 資格確認コード対応のためPOSTの記載を追加
        CJACCESS2.Open_Connection()


        ' The connection opens here, later than in the other step methods, but still before any
        ' To_DB call below. Finish closes it on every path that reaches it.
        Dim ResString As String = ""
        ' UploadString posts the JSON. Each failure is recorded as NotExistResponseError and jumps
        ' to Finish, so ResString stays empty and no state is saved. An HTTP error status
        ' (ProtocolError) records the status code and description, while any other WebException or
        ' exception records only its message.
        Try
            ResString = Client.UploadString(Url, Json)
        Catch webEx As System.Net.WebException
            If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                res.To_DB()
            Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", webEx.Message, ArbitraryIdentifier, "")
                res.To_DB()
            End If

            GoTo Finish
        Catch ex As Exception
            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", ex.Message, ArbitraryIdentifier, "")
            res.To_DB()
            GoTo Finish
        End Try


        ' Parsing happens outside the Try, so a reply body that is not valid JSON raises an
        ' exception up to Main instead of being recorded here.
        Dim Res_SKG_IF_002 = JsonConvert.DeserializeObject(Of CMyNumAPI.CResponseBody_SKG_IF_002)(ResString)

        ' Only a SegmentOfResult of "1" counts as success and changes the stored state. Any other
        ' value is recorded as ExistResponseError, with the server's error code in two of its
        ' fields and the stored state left as it was.
        Select Case Res_SKG_IF_002.MessageHeader.SegmentOfResult
            Case "1"
                MyNumState.Process = CJACCESS2.CState.EProcess.Login
                MyNumState.ProcessExecutionTime = Res_SKG_IF_002.MessageHeader.ProcessExecutionTime
                MyNumState.AuthenticationSession = Res_SKG_IF_002.MessageBody.AuthenticationSession
                MyNumState.To_DB()

                Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_002.MessageHeader)
                resLogin.To_DB()
            Case Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                  "",
                                                  Res_SKG_IF_002.MessageHeader.SegmentOfResult,
                                                  Res_SKG_IF_002.MessageHeader.ErrorCode,
                                                  Res_SKG_IF_002.MessageHeader.ErrorCode,
                                                  ArbitraryIdentifier,
                                                  Res_SKG_IF_002.MessageHeader.ProcessExecutionTime)
                res.To_DB()
        End Select

' Common exit for success, server error and transport failure. It disposes the client, closes the
' connection and returns the reply text, which is empty after a transport failure.
Finish:
        If Not Client Is Nothing Then
            Client.Dispose()
        End If
        CJACCESS2.Close_Connection()

        Return ResString
    End Function

    '#158 ADD 資格確認コード

    Public Shared Function execPassCode() As String

        ' Second step of a session. The connection opens before the state is read, because both
        ' From_DB and the ProcessError record need it. Only a stored stage of Login, left by a
        ' successful execLogin, is accepted. Any other stage is recorded as ProcessError and
        ' returns an empty string without sending a request.
        CJACCESS2.Open_Connection()
        MyNumState = New CJACCESS2.CState
        MyNumState.From_DB()

        If MyNumState.Process <> CJACCESS2.CState.EProcess.Login Then

            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ProcessError, "", "", "", "", ArbitraryIdentifier, "")
            res.To_DB()

            ' ロールバックを行う
            CJACCESS2.Close_Connection()
            Return ""
        Else
            ' Sends the passcode together with the authentication session that execLogin saved.
            Dim Url As String = Get_URL("authMFA")

            Dim Req_SKG_IF_003 As New CMyNumAPI.CRequestBody_SKG_IF_003
            Req_SKG_IF_003.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
            Req_SKG_IF_003.MessageHeader.VendorCode = VendorCode
            Req_SKG_IF_003.MessageHeader.LoginId = Loginid
            Req_SKG_IF_003.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
            Req_SKG_IF_003.MessageBody.Passcode = Passcode
            Req_SKG_IF_003.MessageBody.AuthenticationSession = MyNumState.AuthenticationSession

            Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_003)

            Dim Client As New System.Net.WebClient
            Client.Encoding = Text.Encoding.UTF8
            Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
            Client.Headers.Add("Host", Get_Host)

            Dim ResString As String = ""
            ' Transport failures are recorded and jump to Finish, exactly as in execLogin.
            Try
                ResString = Client.UploadString(Url, Json)
            Catch webEx As System.Net.WebException
                If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                    Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                    Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                      errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                    res.To_DB()
                Else
                    Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                      "", "", "", webEx.Message, ArbitraryIdentifier, "")
                    res.To_DB()
                End If

                GoTo Finish
            Catch ex As Exception
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                      "", "", "", ex.Message, ArbitraryIdentifier, "")
                res.To_DB()
                GoTo Finish
            End Try

            Dim Res_SKG_IF_004 = JsonConvert.DeserializeObject(Of CMyNumAPI.CResponseBody_SKG_IF_004)(ResString)

            Select Case Res_SKG_IF_004.MessageHeader.SegmentOfResult
                ' On success the stage becomes AuthMFA, and the ID, access and refresh tokens and
                ' their lifetime are saved. Every later step accepts only this stage or GetData.
                Case "1"
                    MyNumState.Process = CJACCESS2.CState.EProcess.AuthMFA
                    MyNumState.ProcessExecutionTime = Res_SKG_IF_004.MessageHeader.ProcessExecutionTime
                    MyNumState.IdToken = Res_SKG_IF_004.MessageBody.IdToken
                    MyNumState.AccessToken = Res_SKG_IF_004.MessageBody.AccessToken
                    MyNumState.RefreshToken = Res_SKG_IF_004.MessageBody.RefreshToken
                    MyNumState.ExpiresIn = Res_SKG_IF_004.MessageBody.ExpiresIn
                    MyNumState.To_DB()

                    Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_004.MessageHeader)
                    resLogin.To_DB()
                Case Else
                    Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                      "",
                                                      Res_SKG_IF_004.MessageHeader.SegmentOfResult,
                                                      Res_SKG_IF_004.MessageHeader.ErrorCode,
                                                      Res_SKG_IF_004.MessageHeader.ErrorCode,
                                                      ArbitraryIdentifier,
                                                      Res_SKG_IF_004.MessageHeader.ProcessExecutionTime)
                    res.To_DB()
            End Select

Finish:
            If Not Client Is Nothing Then
                Client.Dispose()
            End If
            CJACCESS2.Close_Connection()
            Return ResString
        End If
    End Function

    ''' <summary>
    ''' Asks the server for the number of records matching the search fields. It requires stage
    ''' AuthMFA or GetData; otherwise a ProcessError is recorded and an empty string returned. The
    ''' stored state is read here but never changed.
    ''' </summary>
    Public Shared Function GetCount() As String
        CJACCESS2.Open_Connection()
        MyNumState = New CJACCESS2.CState
        MyNumState.From_DB()

        Select Case MyNumState.Process
            ' These two stages fall through the empty case to the request; every other stage is
            ' rejected.
            Case CJACCESS2.CState.EProcess.AuthMFA, CJACCESS2.CState.EProcess.GetData
            Case Else

                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ProcessError, "", "", "", "", ArbitraryIdentifier, "")
                res.To_DB()

                ' ロールバックを行う
                CJACCESS2.Close_Connection()
                Return ""
        End Select

        Dim Req_SKG_IF_101 As New CMyNumAPI.CRequestBody_SKG_IF_101
        Req_SKG_IF_101.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
        Req_SKG_IF_101.MessageHeader.VendorCode = VendorCode
        Req_SKG_IF_101.MessageHeader.LoginId = Loginid
        Req_SKG_IF_101.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
        ' The search fields are passed exactly as Main2 parsed them, so any that were not filled
        ' go out as empty strings.
        Req_SKG_IF_101.MessageBody.InquiryRequestInfo.SearchStartDateTime = SearchStartDateTime
        Req_SKG_IF_101.MessageBody.InquiryRequestInfo.SearchEndDateTime = SearchEndDateTime
        Req_SKG_IF_101.MessageBody.InquiryRequestInfo.SearchQualificationConfirmationLoginId = SearchQualificationConfirmationLoginId
        Req_SKG_IF_101.MessageBody.InquiryRequestInfo.ReferenceNumber = ReferenceNumber

        Dim Url As String = Get_URL("count")

        Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_101)


        Dim Client As New System.Net.WebClient
        Client.Encoding = Text.Encoding.UTF8
        Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        Client.Headers.Add("Host", Get_Host)
        ' The stored ID token is sent as the Authorization value exactly as saved, with no scheme
        ' prefix added.
        Client.Headers.Add("Authorization", MyNumState.IdToken)


        ' 資格確認コード対応のためPOSTの記載を追加
        Dim ResString As String = ""
        Try
            ResString = Client.UploadString(Url, Json)
        Catch webEx As System.Net.WebException
            If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                res.To_DB()
            Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", webEx.Message, ArbitraryIdentifier, "")
                res.To_DB()
            End If

            GoTo Finish

        Catch ex As Exception
            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", ex.Message, ArbitraryIdentifier, "")
            res.To_DB()
            GoTo Finish
        End Try

        Dim Res_SKG_IF_102 = JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_102)(ResString)

        Select Case Res_SKG_IF_102.MessageHeader.SegmentOfResult
            Case "1"
                ' Unlike the other steps, success here is recorded from the whole reply object
                ' rather than from its header alone.
                Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_102)
                resLogin.To_DB()
            Case Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                  "",
                                                  Res_SKG_IF_102.MessageHeader.SegmentOfResult,
                                                  Res_SKG_IF_102.MessageHeader.ErrorCode,
                                                  Res_SKG_IF_102.MessageHeader.ErrorCode,
                                                  ArbitraryIdentifier,
                                                  Res_SKG_IF_102.MessageHeader.ProcessExecutionTime)
                res.To_DB()
        End Select

Finish:
        If Not Client Is Nothing Then
            Client.Dispose()
        End If
        CJACCESS2.Close_Connection()
        Return ResString
    End Function
    ''' <summary>
    ''' Fetches one page of matching records using PageIndex and PageCount, with the same stage
    ''' check as GetCount. The stored state is not changed, so successive pages reuse the same ID
    ''' token.
    ''' </summary>
    Public Shared Function GetData() As String
        CJACCESS2.Open_Connection()
        MyNumState = New CJACCESS2.CState
        MyNumState.From_DB()

        Select Case MyNumState.Process
            Case CJACCESS2.CState.EProcess.AuthMFA, CJACCESS2.CState.EProcess.GetData
            Case Else

                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ProcessError, "", "", "", "", ArbitraryIdentifier, "")
                res.To_DB()

                ' ロールバックを行う
                CJACCESS2.Close_Connection()
                Return ""
        End Select

        Dim Req_SKG_IF_103 As New CMyNumAPI.CRequestBody_SKG_IF_103
        Req_SKG_IF_103.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
        Req_SKG_IF_103.MessageHeader.VendorCode = VendorCode
        Req_SKG_IF_103.MessageHeader.LoginId = Loginid
        Req_SKG_IF_103.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
        Req_SKG_IF_103.MessageBody.InquiryRequestInfo.SearchStartDateTime = SearchStartDateTime
        Req_SKG_IF_103.MessageBody.InquiryRequestInfo.SearchEndDateTime = SearchEndDateTime
        Req_SKG_IF_103.MessageBody.InquiryRequestInfo.SearchQualificationConfirmationLoginId = SearchQualificationConfirmationLoginId
        Req_SKG_IF_103.MessageBody.InquiryRequestInfo.ReferenceNumber = ReferenceNumber
        ' Page values come from Val in Main2, so a missing or malformed page argument arrives here
        ' as 0.
        Req_SKG_IF_103.MessageBody.InquiryRequestInfo.PageIndex = PageIndex
        Req_SKG_IF_103.MessageBody.InquiryRequestInfo.PageCount = PageCount

        Dim Url As String = Get_URL("search")

        Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_103)


        Dim Client As New System.Net.WebClient
        Client.Encoding = Text.Encoding.UTF8
        Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        Client.Headers.Add("Host", Get_Host)
        Client.Headers.Add("Authorization", MyNumState.IdToken)


        ' 資格確認コード対応のためPOSTの記載を追加
        Dim ResString As String = ""
        Try
            ResString = Client.UploadString(Url, Json)
        Catch webEx As System.Net.WebException
            If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                res.To_DB()
            Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", webEx.Message, ArbitraryIdentifier, "")
                res.To_DB()
            End If

            GoTo Finish
        Catch ex As Exception
            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", ex.Message, ArbitraryIdentifier, "")
            res.To_DB()
            GoTo Finish
        End Try


        Dim Res_SKG_IF_104 = JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_104)(ResString)

        Select Case Res_SKG_IF_104.MessageHeader.SegmentOfResult
            Case "1"

                ' Both the parsed reply and the raw JSON text are passed to Add_Res104, and this
                ' happens before the success record is written.
                CJACCESS2.Add_Res104(Res_SKG_IF_104, ResString)
                Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_104.MessageHeader)
                resLogin.To_DB()
            Case Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                  "",
                                                  Res_SKG_IF_104.MessageHeader.SegmentOfResult,
                                                  Res_SKG_IF_104.MessageHeader.ErrorCode,
                                                  Res_SKG_IF_104.MessageHeader.ErrorCode,
                                                  ArbitraryIdentifier,
                                                  Res_SKG_IF_104.MessageHeader.ProcessExecutionTime)
                res.To_DB()
        End Select

Finish:
        If Not Client Is Nothing Then
            Client.Dispose()
        End If
        CJACCESS2.Close_Connection()
        Return ResString
    End Function

    ''' <summary>
    ''' Ends the session by sending the stored access token, with the same stage check as GetCount.
    ''' On success it saves a newly constructed CState over the stored one and then calls
    ''' Delete_All_Res104. If the server refuses, the stored tokens remain.
    ''' </summary>
    Public Shared Function execLogout() As String
        CJACCESS2.Open_Connection()
        MyNumState = New CJACCESS2.CState
        MyNumState.From_DB()

        Select Case MyNumState.Process
            Case CJACCESS2.CState.EProcess.AuthMFA, CJACCESS2.CState.EProcess.GetData
            Case Else

                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ProcessError, "", "", "", "", ArbitraryIdentifier, "")
                res.To_DB()

                ' ロールバックを行う
                CJACCESS2.Close_Connection()
                Return ""
        End Select


        Dim Url As String = Get_URL("execLogout")


        Dim Req_SKG_IF_007 As New CMyNumAPI.CRequestBody_SKG_IF_007
        Req_SKG_IF_007.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
        Req_SKG_IF_007.MessageHeader.VendorCode = VendorCode
        Req_SKG_IF_007.MessageHeader.LoginId = Loginid
        Req_SKG_IF_007.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
        ' The access token saved by execPassCode or RefreshToken goes in the body, while the ID
        ' token goes in the Authorization header.
        Req_SKG_IF_007.MessageBody.AccessToken = MyNumState.AccessToken


        Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_007)

        Dim Client As New System.Net.WebClient
        Client.Encoding = Text.Encoding.UTF8
        Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        Client.Headers.Add("Host", Get_Host)
        Client.Headers.Add("Authorization", MyNumState.IdToken)


        ' 資格確認コード対応のためPOSTの記載を追加
        Dim ResString As String = ""

        Try
            ResString = Client.UploadString(Url, Json)
        Catch webEx As System.Net.WebException
            If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                res.To_DB()
            Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", webEx.Message, ArbitraryIdentifier, "")
                res.To_DB()
            End If

            GoTo Finish
        Catch ex As Exception
            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", ex.Message, ArbitraryIdentifier, "")
            res.To_DB()
            GoTo Finish
        End Try


        Dim Res_SKG_IF_008 = JsonConvert.DeserializeObject(Of CMyNumAPI.CResponseBody_SKG_IF_008)(ResString)

        Select Case Res_SKG_IF_008.MessageHeader.SegmentOfResult
            Case "1"
                ' A fresh CState replaces the loaded one before saving, so the tokens saved by
                ' execPassCode and RefreshToken are overwritten.
                MyNumState = New CJACCESS2.CState
                MyNumState.To_DB()

                Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_008.MessageHeader)
                resLogin.To_DB()

                CJACCESS2.Delete_All_Res104()

            Case Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                  "",
                                                  Res_SKG_IF_008.MessageHeader.SegmentOfResult,
                                                  Res_SKG_IF_008.MessageHeader.ErrorCode,
                                                  Res_SKG_IF_008.MessageHeader.ErrorCode,
                                                  ArbitraryIdentifier,
                                                  Res_SKG_IF_008.MessageHeader.ProcessExecutionTime)
                res.To_DB()
        End Select


Finish:
        If Not Client Is Nothing Then
            Client.Dispose()
        End If
        CJACCESS2.Close_Connection()
        Return ResString
    End Function

    ''' <summary>
    ''' Renews the tokens using the stored refresh token, with the same stage check as GetCount. On
    ''' success the stage is set back to AuthMFA, and the ID token, access token and lifetime are
    ''' replaced.
    ''' </summary>
    Public Shared Function RefreshToken() As String
        CJACCESS2.Open_Connection()
        MyNumState = New CJACCESS2.CState
        MyNumState.From_DB()

        Select Case MyNumState.Process
            Case CJACCESS2.CState.EProcess.AuthMFA, CJACCESS2.CState.EProcess.GetData
            Case Else

                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ProcessError, "", "", "", "", ArbitraryIdentifier, "")
                res.To_DB()

                ' ロールバックを行う
                CJACCESS2.Close_Connection()
                Return ""
        End Select


        Dim Url As String = Get_URL("refreshToken")


        Dim Req_SKG_IF_005 As New CMyNumAPI.CRequestBody_SKG_IF_005
        Req_SKG_IF_005.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
        Req_SKG_IF_005.MessageHeader.VendorCode = VendorCode
        Req_SKG_IF_005.MessageHeader.LoginId = Loginid
        Req_SKG_IF_005.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
        Req_SKG_IF_005.MessageBody.RefreshToken = MyNumState.RefreshToken


        Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_005)

        Dim Client As New System.Net.WebClient
        Client.Encoding = Text.Encoding.UTF8
        Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        Client.Headers.Add("Host", Get_Host)
        Client.Headers.Add("Authorization", MyNumState.IdToken)


        ' 資格確認コード対応のためPOSTの記載を追加
        Dim ResString As String = ""

        Try
            ResString = Client.UploadString(Url, Json)
        Catch webEx As System.Net.WebException
            If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                res.To_DB()
            Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", webEx.Message, ArbitraryIdentifier, "")
                res.To_DB()
            End If

            GoTo Finish
        Catch ex As Exception
            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", ex.Message, ArbitraryIdentifier, "")
            res.To_DB()
            GoTo Finish
        End Try


        Dim Res_SKG_IF_006 = JsonConvert.DeserializeObject(Of CMyNumAPI.CResponseBody_SKG_IF_006)(ResString)

        Select Case Res_SKG_IF_006.MessageHeader.SegmentOfResult
            Case "1"
                ' The stage is reset to AuthMFA even if it was GetData before.
                MyNumState.Process = CJACCESS2.CState.EProcess.AuthMFA
                MyNumState.ProcessExecutionTime = Res_SKG_IF_006.MessageHeader.ProcessExecutionTime
                MyNumState.IdToken = Res_SKG_IF_006.MessageBody.IdToken
                MyNumState.AccessToken = Res_SKG_IF_006.MessageBody.AccessToken
                ' The stored refresh token is not reassigned, so it stays as execPassCode saved it
                ' and every later refresh sends the same one.
                MyNumState.ExpiresIn = Res_SKG_IF_006.MessageBody.ExpiresIn
                MyNumState.To_DB()

                Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_006.MessageHeader)
                resLogin.To_DB()
            Case Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                  "",
                                                  Res_SKG_IF_006.MessageHeader.SegmentOfResult,
                                                  Res_SKG_IF_006.MessageHeader.ErrorCode,
                                                  Res_SKG_IF_006.MessageHeader.ErrorCode,
                                                  ArbitraryIdentifier,
                                                  Res_SKG_IF_006.MessageHeader.ProcessExecutionTime)
                res.To_DB()
        End Select


Finish:
        If Not Client Is Nothing Then
            Client.Dispose()
        End If
        CJACCESS2.Close_Connection()
        Return ResString
    End Function

    ''' <summary>
    ''' Sends a reference number with the insurer and insured-card fields, all taken exactly as
    ''' given from arguments 6 to 10. It uses the same stage check as GetCount and does not change
    ''' the stored state.
    ''' </summary>
    Public Shared Function Regist() As String
        CJACCESS2.Open_Connection()
        MyNumState = New CJACCESS2.CState
        MyNumState.From_DB()

        Select Case MyNumState.Process
            Case CJACCESS2.CState.EProcess.AuthMFA, CJACCESS2.CState.EProcess.GetData
            Case Else

                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ProcessError, "", "", "", "", ArbitraryIdentifier, "")
                res.To_DB()

                ' ロールバックを行う
                CJACCESS2.Close_Connection()
                Return ""
        End Select


        Dim Url As String = Get_URL("regist")


        Dim Req_SKG_IF_105 As New CMyNumAPI.CRequestBody_SKG_IF_105
        Req_SKG_IF_105.MessageHeader.MedicalInstitutionCode = MedicalInstitutionCode
        Req_SKG_IF_105.MessageHeader.VendorCode = VendorCode
        Req_SKG_IF_105.MessageHeader.LoginId = Loginid
        Req_SKG_IF_105.MessageHeader.ArbitraryIdentifier = ArbitraryIdentifier
        Req_SKG_IF_105.MessageBody.ReferenceNumberRegistrationInfo.ReferenceNumber = ReferenceNumber
        Req_SKG_IF_105.MessageBody.ReferenceNumberRegistrationInfo.InsurerNumber = InsurerNumber
        Req_SKG_IF_105.MessageBody.ReferenceNumberRegistrationInfo.InsuredCardSymbol = InsuredCardSymbol
        Req_SKG_IF_105.MessageBody.ReferenceNumberRegistrationInfo.InsuredIdentificationNumber = InsuredIdentificationNumber
        Req_SKG_IF_105.MessageBody.ReferenceNumberRegistrationInfo.InsuredBranchNumber = InsuredBranchNumber

        Dim Json = JsonConvert.SerializeObject(Req_SKG_IF_105)

        Dim Client As New System.Net.WebClient
        Client.Encoding = Text.Encoding.UTF8
        Client.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        Client.Headers.Add("Host", Get_Host)
        Client.Headers.Add("Authorization", MyNumState.IdToken)


        ' 資格確認コード対応のためPOSTの記載を追加
        Dim ResString As String = ""

        Try
            ResString = Client.UploadString(Url, Json)
        Catch webEx As System.Net.WebException
            If webEx.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim errorResponse = DirectCast(webEx.Response, System.Net.HttpWebResponse)
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  errorResponse.StatusCode, "", "", errorResponse.StatusDescription, ArbitraryIdentifier, "")
                res.To_DB()
            Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", webEx.Message, ArbitraryIdentifier, "")
                res.To_DB()
            End If

            GoTo Finish
        Catch ex As Exception
            Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.NotExistResponseError,
                                                  "", "", "", ex.Message, ArbitraryIdentifier, "")
            res.To_DB()
            GoTo Finish
        End Try


        Dim Res_SKG_IF_006 = JsonConvert.DeserializeObject(Of CMyNumAPI.CResponseBody_SKG_IF_006)(ResString)

        ' Only the header of the parsed reply is used, either to record success or to record the
        ' server's error.
        Select Case Res_SKG_IF_006.MessageHeader.SegmentOfResult
            Case "1"
                Dim resLogin As New CJACCESS2.CResponse(Res_SKG_IF_006.MessageHeader)
                resLogin.To_DB()
            Case Else
                Dim res As New CJACCESS2.CResponse(CJACCESS2.CResponse.EErrorFLag.ExistResponseError,
                                                  "",
                                                  Res_SKG_IF_006.MessageHeader.SegmentOfResult,
                                                  Res_SKG_IF_006.MessageHeader.ErrorCode,
                                                  Res_SKG_IF_006.MessageHeader.ErrorCode,
                                                  ArbitraryIdentifier,
                                                  Res_SKG_IF_006.MessageHeader.ProcessExecutionTime)
                res.To_DB()
        End Select


Finish:
        If Not Client Is Nothing Then
            Client.Dispose()
        End If
        CJACCESS2.Close_Connection()
        Return ResString
    End Function

    ''' <summary>
    ''' Builds the endpoint for a command by appending the command name as the last path segment to
    ''' one of three service paths. execLogin and authMFA share one path; count, search and regist
    ''' share a second; execLogout and refreshToken share a third. One specific institution code
    ''' selects a separate host and base path for all seven commands, and every other code uses the
    ''' second set. A name not listed leaves the result as Nothing, but every caller passes one of
    ''' the listed literals.
    ''' </summary>
    Public Shared Function Get_URL(Cmd As String) As String
        If MedicalInstitutionCode = "9884800013" Then
            Select Case Cmd
                Case "execLogin"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50050/" + Cmd
                '#158 ADD 資格確認コード
                Case "authMFA"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50050/" + Cmd
                '#158 ADD 資格確認コード
                Case "count"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50053/" + Cmd
                '#158 ADD 資格確認コード
                Case "search"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50053/" + Cmd
                '#158 ADD 資格確認コード
                Case "execLogout"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50051/" + Cmd
                '#158 ADD 資格確認コード
                Case "refreshToken"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50051/" + Cmd
                Case "regist"
                    Get_URL = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50053/" + Cmd
            End Select
        Else
            Select Case Cmd
                Case "execLogin"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50050/" + Cmd
                '#158 ADD 資格確認コード
                Case "authMFA"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50050/" + Cmd
                '#158 ADD 資格確認コード
                Case "count"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50053/" + Cmd
                '#158 ADD 資格確認コード
                Case "search"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50053/" + Cmd
                '#158 ADD 資格確認コード
                Case "execLogout"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50051/" + Cmd
                '#158 ADD 資格確認コード
                Case "refreshToken"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50051/" + Cmd
                Case "regist"
                    Get_URL = "https://rest.skg.onshikaku.org/skg-api-pro/MSA50053/" + Cmd
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns the Host header value using the same institution-code test as Get_URL, so the header
    ''' names the host the URL points to. Any change to that test must be made in both functions.
    ''' </summary>
    Public Shared Function Get_Host() As String
        If MedicalInstitutionCode = "9884800013" Then
            Get_Host = "rest.skg-st.onshikaku.org"
        Else
            Get_Host = "rest.skg.onshikaku.org"
        End If
    End Function

    ''' <summary>
    ''' Loads every assembly this executable references, which throws if one cannot be found. It
    ''' shows a message box with the file location only for the one named ADODB.
    ''' </summary>
    Public Shared Sub GetAssemblies()
        Dim MyAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim MyAssembliesNameArray() As Reflection.AssemblyName = MyAssembly.GetReferencedAssemblies

        Dim name As Reflection.AssemblyName
        For Each name In MyAssembliesNameArray
            Dim MyAppAssembly As Reflection.Assembly = Reflection.Assembly.Load(name.FullName)

            If name.Name = "ADODB" Then
                MsgBox(name.Name + " : " + MyAppAssembly.Location)
            End If


        Next
    End Sub
End Class
