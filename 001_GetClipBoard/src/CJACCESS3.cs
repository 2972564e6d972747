using System;
using ADODB;
namespace GetClipBoard
{
    public class CJACCESS3
    {
        /// <summary>
        /// Null until Open_Connection runs; each call replaces it.
        /// </summary>
        public static Connection adoMyNumClip;

        //************************************************
        //接続処理
        //************************************************
        public static void Open_Connection()
        {
            adoMyNumClip = new Connection();
            adoMyNumClip.Mode = ConnectModeEnum.adModeReadWrite;
            adoMyNumClip.ConnectionTimeout = 16;  //タイムアウト値セット
            adoMyNumClip.Open(CGetClipBoard.JPath.MyNum_Connect, "", "");
            // Open is synchronous and throws when the connection cannot be made, so the state is
            // open here and the loop ends at once.
            do
            {
            }
            while (!(adoMyNumClip.State == (int)ObjectStateEnum.adStateOpen));
        }

        //************************************************
        //切断

        //************************************************
        public static void Close_Connection()
        {
            // Open_Connection must run first.
            adoMyNumClip.Close();
        }
    }
}
