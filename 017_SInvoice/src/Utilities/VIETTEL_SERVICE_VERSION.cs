/*
 * Enumerates two service version choices, backed by the integers 1 and 2.
 */
namespace SInvoice.Utilities
{
    public enum VIETTEL_SERVICE_VERSION {
        V1 = 1,
        V2 = 2
    }
}
