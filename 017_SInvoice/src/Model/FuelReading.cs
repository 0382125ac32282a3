/*
 * Describes one pump reading: pump and product codes and names, price, quantity, amount and batch.
 * Start and end dates are kept as strings with no parsing or checks. The constructor starts every
 * string empty and every decimal at zero, so no property is null after construction.
 */
namespace SInvoice.Model
{
    public class FuelReading
    {
        public FuelReading()
        {
            idLog = "";
            pumpCode = "";
            pumpName = "";
            priceLog = 0;
            qtyLog = 0;
            productCode = "";
            productName = "";
            startDate = "";
            endDate = "";
            batch = "";
            thanhTienLog = 0;
        }

        public string idLog { get; set; }
        public string pumpCode { get; set; }
        public string pumpName { get; set; }
        public decimal priceLog { get; set; }
        public decimal qtyLog { get; set; }
        public string productCode { get; set; }
        public string productName { get; set; }
        public string startDate { get; set; }
        public string endDate { get; set; }
        public string batch { get; set; }
        public decimal thanhTienLog { get; set; }
    }
}
