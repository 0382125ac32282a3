/*
 * Wraps a list of responses that starts empty, ready for results to be appended.
 */
using System.Collections.Generic;

namespace SInvoice.Model
{
    internal class CreateInvoiceOutput
    {
        public CreateInvoiceOutput()
        {
            createInvoiceOutputs = new List<Response>();
        }

        public List<Response> createInvoiceOutputs { get; set; }
    }
}
