/*
 * Wraps one payment method name, which starts as an empty string.
 */
namespace SInvoice.Model
{
    public class PaymentMethodName
    {
        public PaymentMethodName()
        {
            paymentMethodName = "";
        }
        public string paymentMethodName { get; set; }
    }
}
