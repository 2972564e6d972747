Imports Xunit
Imports ReadHokenData
Imports EErrorFLag = ReadHokenData.CJACCESS2.CResponse.EErrorFLag
Imports EProcess = ReadHokenData.CJACCESS2.CState.EProcess

''' <summary>
''' Each command run as its own process, as the clinic's system runs it.
''' </summary>
Public Class CommandTests
    ''' <summary>
    ''' Run joins its arguments with spaces, so this one string reaches the program as two
    ''' arguments, the search start "202411010000" and end "202412271500".
    ''' </summary>
    Const Period As String = "202411010000 202412271500"

    <Fact>
    Public Sub NoArgumentExitsAtOnce()
        ' Started under mono with no command; the process must end within 30000 ms with exit code
        ' 0.
        Using P As Process = Process.Start(New ProcessStartInfo("mono", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReadHokenData.exe")) With {.UseShellExecute = False})
            Assert.True(P.WaitForExit(30000))
            Assert.Equal(0, P.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub ExecLoginStoresTheSession()
        NewDatabase()
        ' Run puts the data folder and "ID1" first, so the program gets execLogin, the folder, the
        ' identifier, the institution code, the login id and the password.
        Dim Res = Run("execLogin", "ID1", "9884800013", "user01", "pass01")

        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        Assert.Equal("ID1", Res.ArbitraryIdentifier)
        Dim State = StoredState()
        Assert.Equal(EProcess.Login, State.Process)
        ' authMFA needs this session and the Login step; without them it is refused, as
        ' AuthMFAInTheWrongStepIsRefusedUnsent shows.
        Assert.NotEqual("", State.AuthenticationSession)
    End Sub

    <Fact>
    Public Sub AuthMFAStoresTheTokens()
        LogIn()

        Assert.Equal(EErrorFLag.NoError, Latest.ErrorFlag)
        Dim State = StoredState()
        Assert.Equal(EProcess.AuthMFA, State.Process)
        Assert.NotEqual("", State.IdToken)
        Assert.NotEqual("", State.RefreshToken)
        ' ExpiresIn is stored as the reply's text, not as a number.
        Assert.Equal("3600", State.ExpiresIn)
    End Sub

    <Fact>
    Public Sub AuthMFAInTheWrongStepIsRefusedUnsent()
        NewDatabase()
        ' No server is listening: a request sent would be recorded as NotExistResponseError.
        Dim Res = RunThrough("http://127.0.0.1:9", "authMFA", "ID2", "9884800013", "user01", "123456")

        ' ProcessError, not NotExistResponseError, shows the step check refused before any request
        ' went out; the response still carries the identifier.
        Assert.Equal(EErrorFLag.ProcessError, Res.ErrorFlag)
        Assert.Equal("ID2", Res.ArbitraryIdentifier)
    End Sub

    <Fact>
    Public Sub CountRecordsTheHistoryDataCount()
        LogIn()
        ' "LoginId=" and "RefNum=" with nothing after them leave both filters empty, so the count
        ' covers every record in Period.
        Dim Res = Run("count", "ID3", "9884800013", "user01", Period, "LoginId=", "RefNum=")

        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        Assert.Equal("3", Res.HistoryDataCount)
    End Sub

    ''' <summary>
    ''' The login-id filter is what follows the argument's first 8 characters; 8 or fewer leave it
    ''' empty.
    ''' </summary>
    <Theory>
    <InlineData("LoginId=user03", "1")>
    <InlineData("user03", "3")>
    Public Sub CountTakesTheLoginIdAfterItsPrefix(Argument As String, Count As String)
        LogIn()

        ' "LoginId=" is 8 characters, so "LoginId=user03" filters on "user03" and counts 1;
        ' "user03" has only 6, leaves the filter empty and counts all 3.
        Assert.Equal(Count, Run("count", "ID4", "9884800013", "user01", Period, Argument, "RefNum=").HistoryDataCount)
    End Sub

    <Fact>
    Public Sub SearchStoresTheReply()
        LogIn()
        ' The last two arguments are the page index and page count; LogIn made a new database, so
        ' the stored reply gets key 1.
        Dim Res = Run("search", "ID5", "9884800013", "user01", Period, "LoginId=", "RefNum=", "1", "10")

        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        Assert.Equal("3", Res104(1).MessageBody.InquiryResultInfo.HistoryDataCount)
    End Sub

    ''' <summary>
    ''' Page numbers go through Val: "2x" is page 2, and "x" is 0, which the service refuses.
    ''' </summary>
    <Fact>
    Public Sub SearchReadsPageNumbersThroughVal()
        LogIn()
        Assert.Equal(EErrorFLag.NoError, Run("search", "ID6", "9884800013", "user01", Period, "LoginId=", "RefNum=", "2x", "2").ErrorFlag)

        Dim Res = Run("search", "ID7", "9884800013", "user01", Period, "LoginId=", "RefNum=", "x", "2")
        ' The service answered, so the flag is ExistResponseError and its error code is kept.
        Assert.Equal(EErrorFLag.ExistResponseError, Res.ErrorFlag)
        Assert.Equal("E0004", Res.ErrorCode)
    End Sub

    ''' <summary>
    ''' regist sets the reference number, which count then finds after its 7-character prefix.
    ''' </summary>
    <Fact>
    Public Sub RegistSetsTheReferenceNumberThatCountFinds()
        LogIn()
        ' "R" and 8 hex digits from a new Guid, so each run registers a different reference
        ' number.
        Dim Reference = "R" + Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim Res = Run("regist", "ID8", "9884800013", "user01", Reference, "01270016", "23400009", "4", "00")

        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        ' "RefNum=" is 7 characters, so count filters on exactly Reference.
        Assert.Equal("2", Run("count", "ID9", "9884800013", "user01", "202401010000 202512312359", "LoginId=", "RefNum=" + Reference).HistoryDataCount)
    End Sub

    <Fact>
    Public Sub RefreshTokenReplacesTheIdToken()
        LogIn()
        Dim Before = StoredState()
        Dim Res = Run("refreshToken", "ID10", "9884800013", "user01")

        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        Dim After = StoredState()
        Assert.NotEqual(Before.IdToken, After.IdToken)
        ' The refresh reply, CResponseBody_SKG_IF_006, has no RefreshToken, so the stored one
        ' stays as it was.
        Assert.Equal(Before.RefreshToken, After.RefreshToken)
    End Sub

    <Fact>
    Public Sub ExecLogoutClearsTheStateAndTheStoredReplies()
        LogIn()
        ' Stores a reply under key 1, so the Nothing check below proves logout deleted it.
        Run("search", "ID11", "9884800013", "user01", Period, "LoginId=", "RefNum=", "1", "10")
        Dim Res = Run("execLogout", "ID12", "9884800013", "user01")

        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        Assert.Equal(EProcess.None, StoredState.Process)
        Assert.Equal("", StoredState.IdToken)
        Assert.Null(Res104(1))
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRecordedWithTheErrorCode()
        NewDatabase()
        ' The service refuses the password with E0001; the state stays at None and does not move
        ' to Login.
        Dim Res = Run("execLogin", "ID13", "9884800013", "user01", "wrong")

        Assert.Equal(EErrorFLag.ExistResponseError, Res.ErrorFlag)
        Assert.Equal("E0001", Res.ErrorCode)
        Assert.Equal(EProcess.None, StoredState.Process)
    End Sub

    <Fact>
    Public Sub ACallWithoutALiveTokenIsRecordedWithStatus401()
        NewDatabase()
        CJACCESS2.Open_Connection()
        ' A state that claims authMFA ran, with a token the service never issued; this test has no
        ' fixture, so it opens and closes its own connection before the command runs.
        Dim State As New CJACCESS2.CState With {.Process = EProcess.AuthMFA, .IdToken = "not-issued"}
        State.To_DB()
        CJACCESS2.Close_Connection()
        Dim Res = Run("count", "ID14", "9884800013", "user01", Period, "LoginId=", "RefNum=")

        Assert.Equal(EErrorFLag.NotExistResponseError, Res.ErrorFlag)
        ' The refusal is kept as the status number "401", with NotExistResponseError.
        Assert.Equal("401", Res.HTTPStatusCode)
    End Sub

    <Fact>
    Public Sub NoServerListeningIsRecordedWithTheMessage()
        NewDatabase()
        Dim Res = RunThrough("http://127.0.0.1:9", "execLogin", "ID15", "9884800013", "user01", "pass01")

        Assert.Equal(EErrorFLag.NotExistResponseError, Res.ErrorFlag)
        ' ErrorMessage is read back as an Object that may be DBNull, so GetStr2 turns it into text
        ' before the comparison.
        Assert.NotEqual("", CJACCESS2.GetStr2(Res.ErrorMessage))
    End Sub
End Class
