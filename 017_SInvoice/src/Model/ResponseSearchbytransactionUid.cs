/*
 * Response data for a search by transaction id, with the same fields and defaults as
 * ResponsePushTT78.
 */
using System.Collections.Generic;

namespace SInvoice.Model
{
    public class ResponseSearchbytransactionUid
    {
        /// <summary>
        /// Every string starts as an empty string and the list as an empty list, so a caller
        /// reading an unset field gets no null reference unless a setter stores one.
        /// </summary>
        public ResponseSearchbytransactionUid()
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
