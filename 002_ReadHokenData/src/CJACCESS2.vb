Imports Newtonsoft.Json

''' <summary>
''' ReadHokenData's database access, the sibling of GetClipBoard's CJACCESS3: one shared connection
''' to the database file MyNum.mdb in CReadHokenData.Path_KDATA (tables in MyNum.sql).
''' </summary>
Public Class CJACCESS2
    Public Shared adoMyNum As ADODB.Connection

    '************************************************
    '接続処理
    '************************************************
    Public Shared Sub Open_Connection()
        adoMyNum = New ADODB.Connection
        adoMyNum.Mode = ADODB.ConnectModeEnum.adModeReadWrite
        adoMyNum.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + CReadHokenData.Path_KDATA + "MyNum.mdb", "", "")
        ' Open is synchronous and throws when the database cannot be opened, so the state is open
        ' here and the loop ends at once.
        Do
        Loop While adoMyNum.State <> ADODB.ObjectStateEnum.adStateOpen
    End Sub

    '************************************************
    '切断
    '************************************************
    Public Shared Sub Close_Connection()
        adoMyNum.Close()
    End Sub

    ''' <summary>
    ''' Runs one statement on the open connection, with Values as its parameters in the order of
    ''' the ? marks.
    ''' </summary>
    Private Shared Function Execute(Sql As String, ParamArray Values() As Object) As ADODB.Recordset
        Dim Cmd As New ADODB.Command
        Cmd.ActiveConnection = adoMyNum
        Cmd.CommandText = Sql
        For Each Value As Object In Values
            If TypeOf Value Is Integer Then
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, Value))
            Else
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(Value) + 1, Value))
            End If
        Next
        Return Cmd.Execute()
    End Function

    ''' <summary>
    ''' A database value as text; "" for Null.
    ''' </summary>
    Public Shared Function GetStr2(Value As Object) As String
        If IsDBNull(Value) Then
            Return ""
        End If
        Return CStr(Value)
    End Function

    ''' <summary>
    ''' The session state, stored as one record so that each command can run as its own process.
    ''' </summary>
    Public Class CState
        Public Enum EProcess
            None
            Login
            AuthMFA
            GetData
        End Enum

        Public Process As EProcess = EProcess.None
        Public ProcessExecutionTime As String = ""
        Public AuthenticationSession As String = ""
        Public IdToken As String = ""
        Public AccessToken As String = ""
        Public RefreshToken As String = ""
        Public ExpiresIn As String = ""

        ''' <summary>
        ''' Loads the stored state. With none stored, the values stay those of a new CState.
        ''' </summary>
        Public Sub From_DB()
            Dim Rs As ADODB.Recordset = Execute("SELECT Process, ProcessExecutionTime, AuthenticationSession, IdToken, AccessToken, RefreshToken, ExpiresIn FROM MyNumState")
            If Not Rs.EOF Then
                Process = Rs.Fields("Process").Value
                ProcessExecutionTime = GetStr2(Rs.Fields("ProcessExecutionTime").Value)
                AuthenticationSession = GetStr2(Rs.Fields("AuthenticationSession").Value)
                IdToken = GetStr2(Rs.Fields("IdToken").Value)
                AccessToken = GetStr2(Rs.Fields("AccessToken").Value)
                RefreshToken = GetStr2(Rs.Fields("RefreshToken").Value)
                ExpiresIn = GetStr2(Rs.Fields("ExpiresIn").Value)
            End If
            Rs.Close()
        End Sub

        ''' <summary>
        ''' Stores this state in place of the one before.
        ''' </summary>
        Public Sub To_DB()
            Execute("DELETE FROM MyNumState")
            Execute("INSERT INTO MyNumState (Process, ProcessExecutionTime, AuthenticationSession, IdToken, AccessToken, RefreshToken, ExpiresIn) VALUES (?, ?, ?, ?, ?, ?, ?)",
                    CInt(Process), ProcessExecutionTime, AuthenticationSession, IdToken, AccessToken, RefreshToken, ExpiresIn)
        End Sub
    End Class

    ''' <summary>
    ''' The outcome of one command, which the calling system reads after each run.
    ''' </summary>
    Public Class CResponse
        Public Enum EErrorFLag
            NoError
            NotExistResponseError
            ExistResponseError
            ProcessError
        End Enum

        Public ErrorFlag As EErrorFLag
        Public HTTPStatusCode As String = ""
        Public Result As String = ""
        Public ErrorCode As Object = ""
        Public ErrorMessage As Object = ""
        Public HistoryDataCount As String = ""
        Public ArbitraryIdentifier As Object = ""
        Public ProcessExecutionTime As String = ""

        Private Sub New()
        End Sub

        ''' <summary>
        ''' HTTPStatusCode arrives as "", an Integer or an HttpStatusCode, and is kept as the number.
        ''' </summary>
        Public Sub New(ErrorFlag As EErrorFLag, HTTPStatusCode As String, Result As String, ErrorCode As Object, ErrorMessage As Object, ArbitraryIdentifier As Object, ProcessExecutionTime As String)
            Me.ErrorFlag = ErrorFlag
            Me.HTTPStatusCode = HTTPStatusCode
            Me.Result = Result
            Me.ErrorCode = ErrorCode
            Me.ErrorMessage = ErrorMessage
            Me.ArbitraryIdentifier = ArbitraryIdentifier
            Me.ProcessExecutionTime = ProcessExecutionTime
        End Sub

        ''' <summary>
        ''' A successful reply, tagged with the current CReadHokenData.ArbitraryIdentifier.
        ''' </summary>
        Public Sub New(MessageHeader As CMyNumAPI.CResponseMessageHeader)
            Me.New(EErrorFLag.NoError, "", MessageHeader.SegmentOfResult, MessageHeader.ErrorCode, "", CReadHokenData.ArbitraryIdentifier, MessageHeader.ProcessExecutionTime)
        End Sub

        Public Sub New(Res As CMyNumAPI.CSKG_IF_102)
            Me.New(Res.MessageHeader)
            HistoryDataCount = Res.MessageBody.InquiryResultInfo.HistoryDataCount
        End Sub

        Public Sub To_DB()
            Execute("INSERT INTO MyNumResponse (ErrorFlag, HTTPStatusCode, Result, ErrorCode, ErrorMessage, HistoryDataCount, ArbitraryIdentifier, ProcessExecutionTime) VALUES (?, ?, ?, ?, ?, ?, ?, ?)",
                    CInt(ErrorFlag), HTTPStatusCode, Result, ErrorCode, ErrorMessage, HistoryDataCount, ArbitraryIdentifier, ProcessExecutionTime)
        End Sub

        ''' <summary>
        ''' The newest record, or Nothing when none is stored.
        ''' </summary>
        Public Shared Function From_DB() As CResponse
            Dim Rs As ADODB.Recordset = Execute("SELECT * FROM MyNumResponse ORDER BY ResponseNo DESC")
            If Rs.EOF Then
                Return Nothing
            End If
            Dim Res As New CResponse
            Res.ErrorFlag = Rs.Fields("ErrorFlag").Value
            Res.HTTPStatusCode = GetStr2(Rs.Fields("HTTPStatusCode").Value)
            Res.Result = GetStr2(Rs.Fields("Result").Value)
            Res.ErrorCode = Rs.Fields("ErrorCode").Value
            Res.ErrorMessage = Rs.Fields("ErrorMessage").Value
            Res.HistoryDataCount = GetStr2(Rs.Fields("HistoryDataCount").Value)
            Res.ArbitraryIdentifier = Rs.Fields("ArbitraryIdentifier").Value
            Res.ProcessExecutionTime = GetStr2(Rs.Fields("ProcessExecutionTime").Value)
            Rs.Close()
            Return Res
        End Function
    End Class

    ''' <summary>
    ''' Stores one search reply, its JSON text beside its time and count, under the next key from 1.
    ''' </summary>
    Public Shared Sub Add_Res104(Res As CMyNumAPI.CSKG_IF_104, ResString As String)
        Execute("INSERT INTO MyNumRes104 (ProcessExecutionTime, HistoryDataCount, ResText) VALUES (?, ?, ?)",
                Res.MessageHeader.ProcessExecutionTime, Res.MessageBody.InquiryResultInfo.HistoryDataCount, ResString)
    End Sub

    ''' <summary>
    ''' The search reply stored under Key, or Nothing.
    ''' </summary>
    Public Shared Function Read_Res104(Key As Integer) As CMyNumAPI.CSKG_IF_104
        Dim Rs As ADODB.Recordset = Execute("SELECT ResText FROM MyNumRes104 WHERE ResNo = ?", Key)
        If Rs.EOF Then
            Return Nothing
        End If
        Read_Res104 = JsonConvert.DeserializeObject(Of CMyNumAPI.CSKG_IF_104)(GetStr2(Rs.Fields("ResText").Value))
        Rs.Close()
    End Function

    Public Shared Sub Delete_All_Res104()
        Execute("DELETE FROM MyNumRes104")
    End Sub
End Class
