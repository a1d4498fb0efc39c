/*
 * Produces XML by running a command with " XML" appended through a NetCommand and keeping its
 * Response. The xmap methods have no body, and GetDataSet returns an empty DataSet.
 */
using System.Data;

namespace NoDotNet
{
    public class NetXML
    {
        NetCommand netCommand;
        /// <summary>
        /// Get-only with no initializer, so these stay 0 and null.
        /// </summary>
        public int Errcode { get; }
        public string Errmsg { get; }
        public string XMLString { get; set; }
        public string XSDString { get; set; }

        public void GenerateXML(string cmd)
        {
            GenerateXML(cmd, "");
        }
        public void Dispose()
        {
        }

        /// <summary>
        /// options is not used. This requires the NetCommand constructor; for example, cmd "LIST X"
        /// runs as "LIST X XML".
        /// </summary>
        public void GenerateXML(string cmd,string options)
        {
            
            this.netCommand.Command =cmd+ " XML";
            this.netCommand.Execute();
            
            this.XMLString = this.netCommand.Response;
            
        }
        public void GenerateXMLUsingXmap(string xmapname)
        {
        }
        
        public void UpdataDataUsingXmap(string xmapname)
        {
        }
        public void UpdataDataUsingXmap(string xmapname, string xmlname)
        {

        }
        public DataSet GetDataSet()
        {
            return new DataSet();
        }
        public NetXML(NetCommand command)
        {
            netCommand = command;
        }
        public NetXML()
        {
        }
    }
}
