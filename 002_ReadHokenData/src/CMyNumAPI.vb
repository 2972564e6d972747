''' <summary>
''' The request and reply messages of the online qualification-confirmation web API. Json.NET
''' writes and reads them under their member names. A request's header, body and the info object
''' in its body exist from New, so callers assign straight into them.
''' </summary>
Public Class CMyNumAPI
    ''' <summary>
    ''' Every request type creates one of these in New; its fields are sent as they stand, and
    ''' Json.NET writes any left Nothing as null.
    ''' </summary>
    Public Class CRequestMessageHeader
        Public MedicalInstitutionCode As String
        Public VendorCode As String
        Public LoginId As String
        Public ArbitraryIdentifier As String
    End Class

    ''' <summary>
    ''' The header of every reply. SegmentOfResult is "1" on success.
    ''' </summary>
    Public Class CResponseMessageHeader
        Public SegmentOfResult As String
        ''' <summary>
        ''' CJACCESS2.CResponse's header constructor copies ErrorCode, SegmentOfResult and
        ''' ProcessExecutionTime into the stored response; errors arrive as codes such as "E0001".
        ''' </summary>
        Public ErrorCode As String
        Public ProcessExecutionTime As String
    End Class

    ''' <summary>
    ''' Shared by the count reply and, through CSKG_IF_102.CBody, the data reply; the count stays
    ''' text from JSON to database.
    ''' </summary>
    Public Class CInquiryResultInfo
        Public HistoryDataCount As String
    End Class

    'ログイン
    Public Class CRequestBody_SKG_IF_001
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public Password As String
        End Class
    End Class

    Public Class CResponseBody_SKG_IF_002
        ''' <summary>
        ''' Reply classes leave header and body Nothing until Json.NET fills them, so a reply
        ''' without a MessageBody member keeps it Nothing.
        ''' </summary>
        Public MessageHeader As CResponseMessageHeader
        Public MessageBody As CBody
        Public Class CBody
            ''' <summary>
            ''' The same member appears in CRequestBody_SKG_IF_003's body beside Passcode, and
            ''' CState keeps a field of this name between processes.
            ''' </summary>
            Public AuthenticationSession As String
        End Class
    End Class

    '資格確認コード
    Public Class CRequestBody_SKG_IF_003
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public Passcode As String
            Public AuthenticationSession As String
        End Class
    End Class

    Public Class CResponseBody_SKG_IF_004
        Public MessageHeader As CResponseMessageHeader
        Public MessageBody As CBody
        Public Class CBody
            Public IdToken As String
            Public AccessToken As String
            Public RefreshToken As String
            ''' <summary>
            ''' ExpiresIn is text; the tests find "3600" stored in CState as it came.
            ''' </summary>
            Public ExpiresIn As String
        End Class
    End Class

    'トークン再発行
    Public Class CRequestBody_SKG_IF_005
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public RefreshToken As String
        End Class
    End Class

    Public Class CResponseBody_SKG_IF_006
        Public MessageHeader As CResponseMessageHeader
        Public MessageBody As CBody
        ''' <summary>
        ''' No RefreshToken here, so a token refresh replaces IdToken while the RefreshToken from
        ''' CResponseBody_SKG_IF_004 stays.
        ''' </summary>
        Public Class CBody
            Public IdToken As String
            Public AccessToken As String
            Public ExpiresIn As String
        End Class
    End Class

    'ログアウト
    Public Class CRequestBody_SKG_IF_007
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public AccessToken As String
        End Class
    End Class

    Public Class CResponseBody_SKG_IF_008
        ''' <summary>
        ''' The logout reply has only a header, so SegmentOfResult alone shows whether it succeeded.
        ''' </summary>
        Public MessageHeader As CResponseMessageHeader
    End Class

    '件数取得
    Public Class CRequestBody_SKG_IF_101
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public InquiryRequestInfo As New CInquiryRequestInfo
        End Class
        Public Class CInquiryRequestInfo
            Public SearchStartDateTime As String
            Public SearchEndDateTime As String
            Public SearchQualificationConfirmationLoginId As String
            ''' <summary>
            ''' A filter set to "" is sent as an empty string rather than null.
            ''' </summary>
            Public ReferenceNumber As String
        End Class
    End Class

    Public Class CSKG_IF_102
        Public MessageHeader As CResponseMessageHeader
        Public MessageBody As CBody
        Public Class CBody
            Public InquiryResultInfo As CInquiryResultInfo
        End Class
    End Class

    'データ取得
    Public Class CRequestBody_SKG_IF_103
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public InquiryRequestInfo As New CInquiryRequestInfo
        End Class
        ''' <summary>
        ''' Inherits the four search fields, so Json.NET writes them in one object with PageIndex
        ''' and PageCount.
        ''' </summary>
        Public Class CInquiryRequestInfo
            Inherits CRequestBody_SKG_IF_101.CInquiryRequestInfo
            Public PageIndex As Integer
            ''' <summary>
            ''' Integers default to 0 when not set; a page index of 0 is refused by the service with
            ''' E0004, as SearchReadsPageNumbersThroughVal shows.
            ''' </summary>
            Public PageCount As Integer
        End Class
    End Class

    Public Class CSKG_IF_104
        Public MessageHeader As CResponseMessageHeader
        ''' <summary>
        ''' Reuses the count reply's body type, so only InquiryResultInfo.HistoryDataCount is read
        ''' from the data reply's body; with its default settings, Json.NET skips JSON members that
        ''' no field names.
        ''' </summary>
        Public MessageBody As CSKG_IF_102.CBody
    End Class

    '整理番号登録
    Public Class CRequestBody_SKG_IF_105
        Public MessageHeader As New CRequestMessageHeader
        Public MessageBody As New CBody
        Public Class CBody
            Public ReferenceNumberRegistrationInfo As New CReferenceNumberRegistrationInfo
        End Class
        Public Class CReferenceNumberRegistrationInfo
            Public ReferenceNumber As String
            Public InsurerNumber As String
            Public InsuredCardSymbol As String
            Public InsuredIdentificationNumber As String
            Public InsuredBranchNumber As String
        End Class
    End Class
End Class
