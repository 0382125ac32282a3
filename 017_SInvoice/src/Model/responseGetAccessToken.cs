namespace SInvoice.Model
{
    /// <summary>
    /// Holds the access token from the token response.
    /// </summary>
    public class responseGetAccessToken
    {
        public string access_token { get; set; }
    }
}
