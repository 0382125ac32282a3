/*
 * Extends Response with an error code, a description and two invoice lists. The constructor sets
 * both strings and both lists empty, not null.
 */
using System.Collections.Generic;

namespace SInvoice.Model
{
    public class ResponseGetListData : Response
    {
        public ResponseGetListData()
        {
            errorCode = "";
            description = "";
            lstInvoiceBO = new List<LstInvoiceBO>();
            invoices = new List<LstInvoiceBO>();
        }

        public string errorCode { get; set; }
        public string description { get; set; }
        public List<LstInvoiceBO> lstInvoiceBO { get; set; }
        public List<LstInvoiceBO> invoices { get; set; }
    }
}
