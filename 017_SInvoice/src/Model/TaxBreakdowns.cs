namespace SInvoice.Model
{
    /// <summary>
    /// Class định nghĩa tính chất thuế
    /// </summary>
    public class TaxBreakdowns
    {
        // Dùng tính chất thuế
        public TaxBreakdowns()
        {
            taxPercentage = 0;
            taxableAmount = 0;
            taxAmount = 0;
            taxAmountPos = true;
            taxableAmountPos = true;
        }
        public decimal taxPercentage { get; set; }
        public decimal taxableAmount { get; set; }
        public decimal taxAmount { get; set; }
        public bool taxAmountPos { get; set; }
        public bool taxableAmountPos { get; set; }
    }
}
