' Runs a step-by-step test client for a JSON REST service from button clicks, showing each raw
' response in txtRes and status details in lstError. Most buttons set shared properties on
' CReadHokenData, call its matching method, then call ShowResponse, which reads a response record
' back through CJACCESS2. The form also has its own request functions. Each one serializes a
' request body with Newtonsoft.Json, POSTs it through WebClient and returns the response text, or
' an empty string after listing the exception chain in lstError. The steps must run in order.
' cmdPassCode_Click fills m_PassCodeRes, whose IdToken the authorized functions need.
' cmdGetData_Click fills m_DataRes, which cmdSaveData_Click stores.
Imports Newtonsoft

Public Class frmCHttpTest
    ''' <summary>
    ''' Sends a GET with browser-like headers and a 10-second timeout, blocking until it finishes,
    ''' and returns the body text. A request failure or a timeout is reported on the console and
    ''' yields Nothing. Other exception types reach the caller.
    ''' </summary>
    Function GetWebPage(uri As System.Uri) As String
        ' The client is disposed after each call, so the headers set here apply only to this one
        ' request.
        Using cl As New Net.Http.HttpClient()
            'ヘッダーの追加
            cl.DefaultRequestHeaders.Add("User-Agent", "Mozilla/5.0 (Windows NT 6.3; Trident/7.0; rv:11.0) like Gecko")
            cl.DefaultRequestHeaders.Add("Accept-Language", "ja-JP")
            'ウェイトタイムの設定
            cl.Timeout = TimeSpan.FromSeconds(10) '10秒
            Try
                'コンテンツを取得
                Dim t As Task(Of Net.Http.HttpResponseMessage) = cl.GetAsync(uri)
                ' GetResult throws the request's own exception, not an AggregateException, so
                ' the Catch blocks below take it.
                t.GetAwaiter().GetResult()

                '取得したコンテンツの読み込み
                Return t.Result.Content.ReadAsStringAsync().Result
            Catch ex As Net.Http.HttpRequestException
                'タイムアウト以外の例外の時
                Console.WriteLine(vbCr & "例外発生!")
                ' Walks the inner-exception chain from the outermost exception inward, so a
                ' wrapped cause is printed after the wrapper's own message.
                Dim e As Exception = ex
                Do While (e IsNot Nothing)
                    Console.WriteLine("例外メッセージ: {0} ", e.Message)
                    e = e.InnerException
                Loop
            Catch ex As Threading.Tasks.TaskCanceledException
                'タイムアウトした時
                Console.WriteLine(vbCr & "タイムアウト!")
                Console.WriteLine("例外メッセージ: {0} ", ex.Message)
            End Try
        End Using

        ' This is reached only after one of the Catch blocks runs, because a successful fetch
        ' returns inside the Try.
        Return Nothing
    End Function

    Dim m_LoginRes As CMyNumAPI.CResponseBody_SKG_IF_002
    ''' <summary>
    ''' Set by cmdPassCode_Click. Its MessageBody.IdToken becomes the Authorization header in
    ''' LogOut, GetCount, GetData and Regist.
    ''' </summary>
    Dim m_PassCodeRes As CMyNumAPI.CResponseBody_SKG_IF_004
    Dim m_CountRes As CMyNumAPI.CSKG_IF_102
    ''' <summary>
    ''' Set by cmdGetData_Click and written to the database by cmdSaveData_Click.
    ''' </summary>
    Dim m_DataRes As CMyNumAPI.CSKG_IF_104

    Private Sub cmdRead_Click(sender As Object, e As EventArgs) Handles cmdRead.Click
        Console.WriteLine("HttpClientクラスでWebページを取得する")
        Dim uri As New Uri("http://www.vendor.example/")
        Dim res As String = GetWebPage(uri)
        ' On failure txtRes keeps its previous text instead of being blanked.
        If res IsNot Nothing Then
            Me.txtRes.Text = res
        End If
    End Sub
    ''' <summary>
    ''' POSTs the serialized body, since UploadString without a method uses POST. It returns the
    ''' response text, or "" if anything thrown by the upload was caught. PassCode, LogOut,
    ''' GetCount, GetData, RefreshToken and Regist repeat this pattern. They differ only in endpoint
    ''' path and in whether an Authorization header is added.
    ''' </summary>
    Function Login(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_001) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50050/execLogin"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        ' UTF-8 is used both to encode the JSON string sent and to decode the reply, matching the
        ' charset in the Content-Type header.
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        ' The initial empty string is the failure result, so callers get "" rather than Nothing,
        ' unlike GetWebPage.
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        ' Reached after success and after failure alike, because the Catch takes every exception
        ' raised by the upload.
        _WebClient.Dispose()
        Return ResString
    End Function
    Function PassCode(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_003) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50050/authMFA"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        _WebClient.Dispose()
        Return ResString
    End Function
    Function LogOut(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_007) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50051/execLogout"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        ' The token is sent bare, with no scheme prefix. It is read outside the Try, so if
        ' m_PassCodeRes is still Nothing this line throws a NullReferenceException to the caller.
        _WebClient.Headers.Add("Authorization", Me.m_PassCodeRes.MessageBody.IdToken)
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        _WebClient.Dispose()
        Return ResString
    End Function
    Function GetCount(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_101) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50053/count"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        ' Same precondition as LogOut: the passcode step must already have filled m_PassCodeRes.
        _WebClient.Headers.Add("Authorization", Me.m_PassCodeRes.MessageBody.IdToken)
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        _WebClient.Dispose()
        Return ResString
    End Function
    Function GetData(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_103) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50053/search"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        ' Same precondition: m_PassCodeRes must be set before a search can be sent.
        _WebClient.Headers.Add("Authorization", Me.m_PassCodeRes.MessageBody.IdToken)
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        _WebClient.Dispose()
        Return ResString
    End Function
    ''' <summary>
    ''' Like Login and PassCode, this sends no Authorization header.
    ''' </summary>
    Function RefreshToken(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_005) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50051/refreshToken"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        _WebClient.Dispose()
        Return ResString
    End Function
    Function Regist(ReqBody As CMyNumAPI.CRequestBody_SKG_IF_105) As String

        Dim url As String = "https://rest.skg-st.onshikaku.org/skg-api-stg/MSA50053/regist"
        Dim JSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(ReqBody)
        Dim _WebClient As New System.Net.WebClient
        _WebClient.Encoding = System.Text.Encoding.UTF8

        _WebClient.Headers.Add("Content-Type", "application/json; charset=UTF-8")
        _WebClient.Headers.Add("Host", "rest.skg-st.onshikaku.org")
        ' Same precondition: m_PassCodeRes must hold a token before registering.
        _WebClient.Headers.Add("Authorization", Me.m_PassCodeRes.MessageBody.IdToken)
        Dim ResString As String = ""
        Try
            ResString = _WebClient.UploadString(url, JSON)
        Catch ex As Exception
            OutPutError("例外発生!")
            Dim i As Exception = ex
            Do While i IsNot Nothing
                OutPutError(i.Message)
                i = i.InnerException
            Loop

        End Try

        _WebClient.Dispose()
        Return ResString
    End Function

    ''' <summary>
    ''' Appends without clearing, so messages pile up until ShowResponse clears the list.
    ''' </summary>
    Private Sub OutPutError(S As String)
        Me.lstError.Items.Add(S)
    End Sub

    Private Sub cmdLogin_Click(sender As Object, e As EventArgs) Handles cmdLogin.Click
        ' Joins the current time, in the current culture's format, with the step name so each
        ' stored response can be told apart.
        CReadHokenData.ArbitraryIdentifier = Now.ToString & "Login"

        ' Calls CReadHokenData's own login, not this form's Login function.
        Dim res As String = CReadHokenData.execLogin()
        Me.txtRes.Text = res
        ShowResponse()

    End Sub

    ''' <summary>
    ''' Opens the connection and loads a CResponse with From_DB. It lists the error flag, HTTP
    ''' status, result, error code, error message, history count and identifier in that fixed order,
    ''' then closes the connection.
    ''' </summary>
    Sub ShowResponse()
        CJACCESS2.Open_Connection()
        Dim S As CJACCESS2.CResponse = CJACCESS2.CResponse.From_DB()
        ' Clearing here discards any lines OutPutError added earlier.
        Me.lstError.Items.Clear()
        Me.lstError.Items.Add(S.ErrorFlag)
        Me.lstError.Items.Add(S.HTTPStatusCode)
        Me.lstError.Items.Add(S.Result)
        Me.lstError.Items.Add(CJACCESS2.GetStr2(S.ErrorCode))
        Me.lstError.Items.Add(CJACCESS2.GetStr2(S.ErrorMessage))
        Me.lstError.Items.Add(S.HistoryDataCount)
        Me.lstError.Items.Add(CJACCESS2.GetStr2(S.ArbitraryIdentifier))
        CJACCESS2.Close_Connection()

    End Sub

    Private Sub cmdToDB_Click(sender As Object, e As EventArgs) Handles cmdToDB.Click

        ' Loads a saved search response from a fixed local path as UTF-8. It stores both the
        ' deserialized object and the raw text, as cmdSaveData_Click does for live data. A missing
        ' file makes the StreamReader constructor throw.
        Dim objReader As New System.IO.StreamReader("C:\DDD\MyNoResTest.txt", System.Text.Encoding.GetEncoding("utf-8"))
        Dim SourceText As String = objReader.ReadToEnd()
        objReader.Close()

        Dim rResponseBodyType104 As CMyNumAPI.CSKG_IF_104 = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_104)(SourceText)
        CJACCESS2.Open_Connection()
        CJACCESS2.Add_Res104(rResponseBodyType104, SourceText)
        CJACCESS2.Close_Connection()
    End Sub

    Private Sub cmdReadDB_Click(sender As Object, e As EventArgs) Handles cmdReadDB.Click

        CJACCESS2.Open_Connection()
        Dim rResponseBodyType104 As CMyNumAPI.CSKG_IF_104 = CJACCESS2.Read_Res104(1)
        CJACCESS2.Close_Connection()


    End Sub

    Private Sub cmdPassCode_Click(sender As Object, e As EventArgs) Handles cmdPassCode.Click

        CReadHokenData.ArbitraryIdentifier = Now.ToString & "PassCode"
        CReadHokenData.Passcode = txtPassCode.Text
        Dim res As String = CReadHokenData.execPassCode()
        ' Keeps the parsed reply because its IdToken is what later authorized requests send.
        Me.m_PassCodeRes = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CMyNumAPI.CResponseBody_SKG_IF_004)(res)
        Me.txtRes.Text = res
        ShowResponse()

    End Sub


    Private Sub cmdGetCount_Click(sender As Object, e As EventArgs) Handles cmdGetCount.Click


        ' The date-time text is passed on exactly as typed, with no parsing or validation.
        CReadHokenData.SearchStartDateTime = Me.txtStartDT.Text
        CReadHokenData.SearchEndDateTime = Me.txtEndDT.Text

        Dim res As String = CReadHokenData.GetCount()
        Dim CountRes As CMyNumAPI.CSKG_IF_102 = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_102)(res)
        ' The Try covers a null result, a missing MessageBody or InquiryResultInfo, and a count
        ' CDec cannot convert. All of these fall back to 0. A count of 25 sets the control to 25.
        Try
            ' numPageCount's Maximum is that of PageCount's Integer, so any count fits.
            Me.numPageCount.Value = CDec(CountRes.MessageBody.InquiryResultInfo.HistoryDataCount)
        Catch ex As Exception
            Me.numPageCount.Value = 0
        End Try

        Me.txtRes.Text = res
        ShowResponse()


    End Sub

    Private Sub cmdGetData_Click(sender As Object, e As EventArgs) Handles cmdGetData.Click


        CReadHokenData.SearchStartDateTime = Me.txtStartDT.Text
        CReadHokenData.SearchEndDateTime = Me.txtEndDT.Text
        ' The first page is always requested, with a page size equal to the count from Get Count,
        ' so one call asks for every record. A count of 25 gives page 1 of size 25.
        CReadHokenData.PageIndex = 1                      'ページインデックス
        CReadHokenData.PageCount = Me.numPageCount.Value
        ' Unlike the other steps, no step-name suffix is appended here.
        CReadHokenData.ArbitraryIdentifier = Now.ToString

        Dim res As String = CReadHokenData.GetData()
        ' Kept so cmdSaveData_Click can store the parsed search result.
        Me.m_DataRes = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_104)(res)
        Me.txtRes.Text = res
        ShowResponse()


    End Sub


    Private Sub cmdLogout_Click(sender As Object, e As EventArgs) Handles cmdLogout.Click

        Dim res As String = CReadHokenData.execLogout()
        Me.txtRes.Text = res
        ShowResponse()


    End Sub


    Private Sub cmdSaveData_Click(sender As Object, e As EventArgs) Handles cmdSaveData.Click

        CJACCESS2.Open_Connection()
        ' The raw text is taken from txtRes. If another step ran after Get Data, its reply is
        ' saved alongside the older m_DataRes, so Save must directly follow Get Data.
        CJACCESS2.Add_Res104(Me.m_DataRes, Me.txtRes.Text)
        CJACCESS2.Close_Connection()

    End Sub

    Private Sub cmdRefreshToken_Click(sender As Object, e As EventArgs) Handles cmdRefreshToken.Click
        CReadHokenData.ArbitraryIdentifier = Now.ToString & "RefreshToken"

        ' The reply is not parsed into m_PassCodeRes, so the form's own authorized functions keep
        ' sending the token obtained at the passcode step.
        Dim res As String = CReadHokenData.RefreshToken()
        Me.txtRes.Text = res
        ShowResponse()


    End Sub

    Private Sub cmdRegist_Click(sender As Object, e As EventArgs) Handles cmdRegist.Click
        CReadHokenData.ArbitraryIdentifier = Now.ToString & "Regist"

        ' ReferenceNumber is empty and the insured fields are fixed literals, so every press sends
        ' the same registration values.
        CReadHokenData.ReferenceNumber = ""
        CReadHokenData.InsurerNumber = "01270016"
        CReadHokenData.InsuredCardSymbol = "23400009"
        CReadHokenData.InsuredIdentificationNumber = "4"
        CReadHokenData.InsuredBranchNumber = "00"

        Dim res As String = CReadHokenData.Regist()
        Me.txtRes.Text = res
        ShowResponse()


    End Sub

End Class
