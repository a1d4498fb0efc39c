using NoDotNet;
using SELREDEX.MVSP;

namespace CaldeVel
{
    /// <summary>
    /// The dynamic-array string functions that CaldeVel's classes call. The array functions are
    /// SELREDEX.MVSP.Functions' and the conversions NoDotNet.Conversion's; this class hands on to them.
    /// </summary>
    public class connFunctions
    {
        private readonly Functions fn = new Functions();

        public connFunctions() { }

        public connFunctions(connDatabase database) { }

        public string extract(string value, int amc) { return fn.Extract(value, amc); }
        public string extract(string value, int amc, int vmc) { return fn.Extract(value, amc, vmc); }
        public string extract(string value, int amc, int vmc, int svc) { return fn.Extract(value, amc, vmc, svc); }

        public string replace(string value, int amc, string data) { return fn.Replace(value, amc, data); }
        public string replace(string value, int amc, int vmc, string data) { return fn.Replace(value, amc, vmc, data); }
        public string replace(string value, int amc, int vmc, int svc, string data) { return fn.Replace(value, amc, vmc, svc, data); }

        public string insert(string value, int amc, string data) { return fn.Insert(value, amc, data); }
        public string insert(string value, int amc, int vmc, string data) { return fn.Insert(value, amc, vmc, data); }
        public string insert(string value, int amc, int vmc, int svc, string data) { return fn.Insert(value, amc, vmc, svc, data); }

        public string delete(string value, int amc) { return fn.Delete(value, amc); }
        public string delete(string value, int amc, int vmc) { return fn.Delete(value, amc, vmc); }
        public string delete(string value, int amc, int vmc, int svc) { return fn.Delete(value, amc, vmc, svc); }

        public string field(string value, string delimiter, int position) { return fn.Field(value, delimiter, position); }
        public string swap(string value, string oldText, string newText) { return fn.Swap(value, oldText, newText); }

        /// <summary>Counts the delimited pieces; an empty string has none.</summary>
        public int dcount(string value, string delimiter) { return fn.Dcount(value, delimiter[0]); }

        public string oconv(string value, string code) { return Conversion.Oconv(value, code); }
        public string iconv(string value, string code) { return Conversion.Iconv(value, code); }

        /// <summary>The digits of a text, with a minus sign where it has one: "R12" gives "12".</summary>
        public string toNumeric(string value)
        {
            var digits = new System.Text.StringBuilder();
            foreach (char c in value)
                if (char.IsDigit(c) || (c == '-' && digits.Length == 0)) digits.Append(c);
            return digits.ToString();
        }

        /// <summary>The integer that the digits of a text make: "097" gives 97, "MD2" gives 2, none gives 0.</summary>
        public int toInteger(string value)
        {
            int number;
            return int.TryParse(toNumeric(value), out number) ? number : 0;
        }

        /// <summary>The order heading a server message, up to and with its closing "¡¡".</summary>
        public string saca_orden(string buffer)
        {
            return buffer.Substring(0, buffer.IndexOf(connInternalConstants.MSG_METADATA_END) + 2);
        }

        /// <summary>What follows the order heading a server message.</summary>
        public string saca_resultado(string buffer)
        {
            return buffer.Substring(buffer.IndexOf(connInternalConstants.MSG_METADATA_END) + 2);
        }
    }
}
