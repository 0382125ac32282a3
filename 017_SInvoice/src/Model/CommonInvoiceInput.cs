/*
 * Wraps a list of invoice inputs that starts empty, so entries can be added right after
 * construction.
 */
using System.Collections.Generic;

namespace SInvoice.Model
{
    internal class CommonInvoiceInput
    {
        public CommonInvoiceInput()
        {
            commonInvoiceInputs = new List<InvoiceInfo>();
        }

        public List<InvoiceInfo> commonInvoiceInputs { get; set; }
    }
}
