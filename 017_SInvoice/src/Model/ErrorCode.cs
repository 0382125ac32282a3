/*
 * Declares a type with no members besides an empty constructor.
 */
namespace SInvoice.Model
{
    internal class ErrorCode
    {
        public ErrorCode()
        {
        }
    }
}
