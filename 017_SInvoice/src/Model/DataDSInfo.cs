/*
 * Holds identifiers and reference values for one invoice record. The constructor sets every string
 * to empty and both numbers to zero, except searchID.
 */
namespace SInvoice.Model
{
    public class DataDSInfo
    {
        public DataDSInfo()
        {
            id = "";
            batch = "";
            posn = "";
            seriNo = "";
            InvNo = "";
            g_S = 0;
            print = "";
            transactionUuid = "";
            invoiceSeri = "";
            invoiceNumber = "";
            adjustmentType = 0;
        }

        public string id { get; set; }
        public string batch { get; set; }
        /// <summary>
        /// Not set by the constructor, so it stays null until assigned.
        /// </summary>
        public string searchID { get; set; }
        public string posn { get; set; }
        public string seriNo { get; set; }
        public string InvNo { get; set; }
        public long g_S { get; set; }
        public string print { get; set; }
        public string transactionUuid { get; set; }
        public string invoiceSeri { get; set; }
        public string invoiceNumber { get; set; }
        public long adjustmentType { get; set; }
    }
}
