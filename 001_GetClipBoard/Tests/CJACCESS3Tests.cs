/*
 * Both tests drive CJACCESS3 only through the static CGetClipBoard.JPath.MyNum_Connect string,
 * which Open_Connection reads, and check CJACCESS3.adoMyNumClip's State against ADO's state
 * values.
 */
using System.IO;
using System.Threading.Tasks;
using ADODB;
using GetClipBoard;
using Xunit;

public class CJACCESS3Tests
{
    [Fact]
    public void OpensAndClosesTheDatabaseThatMyNumConnectNames()
    {
        // GetTempFileName creates the empty file, so the Data Source names a file that exists.
        string file = Path.GetTempFileName();
        CGetClipBoard.JPath.MyNum_Connect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + file;

        CJACCESS3.Open_Connection();
        Assert.Equal((int)ObjectStateEnum.adStateOpen, CJACCESS3.adoMyNumClip.State);
        CJACCESS3.Close_Connection();
        Assert.Equal((int)ObjectStateEnum.adStateClosed, CJACCESS3.adoMyNumClip.State);
    }

    /// <summary>
    /// A connection that cannot be made ends the call with the error; it does not wait forever.
    /// </summary>
    [Fact]
    public void OpenFailsOnAFileThatDoesNotExist()
    {
        CGetClipBoard.JPath.MyNum_Connect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Path.GetTempPath() + "missing.mdb";

        Task open = Task.Run(() => CJACCESS3.Open_Connection());
        // WaitAny gives 0 once the task has finished, and -1 if 10000 ms pass first.
        Assert.True(Task.WaitAny(new[] { open }, 10000) == 0, "Open_Connection did not return");
        // A faulted task's Exception is an AggregateException, and the error that was thrown is
        // its InnerException.
        Assert.IsType<FileNotFoundException>(open.Exception.InnerException);
    }
}
