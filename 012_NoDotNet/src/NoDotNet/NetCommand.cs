/*
 * Sends a command through a MessageController and pages the reply. Execute sends the Id and
 * Command as an ExecuteCommand message; Reply sends a line of input, ended by a carriage return,
 * over the session's client and reads the next response. Both unpack the response the same way:
 * element 1 into CommandAtSelected, 2 into SystemReturnCode, 3 as the reply text and 0 as the
 * final status. When CommandBlockSize is above zero the text is cut into blocks of that size: the
 * first goes to Response, the rest waits in completeResponse, and each NextBlock call moves the
 * next block into Response.
 */
using System;

namespace NoDotNet
{
    public class NetCommand
    {
        private MessageController msg;
        /// <summary>
        /// Unread rest of a reply that is split into blocks; it is only assigned when a reply is
        /// longer than CommandBlockSize, so NextBlock with a block size needs an earlier Execute or
        /// Reply.
        /// </summary>
        private string completeResponse;

        public string Command { get; set; }
        public int CommandAtSelected { get; set; }
        public int CommandBlockSize { get; set; }
        public int CommandStatus { get; set; }
        public string Response { get; set; }
        public int SystemReturnCode { get; set; }
        public Guid Id { get; set; }
        private string ResponseData = "";

        public NetCommand(MessageController nMsg)
        {
            Command = "";
            CommandAtSelected = 0;
            Response = "";
            CommandBlockSize = 0;
            CommandStatus = 0;
            SystemReturnCode = 0;
            Id = new System.Guid();
            msg = nMsg;
        }

        public void NextBlock()
        {
            // With block size 0 the whole reply is already in Response, so there is nothing to
            // page.
            if (CommandBlockSize == 0)
            {
            }
            else
            {
                // Example: a 25-character reply with block size 10 shows 10 characters after
                // Execute, then 10 more with InProgress, then the last 5 with CommandComplete.
                // This final status is CommandComplete, not the server's code from resp[0].
                if (completeResponse.Length > CommandBlockSize)
                {
                    Response = completeResponse.Substring(0, CommandBlockSize);
                    completeResponse = completeResponse.Substring(CommandBlockSize);
                    CommandStatus = (int)NetSession.ClientCommandStatus.CommandInProgress;
                }
                else
                {
                    CommandStatus = (int)NetSession.ClientCommandStatus.CommandComplete;
                    Response = completeResponse;
                }
            }
        }

        public void Cancel() { }

        public void Reply(string value)
        {
            
            // The carriage return ends the input line, and ISO-8859-1 turns each character up to
            // 255 into one byte.
            value = value + '\r';
            Byte[] encDat = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(value);
            try
            {
                // An exception from Send is ignored, and the response is still awaited.
                msg.session.Client.Send(encDat);
            }
            catch (Exception)
            {
            }
            String[] resp = msg.GetResponse();
            // The "0" prefix turns an empty field into 0.
            this.CommandAtSelected = Convert.ToInt32("0" + resp[1]);
            this.SystemReturnCode = Convert.ToInt32("0" + resp[2]);
            if (CommandBlockSize == 0)
            {
                Response = resp[3];
                CommandStatus = (int)NetSession.ClientCommandStatus.CommandComplete;
            }
            else
            {
                if (resp[3].Length > CommandBlockSize)
                {
                    completeResponse = resp[3].Substring(CommandBlockSize);
                    Response = resp[3].Substring(0, CommandBlockSize);
                    CommandStatus = (int)NetSession.ClientCommandStatus.CommandInProgress;
                }
                else
                {
                    CommandStatus = (int)NetSession.ClientCommandStatus.CommandComplete;
                    Response = resp[3];
                }
            }
            // The server's status in resp[0] counts unless more blocks of the reply are still to come.
            if (CommandStatus != (int)NetSession.ClientCommandStatus.CommandInProgress)
                CommandStatus = Convert.ToInt32(resp[0]);
        }

        public void Execute()
        {
            // An empty command sends nothing and leaves every property as it was.
            if (Command == "")
            {
            }
            else
            {
                String[] inData = new String[2];
                // The message carries the command's Id first, then its text.
                inData[0] = Id.ToString();
                inData[1] = Command;
                String[] resp = msg.SendMessage(NetSession.MessageType.ExecuteCommand, inData);
                this.CommandAtSelected = Convert.ToInt32("0" + resp[1]);
                this.SystemReturnCode = Convert.ToInt32("0" + resp[2]);
                if (CommandBlockSize == 0)
                {
                    Response = resp[3];
                    CommandStatus = (int)NetSession.ClientCommandStatus.CommandComplete;
                }
                else
                {
                    if (resp[3].Length > CommandBlockSize)
                    {
                        completeResponse = resp[3].Substring(CommandBlockSize);
                        Response = resp[3].Substring(0, CommandBlockSize);
                        CommandStatus = (int)NetSession.ClientCommandStatus.CommandInProgress;
                    }
                    else
                    {
                        CommandStatus = (int)NetSession.ClientCommandStatus.CommandComplete;
                        Response = resp[3];
                    }
                }
                if (CommandStatus != (int)NetSession.ClientCommandStatus.CommandInProgress)
                    CommandStatus = Convert.ToInt32(resp[0]);
            }
        }
    }
}
