// Stand-in for the VNPT e-invoice SOAP 1.1 service, written from the calls of 003
// BRITENIX.Tools.VNPT (through WebUtils.WebTool.CallWebService). It keeps every invoice it
// publishes and answers from them:
//   ImportAndPublishInv, ImportAndPublishInvMTT: each invoice (Inv, or HDon for the cash
//     register's) of xmlInvData is numbered under its <key> in its
//     pattern and serial -> "OK:<pattern>;<serial>-<key>_<number>_<yyyyMMdd>"; ERR:1 bad account
//     or user, ERR:3 no invoice in the data, ERR:13 a key already published, ERR:20 a pattern and
//     serial with no range, ERR:21 a range used up.
//   listInvByCusFkey: the invoice of <key> as an (entity-encoded) <Data><Item> list, empty when
//     there is none; cancelInv, cancelInvNoPay: "OK:<yyyyMMdd>", ERR:2 for an unknown or cancelled
//     key; getInvViewFkey: the invoice as an HTML page. Data it cannot read: ERR:3 in the
//     function's own result.
// Ranges and logins are the seller's registration: GET /admin?do=range&pattern=&serial=&size=
// and /admin?do=account&acct=&acpass=&user=&pass= (/admin?do=reset forgets everything). Usage: EinvoiceVnpt.exe <port>; 127.0.0.1 only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Xml.Linq;

static class EinvoiceVnpt
{
    class Inv { public string Key, Pattern, Serial, Number, Date, CancelDate, Data; public int Status = 1; }

    static readonly Dictionary<string, Inv> invoices = new Dictionary<string, Inv>();
    static readonly Dictionary<string, int[]> ranges = new Dictionary<string, int[]>(); // pattern;serial -> used, size
    static readonly HashSet<string> accounts = new HashSet<string>(), users = new HashSet<string>();
    static string Today => DateTime.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);

    static void Main(string[] args)
    {
        var http = new HttpListener();
        http.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        http.Start();
        while (true)
        {
            var ctx = http.GetContext();
            string answer;
            lock (invoices)
            {
                try { answer = ctx.Request.Url.AbsolutePath == "/admin" ? Admin(ctx.Request.QueryString) : Soap(new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()); }
                catch (Exception ex) { answer = Envelope("Error", "ERR:3 " + ex.Message); }
            }
            var b = Encoding.UTF8.GetBytes(answer);
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.OutputStream.Write(b, 0, b.Length);
            ctx.Response.Close();
        }
    }

    static string Admin(System.Collections.Specialized.NameValueCollection q)
    {
        if (q["do"] == "reset") { invoices.Clear(); ranges.Clear(); accounts.Clear(); users.Clear(); }
        if (q["do"] == "range") ranges[q["pattern"] + ";" + q["serial"]] = new[] { 0, int.Parse(q["size"]) };
        if (q["do"] == "account") { accounts.Add(q["acct"] + "\n" + q["acpass"]); users.Add(q["user"] + "\n" + q["pass"]); }
        return "OK";
    }

    static string Soap(string body)
    {
        XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/";
        var call = XDocument.Parse(body).Root.Element(soap + "Body").Elements().First();
        string func = call.Name.LocalName;
        Func<string, string> p = n => (string)call.Elements().FirstOrDefault(e => e.Name.LocalName == n) ?? "";
        bool account = accounts.Contains(p("Account") + "\n" + p("ACpass"));
        bool user = users.Contains(p("username") + "\n" + p("password")) || users.Contains(p("userName") + "\n" + p("userPass"));
        try
        {
            switch (func)
            {
                case "ImportAndPublishInv":
                case "ImportAndPublishInvMTT":
                    return Envelope(func, !account || !user ? "ERR:1" : Publish(p("xmlInvData"), p("pattern"), p("serial")));
                case "listInvByCusFkey":
                    return Envelope(func, !user ? "ERR:1" : List(p("key")));
                case "cancelInv":
                case "cancelInvNoPay":
                    Inv inv;
                    if (!account || !user) return Envelope(func, "ERR:1");
                    if (!invoices.TryGetValue(p("fkey"), out inv) || inv.Status != 1) return Envelope(func, "ERR:2");
                    inv.Status = 5; inv.CancelDate = Today;
                    return Envelope(func, "OK:" + inv.CancelDate);
                case "getInvViewFkey":
                    if (!user) return Envelope(func, "ERR:1");
                    return Envelope(func, invoices.TryGetValue(p("fkey"), out inv) ? View(inv) : "ERR:6");
            }
        }
        catch (Exception ex) { return Envelope(func, "ERR:3 " + ex.Message); }
        return Envelope(func, "ERR:3 unknown function");
    }

    static string Publish(string data, string pattern, string serial)
    {
        var keys = XDocument.Parse(data).Descendants().Where(e => e.Name.LocalName == "Inv" || e.Name.LocalName == "HDon").ToList();
        if (keys.Count == 0) return "ERR:3";
        int[] range;
        if (!ranges.TryGetValue(pattern + ";" + serial, out range)) return "ERR:20";
        if (range[0] + keys.Count > range[1]) return "ERR:21";
        if (keys.Any(k => invoices.ContainsKey((string)k.Element("key")))) return "ERR:13";
        var done = new List<string>();
        foreach (var k in keys)
        {
            var inv = new Inv { Key = (string)k.Element("key"), Pattern = pattern, Serial = serial, Number = (++range[0]).ToString(), Date = Today, Data = k.ToString() };
            invoices[inv.Key] = inv;
            done.Add(inv.Key + "_" + inv.Number + "_" + inv.Date);
        }
        return "OK:" + pattern + ";" + serial + "-" + string.Join(",", done);
    }

    static string List(string key)
    {
        Inv inv;
        if (!invoices.TryGetValue(key, out inv)) return SecurityElement.Escape("<Data></Data>");
        return SecurityElement.Escape("<Data><Item><index>1</index><fkey>" + inv.Key + "</fkey><pattern>" + inv.Pattern + "</pattern><serial>" + inv.Serial
            + "</serial><invNum>" + inv.Number + "</invNum><publishDate>" + inv.Date + "</publishDate><status>" + inv.Status
            + "</status><CancelDate>" + inv.CancelDate + "</CancelDate></Item></Data>");
    }

    static string View(Inv inv)
    {
        return SecurityElement.Escape("<html><body><h3>" + inv.Pattern + " " + inv.Serial + " No. " + inv.Number + " (" + inv.Date + ")"
            + (inv.Status == 5 ? " cancelled " + inv.CancelDate : "") + "</h3><pre>" + SecurityElement.Escape(inv.Data) + "</pre></body></html>");
    }

    static string Envelope(string func, string result)
    {
        return "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><"
            + func + "Response xmlns=\"http://tempuri.org/\"><" + func + "Result>" + (result.StartsWith("OK") || result.StartsWith("ERR") ? SecurityElement.Escape(result) : result)
            + "</" + func + "Result></" + func + "Response></soap:Body></soap:Envelope>";
    }
}
