/*
 * Calls a cataloged server subroutine with a fixed number of string arguments. Call sends the
 * name, the count and the arguments joined by char 2; status "0" replaces the arguments with the
 * returned values. Status "3" means the routine is waiting for terminal input. The caller then
 * passes the input with SendInput and calls WaitReply, which reads the next framed reply without
 * sending a request.
 */
using System;
using System.Text;
namespace NoDotNet
{

	public class NetSubroutine
    {
        MessageController msg;
        string[] arguments;

        int noOfArgs = 0;

        string routineName = "";
        public bool WaitingForInput = false;
        public int ArgumentsNumber
        {
            get { return noOfArgs; }
        }
        public string RoutinName
        {
            get { return routineName; }
        }

        public NetSubroutine(string subroutineName, int noArgs, MessageController nMsg)
        {
            this.routineName = subroutineName;
            this.noOfArgs = noArgs;
            this.msg = nMsg;
            this.arguments = new string[noArgs];
        }
        public void SendInput(string value)
        {
            
            // The input goes as raw bytes ending in a carriage return, with no length prefix; send
            // errors are ignored.
            value += "\r";
            byte[] data = Encoding.GetEncoding("iso-8859-1").GetBytes(value);
            try { msg.session.Client.Send(data); }catch(Exception ex) { }

        }
        /// <summary>
        /// argumentNo is zero-based and must lie within the current argument array, which the
        /// constructor sizes until a reply replaces it.
        /// </summary>
        public void SetArg(int argumentNo, string value)
        {
            this.arguments[argumentNo] = value;
        }
        public void SetArg(int argumentNo, NetDynArray value)
        {
            this.arguments[argumentNo] = value.ToString();
        }
        public string GetArg(int argumentNo)
        {
           
            return this.arguments[argumentNo];
            
        }
        public NetDynArray GetArgDynArr(int argumentNo)
        {
            NetDynArray ndArray = new NetDynArray(this.arguments[argumentNo]);
            return ndArray;
        }
        public void ResetArgs()
        {
            for(int i = 0; i< ArgumentsNumber; i++)
            {
                arguments[i] = "";
            }
        }
        public void WaitReply()
        {
            WaitingForInput = false;
            string[] result = this.msg.ContinueMessage();
            // Statuses other than 0 to 3 leave arguments and WaitingForInput unchanged.
            switch(result[0])
            {

                case "0":
                    this.arguments = result[1].Split((char)2);
                    break;
                case "1":
                    throw new NetSubroutinException("Subroutine not cataloged");
                    
                case "2":
                    throw new NetSubroutinException("Invalid no of arguments passed");
                    
                case "3":
                    this.WaitingForInput = true;
                    break;

            }
        }
        public void Call()
        {
            string[] message = new string[3];
            message[0] = this.RoutinName;
            message[1] = this.ArgumentsNumber.ToString();
            message[2] = String.Join(((char)2 + ""), arguments);
            string[] result = this.msg.SendMessage(NetSession.MessageType.CallSubroutine, message);
            switch (result[0])
            {
                case "0":
                    // The array's size now follows the reply: for example, "a" + char 2 + "b"
                    // gives two entries, whatever noArgs was.
                    this.arguments = result[1].Split((char)2);
                    break;
                case "1":
                    // arguments still holds what the caller passed here, and its second entry is
                    // added to the exception message.
                    if (arguments.Length > 1)
                    {
                        throw new NetSubroutinException("Subroutine not cataloged" + " - " + arguments[1]);
                    }
                    else throw new NetSubroutinException("Subroutine not cataloged");
                    
                case "2":
                    throw new NetSubroutinException("Invalid no of arguments passed");
                    
                case "3":
                    WaitingForInput = true;
                    break;

            }
        }
    }
}
