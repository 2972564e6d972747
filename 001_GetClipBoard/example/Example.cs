// The README's example of the GetClipBoard library: opens the database file given as the first
// argument through CJACCESS3, prints the connection's state (1: open), and closes it.
using System;
using GetClipBoard;

class Example
{
    static void Main(string[] args)
    {
        CGetClipBoard.JPath.MyNum_Connect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + args[0];
        CJACCESS3.Open_Connection();
        Console.WriteLine("State: " + CJACCESS3.adoMyNumClip.State);
        CJACCESS3.Close_Connection();
    }
}
