namespace SInvoice.Model
{
    /// <summary>
    /// A custom field of the create request (metadata); also read from the viettel_meta_* settings.
    /// </summary>
    public class Metadata
    {
        public int invoiceCustomFieldId { get; set; }
        public string keyTag { get; set; }
        public string keyLabel { get; set; }
        public string valueType { get; set; }
        public string stringValue { get; set; }
        public bool isRequired { get; set; }
        public bool isSeller { get; set; }
        public long? dateValue { get; set; }
    }
}
