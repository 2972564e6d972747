Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ReadHokenData

''' <summary>
''' The test screen, made as its start makes it and shown, with its buttons clicked.
''' </summary>
Public Class FormTests
    Private Shared Sub Click(Form As frmCHttpTest, Name As String)
        CType(Form.Controls(Name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub GetCountFillsThePageCountAndSaveDataStoresTheReply()
        LogIn()
        Using Form As New frmCHttpTest
            Form.Show()
            Click(Form, "cmdGetCount")
            Assert.Equal(3D, CType(Form.Controls("numPageCount"), NumericUpDown).Value)

            Click(Form, "cmdGetData")
            Click(Form, "cmdSaveData")
        End Using
        ' GetData stored the reply as 1, SaveData as 2.
        Assert.Equal("3", Res104(2).MessageBody.InquiryResultInfo.HistoryDataCount)
    End Sub

    ''' <summary>
    ''' HTTPS Request shows the page; when no host answers, the text shown before stays.
    ''' </summary>
    <Fact>
    Public Sub HttpsRequestShowsThePageAndKeepsItWhenNoHostAnswers()
        ' HttpClient takes its proxy from http_proxy, as the screen's start sets it.
        Using Form As New frmCHttpTest
            Form.Show()
            Environment.SetEnvironmentVariable("http_proxy", Proxy)
            Click(Form, "cmdRead")
            Dim Page = Form.Controls("txtRes").Text
            Assert.Contains("Vendor page", Page)

            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:9")
            Click(Form, "cmdRead")
            Environment.SetEnvironmentVariable("http_proxy", Nothing)
            Assert.Equal(Page, Form.Controls("txtRes").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ToDBStoresTheReplyInTheFile()
        NewDatabase()
        Directory.CreateDirectory("C:/DDD")
        File.WriteAllText("C:/DDD/MyNoResTest.txt", "{""MessageHeader"":{""SegmentOfResult"":""1""},""MessageBody"":{""InquiryResultInfo"":{""HistoryDataCount"":""7""}}}")
        Using Form As New frmCHttpTest
            Form.Show()
            Click(Form, "cmdToDB")
        End Using

        Assert.Equal("7", Res104(1).MessageBody.InquiryResultInfo.HistoryDataCount)
    End Sub

    ''' <summary>
    ''' Once PassCode has run on the screen, the form's own requests send its IdToken; when the
    ''' service refuses, the messages go to lstError and the reply is "".
    ''' </summary>
    <Fact>
    Public Sub TheFormsOwnRequestsSendThePassCodeRepliesIdToken()
        NewDatabase()
        Run("execLogin", "F1", "9884800013", "user01", "pass01")
        Using Form As New frmCHttpTest
            Form.Show()
            CType(Form.Controls("txtPassCode"), TextBox).Text = "123456"
            Click(Form, "cmdPassCode")
            Dim Request As New CMyNumAPI.CRequestBody_SKG_IF_101
            Request.MessageBody.InquiryRequestInfo.SearchStartDateTime = "202411010000"
            Request.MessageBody.InquiryRequestInfo.SearchEndDateTime = "202412271500"
            Request.MessageBody.InquiryRequestInfo.SearchQualificationConfirmationLoginId = ""
            Request.MessageBody.InquiryRequestInfo.ReferenceNumber = ""
            Assert.Contains("""HistoryDataCount"":""3""", Form.GetCount(Request))

            Assert.Contains("""SegmentOfResult"":""1""", Form.LogOut(New CMyNumAPI.CRequestBody_SKG_IF_007))
            Assert.Equal("", Form.GetCount(Request))
            Assert.NotEmpty(CType(Form.Controls("lstError"), ListBox).Items)
        End Using
    End Sub
End Class
