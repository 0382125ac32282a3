/*
 * Builds the XML text that the invoice services take as parameters. Product and Invoice append
 * their elements to one shared StringBuilder, in a fixed order. xmlCreate first writes the invoice
 * under its key into a separate inner document, then embeds that document as CDATA among the
 * account and template parameters. xmlCheck and xmlCancel write flat lists of parameter elements.
 * Every element goes through Xml.Add, which escapes the value. SaleLog has no writer here.
 */
using System.Collections.Generic;
using System.Security;
using System.Text;

namespace BRITENIX.Models.EInvoice.VNPT
{
    /// <summary>An invoice line.</summary>
    public class Product
    {
        /// <summary>
        /// The values are already text and are written exactly as given, apart from escaping, so
        /// all number formatting happens before construction.
        /// </summary>
        public string Code, Name, Unit, Quantity, Price, RowType, AmountBeforeVat, VatAmount, VatRate;
        public string Total { get; set; }

        public Product(string code, string name, string unit, string qty, string price, string total, string rowType, string amountBeforeVat, string vatAmount, string vatRate)
        {
            Code = code; Name = name; Unit = unit; Quantity = qty; Price = price; Total = total;
            RowType = rowType; AmountBeforeVat = amountBeforeVat; VatAmount = vatAmount; VatRate = vatRate;
        }

        /// <summary>
        /// Appends one Product element, with its children in this order. Only when decree123 is
        /// true are Amount, VATAmount and VATRate added after IsSum; otherwise those three elements
        /// are left out entirely.
        /// </summary>
        internal void Write(StringBuilder x, bool decree123)
        {
            x.Append("<Product>");
            Xml.Add(x, "Code", Code); Xml.Add(x, "ProdName", Name); Xml.Add(x, "ProdUnit", Unit); Xml.Add(x, "ProdQuantity", Quantity);
            // RowType goes out under the tag IsSum.
            Xml.Add(x, "ProdPrice", Price); Xml.Add(x, "Total", Total); Xml.Add(x, "IsSum", RowType);
            if (decree123) { Xml.Add(x, "Amount", AmountBeforeVat); Xml.Add(x, "VATAmount", VatAmount); Xml.Add(x, "VATRate", VatRate); }
            x.Append("</Product>");
        }
    }

    /// <summary>One sale of a pump (a line of the pump's log), sent with the invoice as JSON.</summary>
    public class SaleLog
    {
        public string idLog { get; set; }
        public string batch { get; set; }
        public string CC { get; set; }
        public string pos { get; set; }
        public string wsId { get; set; }
        public string endDate { get; set; }
        public string startDate { get; set; }
        public double priceLog { get; set; }
        public double qtyLog { get; set; }
        public double thanhTienLog { get; set; }
        public string pumpCode { get; set; }
        public string pumpName { get; set; }
        public string productCode { get; set; }
        public string productName { get; set; }
    }

    /// <summary>The invoice: buyer, lines, totals, seller and document, in the services' argument order.</summary>
    public class Invoice
    {
        /// <summary>
        /// Aligned by index with values, 44 entries each. The null at index 7 marks where Write
        /// puts the Products block instead of a plain element. Reordering this array reorders the
        /// XML, and the two arrays must keep the same length.
        /// </summary>
        static readonly string[] Names = {
            "CusCode", "CusName", "Buyer", "CusAddress", "CusPhone", "CusTaxCode", "PaymentMethod", null,
            "Total", "VATRate", "VATAmount", "Amount", "AmountInWords", "Extra", "ArisingDate", "EmailDeliver",
            "ComName", "ComAddress", "PosName", "DocNo", "ParentCom", "DocDate", "InvType", "WShift", "PosAddress",
            "CusEmail", "NumberPlate", "PosCode", "CusBankName", "CusBankNo", "AmountNoVAT", "VATAmount0", "Amount0",
            "Amount5", "VATAmount5", "Amount8", "VATAmount8", "Amount10", "VATAmount10", "KhoNhap", "KhoXuat",
            "DateOnly", "VehicleNo", "SaleLog" };
        readonly string[] values;
        public List<Product> Products;

        /// <summary>
        /// Parameter aN fills Names[N-1]: a9 becomes Total and a44 becomes SaleLog. There is no a8,
        /// because products takes that slot.
        /// </summary>
        public Invoice(string a1, string a2, string a3, string a4, string a5, string a6, string a7, List<Product> products,
            string a9, string a10, string a11, string a12, string a13, string a14, string a15, string a16, string a17,
            string a18, string a19, string a20, string a21, string a22, string a23, string a24, string a25, string a26,
            string a27, string a28, string a29, string a30, string a31, string a32, string a33, string a34, string a35,
            string a36, string a37, string a38, string a39, string a40, string a41, string a42, string a43, string a44)
        {
            // The null at index 7 keeps the indexes lined up with Names, and Write never reads it.
            values = new[] { a1, a2, a3, a4, a5, a6, a7, null, a9, a10, a11, a12, a13, a14, a15, a16, a17, a18, a19, a20, a21, a22,
                a23, a24, a25, a26, a27, a28, a29, a30, a31, a32, a33, a34, a35, a36, a37, a38, a39, a40, a41, a42, a43, a44 };
            Products = products;
        }

        internal void Write(StringBuilder x, bool decree123)
        {
            x.Append("<Invoice>");
            for (int i = 0; i < Names.Length; i++)
            {
                // A named slot becomes one escaped element. The null slot emits every product in
                // list order, and an empty list writes an empty Products element.
                if (Names[i] != null) { Xml.Add(x, Names[i], values[i]); continue; }
                x.Append("<Products>");
                foreach (var p in Products) p.Write(x, decree123);
                x.Append("</Products>");
            }
            x.Append("</Invoice>");
        }
    }

    /// <summary>An invoice under its key (fkey).</summary>
    public class Invs
    {
        public string Key;
        public Invoice Invoice;
        public Invs(string fkey, Invoice invoice) { Key = fkey; Invoice = invoice; }
    }

    /// <summary>The parameters of ImportAndPublishInv.</summary>
    public class xmlCreate
    {
        readonly string acct, acPass, user, pass, pattern, serial, convert;
        readonly Invs invs;
        readonly bool decree123;

        public xmlCreate(string acct, string acPass, Invs invs, string user, string pass, string pattern, string serial, string convert, ref StringBuilder log, bool decree123)
        {
            this.acct = acct; this.acPass = acPass; this.invs = invs; this.user = user; this.pass = pass;
            this.pattern = pattern; this.serial = serial; this.convert = convert; this.decree123 = decree123;
        }

        public string getCreateParams()
        {
            // The invoice is built as its own document so that it can be placed whole inside
            // xmlInvData below.
            var inv = new StringBuilder("<Invoices><Inv>");
            Xml.Add(inv, "key", invs.Key);
            invs.Invoice.Write(inv, decree123);
            inv.Append("</Inv></Invoices>");
            var x = new StringBuilder();
            Xml.Add(x, "Account", acct); Xml.Add(x, "ACpass", acPass);
            // The inner XML is wrapped in CDATA so the outer parser hands it back as text. Any
            // "]]>" inside is split across two CDATA sections so it cannot end the section early:
            // "a]]>b" becomes "a]]]]><![CDATA[>b", which reads back as "a]]>b".
            x.Append("<xmlInvData><![CDATA[" + inv.ToString().Replace("]]>", "]]]]><![CDATA[>") + "]]></xmlInvData>");
            Xml.Add(x, "username", user); Xml.Add(x, "password", pass); Xml.Add(x, "pattern", pattern);
            Xml.Add(x, "serial", serial); Xml.Add(x, "convert", convert);
            return x.ToString();
        }
    }

    /// <summary>The parameters of listInvByCusFkey.</summary>
    public class xmlCheck
    {
        readonly string fkey, user, pass;
        public xmlCheck(string fkey, string user, string pass) { this.fkey = fkey; this.user = user; this.pass = pass; }

        public string getCheckParams()
        {
            var x = new StringBuilder();
            // fromDate and toDate are always sent as empty elements, so the lookup depends on the
            // key alone.
            Xml.Add(x, "key", fkey); Xml.Add(x, "fromDate", ""); Xml.Add(x, "toDate", "");
            Xml.Add(x, "userName", user); Xml.Add(x, "userPass", pass);
            return x.ToString();
        }
    }

    /// <summary>The parameters of cancelInv.</summary>
    public class xmlCancel
    {
        readonly string acct, acPass, fkey, user, pass, note;
        public xmlCancel(string acct, string acPass, string fkey, string user, string pass, string note)
        {
            this.acct = acct; this.acPass = acPass; this.fkey = fkey; this.user = user; this.pass = pass; this.note = note;
        }

        public string getCancelParams()
        {
            var x = new StringBuilder();
            Xml.Add(x, "Account", acct); Xml.Add(x, "ACpass", acPass); Xml.Add(x, "fkey", fkey);
            Xml.Add(x, "userName", user); Xml.Add(x, "userPass", pass); Xml.Add(x, "note", note);
            return x.ToString();
        }
    }

    static class Xml
    {
        /// <summary>
        /// SecurityElement.Escape replaces &lt; &gt; &amp; " and ' with entities, and null becomes
        /// an empty element; "A&amp;B" under Name gives "&lt;Name&gt;A&amp;amp;B&lt;/Name&gt;". The
        /// tag itself is not escaped.
        /// </summary>
        internal static void Add(StringBuilder x, string tag, string value)
            => x.Append("<" + tag + ">" + SecurityElement.Escape(value ?? "") + "</" + tag + ">");
    }
}
