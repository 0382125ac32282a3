namespace SInvoice.Model
{
    /// <summary>
    /// Query range for listing invoices. All fields start as null.
    /// </summary>
    public class GetListInvoiceDataControIInfo
    {
        public string supplierTaxCode { get; set; }
        public string fromDate { get; set; }
        public string toDate { get; set; }
    }
}
