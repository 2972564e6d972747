Imports Xunit
Imports ReadHokenData
Imports EErrorFLag = ReadHokenData.CJACCESS2.CResponse.EErrorFLag
Imports EProcess = ReadHokenData.CJACCESS2.CState.EProcess

''' <summary>
''' CJACCESS2's own calls on a database made from the schema.
''' </summary>
Public Class CJACCESS2Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts on a database freshly made
    ''' from the schema, with the shared adoMyNum connection already open.
    ''' </summary>
    Public Sub New()
        NewDatabase()
        CJACCESS2.Open_Connection()
    End Sub

    ''' <summary>
    ''' Runs after each test; Close_Connection closes adoMyNum with no check of its state, so a test
    ''' that leaves it closed must open it again first.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CJACCESS2.Close_Connection()
    End Sub

    <Fact>
    Public Sub TheStateIsNewWhenNoneIsStoredAndReplacedWhenStored()
        Dim State As New CJACCESS2.CState
        ' MyNumState is empty on a new database, so From_DB finds EOF and keeps the field
        ' initialisers: Process None and IdToken "".
        State.From_DB()
        Assert.Equal(EProcess.None, State.Process)
        Assert.Equal("", State.IdToken)

        ' To_DB deletes every MyNumState record before inserting, so after these two calls only
        ' the second state is stored.
        Call New CJACCESS2.CState With {.Process = EProcess.Login, .IdToken = "first"}.To_DB()
        Call New CJACCESS2.CState With {.Process = EProcess.AuthMFA, .IdToken = "second", .ExpiresIn = "60"}.To_DB()
        State = New CJACCESS2.CState
        State.From_DB()
        Assert.Equal(EProcess.AuthMFA, State.Process)
        Assert.Equal("second", State.IdToken)
        Assert.Equal("60", State.ExpiresIn)
    End Sub

    <Fact>
    Public Sub TheNewestResponseKeepsEachConstructorsFields()
        ' HttpStatusCode.Unauthorized passes into the String parameter as its number, so "401" is
        ' stored.
        Call New CJACCESS2.CResponse(EErrorFLag.NotExistResponseError, Net.HttpStatusCode.Unauthorized, "", "", "Unauthorized", "A1", "").To_DB()
        Dim Res = CJACCESS2.CResponse.From_DB()
        Assert.Equal(EErrorFLag.NotExistResponseError, Res.ErrorFlag)
        Assert.Equal("401", Res.HTTPStatusCode)
        Assert.Equal("Unauthorized", Res.ErrorMessage)
        Assert.Equal("A1", Res.ArbitraryIdentifier)

        ' The header constructor takes ArbitraryIdentifier from this shared field, not from the
        ' reply, so it must be set before New.
        CReadHokenData.ArbitraryIdentifier = "A2"
        Dim Reply As New CMyNumAPI.CSKG_IF_102 With {
            .MessageHeader = New CMyNumAPI.CResponseMessageHeader With {.SegmentOfResult = "1", .ProcessExecutionTime = "20241105093000"},
            .MessageBody = New CMyNumAPI.CSKG_IF_102.CBody With {.InquiryResultInfo = New CMyNumAPI.CInquiryResultInfo With {.HistoryDataCount = "5"}}}
        ' Built from the header alone, the record has HistoryDataCount ""; the header's ErrorCode
        ' was never set, and GetStr2 reads it back as "".
        Call New CJACCESS2.CResponse(Reply.MessageHeader).To_DB()
        Res = CJACCESS2.CResponse.From_DB()
        Assert.Equal(EErrorFLag.NoError, Res.ErrorFlag)
        Assert.Equal("1", Res.Result)
        Assert.Equal("", CJACCESS2.GetStr2(Res.ErrorCode))
        Assert.Equal("A2", Res.ArbitraryIdentifier)
        Assert.Equal("20241105093000", Res.ProcessExecutionTime)
        Assert.Equal("", Res.HistoryDataCount)

        ' The CSKG_IF_102 constructor adds the body's HistoryDataCount, and this newer record is
        ' the one From_DB now returns.
        Call New CJACCESS2.CResponse(Reply).To_DB()
        Assert.Equal("5", CJACCESS2.CResponse.From_DB().HistoryDataCount)
    End Sub

    ''' <summary>
    ''' A database that cannot be opened ends the call with the error; it does not wait forever.
    ''' </summary>
    <Fact>
    Public Sub OpenFailsOnAMissingDatabase()
        ' Jet cannot open MyNum.mdb in a folder that does not exist; the call runs on a task so
        ' that a hang fails the test after 10000 ms.
        CReadHokenData.Path_KDATA = IO.Path.GetTempPath() + "missing/"
        Dim Open = Task.Run(AddressOf CJACCESS2.Open_Connection)
        Dim Ended = Task.WaitAny({Open}, 10000) = 0
        ' Restored before any assert, so the connection reopened below uses the real database even
        ' when an assert fails.
        CReadHokenData.Path_KDATA = Folder
        ' Opened again for Dispose to close.
        CJACCESS2.Open_Connection()
        Assert.True(Ended, "Open_Connection did not return")
        ' Task.Exception is an AggregateException; the exception Open_Connection threw is its
        ' InnerException.
        Assert.IsType(Of IO.FileNotFoundException)(Open.Exception.InnerException)
    End Sub

    <Fact>
    Public Sub SearchRepliesAreKeyedFrom1AndDeletedTogether()
        ' On the fresh database the two replies get keys 1 and 2 in the order added, so key 2
        ' holds count "4".
        For Each Count In {"3", "4"}
            Dim Text = "{""MessageHeader"":{""SegmentOfResult"":""1""},""MessageBody"":{""InquiryResultInfo"":{""HistoryDataCount"":""" + Count + """}}}"
            CJACCESS2.Add_Res104(Newtonsoft.Json.JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_104)(Text), Text)
        Next
        Assert.Equal("4", CJACCESS2.Read_Res104(2).MessageBody.InquiryResultInfo.HistoryDataCount)

        CJACCESS2.Delete_All_Res104()
        Assert.Null(CJACCESS2.Read_Res104(1))
        Assert.Null(CJACCESS2.Read_Res104(2))
    End Sub
End Class
