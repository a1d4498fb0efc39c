/*
 * Drives one numbered select list on the server through the session's MessageController, and every
 * request carries selectListNo. Select fills the list from a file, and FormList and GetList fill
 * it from ids or a saved list name. Next and ReadList take ids back out.
 */
using System;
namespace NoDotNet
{
	public class NetSelectList
	{
        MessageController msg;
        bool lastRecordRead = true;
        int selectListNo = 0;
        /// <summary>
        /// Each get asks the server with CheckLastRecordRead, where "0" means ids remain. The
        /// result is never taken from the lastRecordRead field, which the setter and Next only
        /// store.
        /// </summary>
        public bool LastRecordRead
        {
            get
            {
                string[] message = new string[1];
                message[0] = this.selectListNo.ToString();
                string[] result = this.msg.SendMessage(NetSession.MessageType.CheckLastRecordRead, message);
                if (result[0] == "0")
                {
                    lastRecordRead = false;
                    return false;
                }
                return true;
            }
            set
            {
                lastRecordRead = value;
            }
        }
        public NetSelectList(int selectNo, MessageController nMsg)
        {
            this.msg = nMsg;
            selectListNo = selectNo;
        }
        /// <summary>
        /// The check costs one round trip; when the server reports that nothing is left, no
        /// ClearList request is sent.
        /// </summary>
        public void ClearList()
        {
            if (this.LastRecordRead)
            {
                return;
            }
            string[] message = new string[1];
            message[0] = this.selectListNo.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.ClearList, message);
            this.LastRecordRead = true;
        }
        public void FormList(string idList)
        {
            string[] message = new string[2];
            message[0] = this.selectListNo.ToString();
            message[1] = idList;
            string[] result = this.msg.SendMessage(NetSession.MessageType.FormList, message);
            
        }
        public void FormList(string[] idList)
        {
            string[] message = new string[2];
            message[0] = this.selectListNo.ToString();
            // Ids are joined with char 254; for example, {"A","B"} becomes "A" + char 254 + "B".
            message[1] = String.Join((char)254  + "", idList);
            string[] result = this.msg.SendMessage(NetSession.MessageType.FormList, message);
            
        }
        public void GetList(string listName)
        {
            string[] message = new string[2];
            message[0] = this.selectListNo.ToString();
            message[1] = listName;
            string[] result = this.msg.SendMessage(NetSession.MessageType.GetList, message);

        }
        /// <summary>
        /// Returns result[1] of the ReadList reply as a dynamic array, so the reply must have a
        /// second field.
        /// </summary>
        public NetDynArray ReadList()
        {
            string[] message = new string[1];
            message[0] = this.selectListNo.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.ReadList, message);
            NetDynArray nDyn = new NetDynArray(result[1]);
            LastRecordRead = true;
            return nDyn;
        }
        /// <summary>
        /// Returns result[1] as the next id. Status "1" marks the end, but that is recorded only in
        /// the local field.
        /// </summary>
        public string Next()
        {
            string[] message = new string[1];
            message[0] = this.selectListNo.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.SelectNext, message);
            if (result[0] == "1")
            {
                lastRecordRead = true;
            }

            return result[1];
        }
        /// <summary>
        /// Unlike the other requests, the file name comes first and the list number second.
        /// </summary>
        public void Select(NetFile file)
        {
            string[] message = new string[2];
            message[0] = file.FileName;
            message[1] = this.selectListNo.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.Select, message);
        }
        public void Select(NetDictionary file)
        {
            string[] message = new string[2];
            message[0] = file.FileName;
            message[1] = this.selectListNo.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.Select, message);
        }
    }
    
}
