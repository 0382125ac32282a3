/*
 * Carries one product line entirely as strings. The full constructor wraps Code, ProdName and
 * ProdUnit with cdData and stores quantity, price, VAT rate, totals and IsSum as given. pType goes
 * into Extra1 and Remark stays unset. The empty constructor leaves every property null.
 */
namespace SInvoice.Model
{
    public class PrVNPT
    {
        public PrVNPT() { }

        public PrVNPT(string code, string prodName, string prodUnit, string prodQuantity, string prodPrice, string amount, string isSum, string pType, string pVat, string total, string vatAmount)
        {
            this.Code = cdData(code);
            this.ProdName = cdData(prodName);
            this.ProdUnit = cdData(prodUnit);
            this.ProdQuantity = prodQuantity;
            this.ProdPrice = prodPrice;
            this.VATRate = pVat;
            this.Total = total;
            this.VATAmount = vatAmount;
            this.Amount = amount;
            this.IsSum = isSum;
            this.Extra1 = pType;
        }

        public string Code { get; set; }
        public string ProdName { get; set; }
        public string ProdUnit { get; set; }
        public string ProdQuantity { get; set; }
        public string ProdPrice { get; set; }
        public string Remark { get; set; }
        public string VATRate { get; set; }
        public string Total { get; set; }
        public string VATAmount { get; set; }
        public string Amount { get; set; }
        public string IsSum { get; set; }
        public string Extra1 { get; set; }

        /// <summary>
        /// Returns the fixed prefix, s and the fixed suffix joined together; a null s contributes
        /// nothing, since string concatenation treats null as empty.
        /// </summary>
        public string cdData(string s)
        {
            return "<![CDATA[" + s + "]]]]><![CDATA[>";
        }
    }
}
