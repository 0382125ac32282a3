/*
 * Invoice-level totals held as decimals: the line-amount sum, amounts without tax, tax, with tax,
 * after discount, and the discount, plus the with-tax total in words and three flags.
 */
namespace SInvoice.Model
{
    public class SummarizeInfo
    {
        //Cộng tiền hàng
        public SummarizeInfo()
        {
            sumOfTotalLineAmountWithoutTax = 0;
            totalAmountWithoutTax = 0;
            totalTaxAmount = 0;
            totalAmountWithTax = 0;
            totalAmountAfterDiscount = 0;
            totalAmountWithTaxInWords = "";
            discountAmount = 0;
            // The three flags start false, while the flags in TaxBreakdowns start true; this class
            // computes neither flags nor totals, so any consistency between them is left to
            // whoever sets them.
            isTotalTaxAmountPos = false;
            isTotalAmtWithoutTaxPos = false;
            isTotalAmountPos = false;
        }
        public decimal sumOfTotalLineAmountWithoutTax { get; set; }
        public decimal totalAmountWithoutTax { get; set; }
        public decimal totalTaxAmount { get; set; }
        public decimal totalAmountWithTax { get; set; }
        public decimal totalAmountAfterDiscount { get; set; }
        public string totalAmountWithTaxInWords { get; set; }   
        public decimal discountAmount { get; set; }     
        public bool isTotalTaxAmountPos { get; set; }
        public bool isTotalAmtWithoutTaxPos { get; set; }
        public bool isTotalAmountPos { get; set; }
    }
}
