/*
 * Holds the header values of one create request. Most values, including dates, rates and payment
 * fields, are kept as text exactly as they will be sent.
 */
namespace SInvoice.Model
{
    /// <summary>
    /// The invoice header of the create request (generalInvoiceInfo).
    /// </summary>
    public class GeneralInvoiceInfo
    {
        public string templateCode { get; set; }
        public string invoiceType { get; set; }
        public string transactionUuid { get; set; }
        public string invoiceSeries { get; set; }
        public string invoiceIssuedDate { get; set; }
        public string currencyCode { get; set; }
        public string exchangeRate { get; set; }
        public string invoiceNote { get; set; }
        public string adjustmentType { get; set; }
        public string paymentType { get; set; }
        public string paymentTypeName { get; set; }
        public string userName { get; set; }
        public string validation { get; set; }
        /// <summary>
        /// These two flags default to false unless a caller sets them.
        /// </summary>
        public bool paymentStatus { get; set; }
        public bool cusGetInvoiceRight { get; set; }
    }
}
