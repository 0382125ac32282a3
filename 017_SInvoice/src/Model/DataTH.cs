/*
 * Holds a PosN and Seri pair with three groups of invoice, cancelled and total counts, all
 * starting at zero. The totals are plain properties and are not computed from the other counts
 * here.
 */
namespace SInvoice.Model
{
    public class DataTH
    {
        public DataTH()
        {
            PosN = "";
            Seri = "";
            NumberInvoiceZaltaLio = 0;
            NumberCancelZaltaLio = 0;
            NumberTotalZaltaLio = 0;
            NumberInvoice = 0;
            NumberCancelInvoice = 0;
            NumberTotalInvoice = 0;
        }

        public string PosN { get; set; }
        public string Seri { get; set; }
        public long NumberInvoiceZaltaLio { get; set; }
        public long NumberCancelZaltaLio { get; set; }
        public long NumberTotalZaltaLio { get; set; }
        public long NumberInvoice { get; set; }
        public long NumberCancelInvoice { get; set; }
        public long NumberTotalInvoice { get; set; }
    }
}
