Imports System.IO
Imports Xunit
Imports ReadHokenData

' Every test uses the data folder that Path_KDATA names by default, so none may run beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs ReadHokenData.exe as the clinic's system does, against the web API stand-in on port 8089,
''' in the default data folder C:\Albebex\KDATA\ below the working folder, and reads what it stored.
''' </summary>
Public Module Helpers
    Public Const Folder As String = "C:/Albebex/KDATA/"
    Public Const Proxy As String = "http://127.0.0.1:8089"

    ''' <summary>
    ''' Makes a new database from the schema in the default data folder.
    ''' </summary>
    Public Sub NewDatabase()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy(Proxy)
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
        Process.Start("sqlite3", Folder + "MyNum.mdb "".read MyNum.sql""").WaitForExit()
    End Sub

    ''' <summary>
    ''' Runs one command with the default data folder and Identifier as its arguments 2 and 3, and
    ''' returns the response record it left.
    ''' </summary>
    Public Function Run(Command As String, Identifier As String, ParamArray Args() As String) As CJACCESS2.CResponse
        Return RunThrough(Proxy, Command, Identifier, Args)
    End Function

    Public Function RunThrough(Proxy As String, Command As String, Identifier As String, ParamArray Args() As String) As CJACCESS2.CResponse
        Dim Start As New ProcessStartInfo("mono", "ReadHokenData.exe " + Command + " " + Folder + " " + Identifier + " " + String.Join(" ", Args))
        Start.UseShellExecute = False
        Start.EnvironmentVariables("http_proxy") = Proxy
        Using P As Process = Process.Start(Start)
            Assert.True(P.WaitForExit(60000), "ReadHokenData.exe did not end")
        End Using
        Assert.Equal(Identifier, File.ReadAllText(Folder + "ReadHokenDataRes.txt").Trim())
        Return Latest()
    End Function

    Public Function Latest() As CJACCESS2.CResponse
        CJACCESS2.Open_Connection()
        Latest = CJACCESS2.CResponse.From_DB()
        CJACCESS2.Close_Connection()
    End Function

    Public Function StoredState() As CJACCESS2.CState
        StoredState = New CJACCESS2.CState
        CJACCESS2.Open_Connection()
        StoredState.From_DB()
        CJACCESS2.Close_Connection()
    End Function

    Public Function Res104(Key As Integer) As CMyNumAPI.CSKG_IF_104
        CJACCESS2.Open_Connection()
        Res104 = CJACCESS2.Read_Res104(Key)
        CJACCESS2.Close_Connection()
    End Function

    ''' <summary>
    ''' execLogin and authMFA as user01 of institution 9884800013 in the stand-in's data.
    ''' </summary>
    Public Sub LogIn()
        NewDatabase()
        Run("execLogin", "L1", "9884800013", "user01", "pass01")
        Run("authMFA", "L2", "9884800013", "user01", "123456")
    End Sub
End Module
