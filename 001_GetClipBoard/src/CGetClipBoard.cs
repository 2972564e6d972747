using System;
namespace GetClipBoard
{
    public class CGetClipBoard
    {
        public static class JPath
        {
            /// <summary>
            /// The connection string that CJACCESS3.Open_Connection opens, set by the library's caller.
            /// </summary>
            public static String MyNum_Connect;
        }
    }
}
