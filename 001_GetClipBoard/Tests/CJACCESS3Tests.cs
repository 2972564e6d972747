using System.IO;
using ADODB;
using GetClipBoard;
using Xunit;

public class CJACCESS3Tests
{
    [Fact]
    public void OpensAndClosesTheDatabaseThatMyNumConnectNames()
    {
        string file = Path.GetTempFileName();
        CGetClipBoard.JPath.MyNum_Connect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + file;

        CJACCESS3.Open_Connection();
        Assert.Equal((int)ObjectStateEnum.adStateOpen, CJACCESS3.adoMyNumClip.State);
        CJACCESS3.Close_Connection();
        Assert.Equal((int)ObjectStateEnum.adStateClosed, CJACCESS3.adoMyNumClip.State);
    }

    [Fact]
    public void OpenFailsOnAFileThatDoesNotExist()
    {
        CGetClipBoard.JPath.MyNum_Connect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Path.GetTempPath() + "missing.mdb";

        Assert.Throws<FileNotFoundException>(() => CJACCESS3.Open_Connection());
    }
}
