/*
 * Data class for a push response: a transaction id, error code, description, file name, file
 * content held as a string, and a list of Result entries.
 */
using System.Collections.Generic;

namespace SInvoice.Model
{
    public class ResponsePushTT78
    {
        /// <summary>
        /// Strings start empty and the list starts empty, so values not set stay non-null.
        /// </summary>
        public ResponsePushTT78()
        {
            transactionUuid = "";
            errorCode = "";
            description = "";
            fileName = "";
            fileToBytes = "";
            result = new List<Result>();
        }
        public string transactionUuid { get; set; }
        public string errorCode { get; set; }
        public string description { get; set; }
        public string fileName { get; set; }
        public string fileToBytes { get; set; }
        public List<Result> result { get; set; }
    }
}
