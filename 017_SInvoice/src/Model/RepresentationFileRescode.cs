/*
 * Groups the supplier tax code, invoice number, issue date text, file type and reservation code,
 * each starting as an empty string rather than null.
 */
namespace SInvoice.Model
{
    internal class RepresentationFileRescode
    {
        public RepresentationFileRescode()
        {
            supplierTaxCode = "";
            invoiceNo = "";
            strIssueDate = "";
            fileType = "";
            reservationCode = "";
        }
        public string supplierTaxCode { get; set; }
        public string invoiceNo { get; set; }
        public string strIssueDate { get; set; }
        public string fileType { get; set; }
        public string reservationCode { get; set; }
    }
}
