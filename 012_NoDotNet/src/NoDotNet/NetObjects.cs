/*
 * Static entry point: forwards Oconv and Iconv to Conversion, and creates or closes NetSession
 * objects.
 */
namespace NoDotNet
{

    //  Main Class to handle all the net objects communications
    public static class NetObjects
    {
        public static string Oconv(string value, string conversioncode)
        {
            return Conversion.Oconv(value, conversioncode);
        }
        public static string Iconv(string value, string conversionCode)
        {
            return Conversion.Iconv(value, conversionCode);
        }
        /// <summary>
        /// Lowercases type and reorders the arguments into NetSession's (host, account, user,
        /// password) order. Logon errors propagate, and an unrecognised type returns an inactive
        /// session.
        /// </summary>
        public static NetSession OpenSession(string hostName, string userId, string password, string account, string type)
        {
             
            NetSession nSession = null;
            nSession = new NetSession(hostName, account, userId, password, type.ToLower());
            
            return nSession;
        }
        /// <summary>
        /// Always uses the netbasic transport, and returns null instead of throwing when logon
        /// fails.
        /// </summary>
        public static NetSession OpenSession(string hostName, string userId, string password, string account)
        {
            NetSession nSession;
            try
            {
                nSession = new NetSession(hostName, account, userId, password,"netbasic");
            }
            catch(System.Exception e)
            {
                return null;
            }
            return nSession;
        }
        public static void CloseSession(NetSession nSession)
        {
            nSession.Close();
        }
    }
}
