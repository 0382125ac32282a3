/*
 * Holds one line of a create request. The line and selection numbers are int, and every price,
 * quantity, tax and total is decimal.
 */
namespace SInvoice.Model
{
    /// <summary>
    /// One invoice line of the create request (itemInfo).
    /// </summary>
    public class ItemInfo
    {
        public int lineNumber { get; set; }
        public int selection { get; set; }
        public string itemCode { get; set; }
        public string itemName { get; set; }
        public string unitName { get; set; }
        public bool isIncreaseItem { get; set; }
        /// <summary>
        /// decimal stores base-10 values exactly, so amounts such as 0.1 keep their value without
        /// binary rounding.
        /// </summary>
        public decimal unitPrice { get; set; }
        public decimal quantity { get; set; }
        public decimal taxPercentage { get; set; }
        public decimal taxAmount { get; set; }
        public decimal itemTotalAmountWithoutTax { get; set; }
        public decimal discountAmountWithoutTax { get; set; }
        public decimal itemTotalAmountWithTax { get; set; }
        public decimal itemTotalAmountAfterDiscount { get; set; }
    }
}
