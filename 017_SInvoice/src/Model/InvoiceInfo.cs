/*
 * Groups the sections of one invoice: general details, buyer, payments, items, summary, tax
 * breakdowns, metadata and fuel readings. The constructor creates each section and an empty list
 * for each repeated part. Code can therefore add entries or read sections straight after
 * construction without null checks, unless a setter later replaces one with null.
 */
using System.Collections.Generic;

namespace SInvoice.Model
{
    public class InvoiceInfo
    {
        public InvoiceInfo()
        {
            generalInvoiceInfo = new GeneralInvoiceInfo();
            buyerInfo = new BuyerInfo();
            payments = new List<PaymentMethodName>();
            itemInfo = new List<ItemInfo>();
            summarizeInfo = new SummarizeInfo();
            taxBreakdowns = new List<TaxBreakdowns>();
            metadata = new List<Metadata>();
            fuelReading = new List<FuelReading>();
        }

        public GeneralInvoiceInfo generalInvoiceInfo { get; set; }
        public BuyerInfo buyerInfo { get; set; }
        public List<PaymentMethodName> payments { get; set; }
        public List<ItemInfo> itemInfo { get; set; }
        public SummarizeInfo summarizeInfo { get; set; }
        public List<TaxBreakdowns> taxBreakdowns { get; set; }
        public List<Metadata> metadata { get; set; }
        public List<FuelReading> fuelReading { get; set; }
    }
}
