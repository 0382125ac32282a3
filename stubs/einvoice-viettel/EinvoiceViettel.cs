// Stand-in for the Viettel e-invoice REST service, written from the calls of 017 SInvoice
// (Utilities/CreateRequest). Every call is a POST; the last part of the path names it:
//   token: {"username","password"} -> {"access_token"}; 401 for an unknown login.
//   <tax code>/create: one invoice (JSON) of that seller, kept under its generalInvoiceInfo.transactionUuid and numbered in
//     its template and series -> {"errorCode":null,"result":{"invoiceNo":"<series><number>",
//     "reservationCode"}}; TEMPLATE_NOT_FOUND, OUT_OF_INVOICE_NO, PAYMENT_TYPE_NAME_NULL,
//     TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL for bad input; a uuid already kept answers its invoice.
//   search (form supplierTaxCode, transactionUuid) -> {"errorCode":null,"result":[{status,
//     issueDate, invoiceNo, reservationCode, templateCode}]} or errorCode NOT_FOUND_DATA.
//   cancel (form supplierTaxCode, invoiceNo, ...) -> errorCode null, or INVOICE_NOT_FOUND.
//   representationFile (JSON) -> {"errorCode":null,"fileToBytes":<base64 PDF of the invoice>}.
//   getListInvoiceDataControl (JSON supplierTaxCode, fromDate, toDate as dd/MM/yyyy or yyyyMMdd...)
//     -> {"errorCode":null,"lstInvoiceBO":[...]}.
// Other calls need "Authorization: Basic base64(user:password)" or "Cookie: access_token=<token>".
// The seller's registration: GET /admin?do=account&user=&pass=, /admin?do=range&template=&series=&size=
// (the numbers a range has used stay when its size changes),
// /admin?do=reset forgets everything, /admin?do=state lists the kept invoices (JSON).
// Usage: EinvoiceViettel.exe <port>; 127.0.0.1 only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

static class EinvoiceViettel
{
    class Inv { public string Uuid, TaxCode, Template, Series, Number, Reservation, Status = "Hóa đơn gốc"; public DateTime Issued; public JObject Data; }

    static readonly Dictionary<string, Inv> invoices = new Dictionary<string, Inv>();
    static readonly Dictionary<string, int[]> ranges = new Dictionary<string, int[]>(); // template;series -> used, size
    static readonly Dictionary<string, string> accounts = new Dictionary<string, string>();
    static readonly HashSet<string> tokens = new HashSet<string>();

    static void Main(string[] args)
    {
        var http = new HttpListener();
        http.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        http.Start();
        while (true)
        {
            var ctx = http.GetContext();
            int status = 200;
            string answer;
            lock (invoices)
            {
                try
                {
                    string call = ctx.Request.Url.Segments.Last().Trim('/');
                    string body = new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd();
                    if (call == "admin") answer = Admin(ctx.Request.QueryString);
                    else if (call == "token") answer = Token(JObject.Parse(body), ref status);
                    else if (!Authorized(ctx.Request)) { status = 401; answer = Error("UnAuthorize", "Unauthorized"); }
                    else answer = Call(call, body, ctx.Request.Url.Segments);
                }
                catch (Exception ex) { status = 400; answer = Error("INVOICE_INVALID", ex.Message); }
            }
            var b = Encoding.UTF8.GetBytes(answer);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.OutputStream.Write(b, 0, b.Length);
            ctx.Response.Close();
        }
    }

    static string Admin(System.Collections.Specialized.NameValueCollection q)
    {
        switch (q["do"])
        {
            case "reset": invoices.Clear(); ranges.Clear(); accounts.Clear(); tokens.Clear(); break;
            case "account": accounts[q["user"]] = q["pass"]; break;
            case "range": ranges[q["template"] + ";" + q["series"]] = new[] { ranges.TryGetValue(q["template"] + ";" + q["series"], out int[] r) ? r[0] : 0, int.Parse(q["size"]) }; break;
            case "state": return JsonConvert.SerializeObject(invoices.Values.Select(i => new { i.Uuid, i.Template, i.Series, i.Number, i.Reservation, i.Status }));
        }
        return "OK";
    }

    // The V2 callers read code, data and error; the V1 callers errorCode and description.
    static string Error(string code, string description) => JsonConvert.SerializeObject(new { errorCode = code, description, code = code == "UnAuthorize" ? "401" : "400", data = description, result = (object)null });

    static string Token(JObject login, ref int status)
    {
        string user = (string)login["username"];
        if (user == null || !accounts.TryGetValue(user, out string pass) || pass != (string)login["password"])
        {
            status = 401;
            return Error("UnAuthorize", "Wrong user name or password");
        }
        string token = Guid.NewGuid().ToString("N");
        tokens.Add(token);
        return JsonConvert.SerializeObject(new { access_token = token });
    }

    static bool Authorized(HttpListenerRequest req)
    {
        string basic = req.Headers["Authorization"] ?? "", cookie = req.Headers["Cookie"] ?? "";
        if (basic.StartsWith("Basic "))
        {
            string[] up = Encoding.UTF8.GetString(Convert.FromBase64String(basic.Substring(6))).Split(new[] { ':' }, 2);
            return up.Length == 2 && accounts.TryGetValue(up[0], out string pass) && pass == up[1];
        }
        return cookie.StartsWith("access_token=") && tokens.Contains(cookie.Substring(13));
    }

    static string Call(string call, string body, string[] path)
    {
        switch (call)
        {
            case "create": return Create(JObject.Parse(body), path[path.Length - 2].Trim('/'));
            case "search":
                {
                    var f = HttpUtility.ParseQueryString(body);
                    if (!invoices.TryGetValue(f["transactionUuid"] ?? "", out Inv inv)) return Error("NOT_FOUND_DATA", "NOT_FOUND_DATA");
                    return JsonConvert.SerializeObject(new { errorCode = (string)null, description = (string)null, result = new[] { Hit(inv) } });
                }
            case "cancel":
                {
                    var f = HttpUtility.ParseQueryString(body);
                    Inv inv = invoices.Values.FirstOrDefault(i => i.Series + i.Number == f["invoiceNo"] && i.TaxCode == f["supplierTaxCode"]);
                    if (inv == null || inv.Status == "Hóa đơn xóa bỏ") return Error("INVOICE_NOT_FOUND", "Invoice not found: " + f["invoiceNo"]);
                    inv.Status = "Hóa đơn xóa bỏ";
                    return JsonConvert.SerializeObject(new { errorCode = (string)null, description = "OK", result = (object)null });
                }
            case "representationFile":
                {
                    var q = JObject.Parse(body);
                    Inv inv = invoices.Values.FirstOrDefault(i => i.Series + i.Number == (string)q["invoiceNo"] && i.TaxCode == (string)q["supplierTaxCode"]);
                    if (inv == null) return Error("INVOICE_NOT_FOUND", "Invoice not found: " + q["invoiceNo"]);
                    return JsonConvert.SerializeObject(new { errorCode = (string)null, description = (string)null, fileName = inv.Series + inv.Number + ".pdf", fileToBytes = Convert.ToBase64String(Pdf(inv)) });
                }
            case "getListInvoiceDataControl":
                {
                    var q = JObject.Parse(body);
                    DateTime from = Day((string)q["fromDate"]), to = Day((string)q["toDate"]);
                    var list = invoices.Values.Where(i => i.TaxCode == (string)q["supplierTaxCode"] && i.Issued.Date >= from && i.Issued.Date <= to)
                        .Select(i => new { templateCode = i.Template, invoiceSeries = i.Series, fkey = i.Uuid, invoiceIssuedDate = i.Issued.ToString("yyyy-MM-dd HH:mm:ss"), deletedInvoice = i.Status == "Hóa đơn xóa bỏ", currencyCode = "VND", paymentTypeName = (string)i.Data.SelectToken("generalInvoiceInfo.paymentTypeName") });
                    return JsonConvert.SerializeObject(new { errorCode = (string)null, description = (string)null, lstInvoiceBO = list });
                }
        }
        return Error("INVOICE_INVALID", "Unknown call " + call);
    }

    static string Create(JObject data, string taxCode)
    {
        var g = (JObject)data["generalInvoiceInfo"];
        string uuid = (string)g["transactionUuid"], template = (string)g["templateCode"], series = (string)g["invoiceSeries"];
        if (invoices.TryGetValue(uuid ?? "", out Inv kept)) return Created(kept);
        if (!ranges.TryGetValue(template + ";" + series, out int[] range)) return Error("TEMPLATE_NOT_FOUND", "Template " + template + " / " + series + " not registered");
        if (string.IsNullOrEmpty((string)g["paymentTypeName"])) return Error("PAYMENT_TYPE_NAME_NULL", "paymentTypeName is empty");
        if (string.IsNullOrEmpty((string)data.SelectToken("summarizeInfo.totalAmountWithTaxInWords"))) return Error("TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL", "totalAmountWithTaxInWords is empty");
        if (range[0] >= range[1]) return Error("OUT_OF_INVOICE_NO", "No invoice number left in " + series);
        range[0]++;
        var inv = new Inv { Uuid = uuid, TaxCode = taxCode, Template = template, Series = series, Number = range[0].ToString(), Reservation = Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper(), Issued = DateTime.Now, Data = data };
        invoices[uuid] = inv;
        return Created(inv);
    }

    static string Created(Inv inv) => JsonConvert.SerializeObject(new { errorCode = (string)null, description = (string)null, result = new { invoiceNo = inv.Series + inv.Number, reservationCode = inv.Reservation, transactionID = inv.Uuid } });

    static object Hit(Inv inv) => new { status = inv.Status, issueDate = ((long)(inv.Issued.ToUniversalTime() - new DateTime(1970, 1, 1)).TotalMilliseconds).ToString(), invoiceNo = inv.Series + inv.Number, reservationCode = inv.Reservation, templateCode = inv.Template, transactionUuid = inv.Uuid };

    static DateTime Day(string s)
    {
        string[] forms = { "dd/MM/yyyy", "d/M/yyyy", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMddHHmmss", "dd/MM/yyyy HH:mm:ss" };
        return DateTime.ParseExact((s ?? "").Trim(), forms, CultureInfo.InvariantCulture, DateTimeStyles.None).Date;
    }

    // A one-page PDF listing the invoice: number, buyer, lines, tax breakdown and total (ASCII text; other characters become '?').
    static byte[] Pdf(Inv inv)
    {
        var lines = new List<string> { "INVOICE " + inv.Template + " " + inv.Series + inv.Number + "  " + inv.Issued.ToString("dd/MM/yyyy"), "Status: " + inv.Status, "Buyer: " + inv.Data.SelectToken("buyerInfo.buyerName") };
        foreach (var item in (JArray)inv.Data["itemInfo"] ?? new JArray())
            lines.Add(item["itemName"] + "  " + item["quantity"] + " x " + item["unitPrice"] + " = " + item["itemTotalAmountWithTax"]);
        foreach (var tax in (JArray)inv.Data["taxBreakdowns"] ?? new JArray())
            lines.Add("VAT " + tax["taxPercentage"] + "%: taxable " + tax["taxableAmount"] + ", tax " + tax["taxAmount"]);
        lines.Add("Total: " + inv.Data.SelectToken("summarizeInfo.totalAmountWithTax"));
        var text = new StringBuilder("BT /F1 11 Tf 50 800 Td 14 TL\n");
        foreach (string l in lines)
            text.Append("(" + new string(l.Select(c => c < 128 ? c : '?').ToArray()).Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)") + ") '\n");
        text.Append("ET");
        string[] objs = {
            "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
            "<< /Length " + text.Length + " >>\nstream\n" + text + "\nendstream", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>" };
        var pdf = new StringBuilder("%PDF-1.4\n");
        var offsets = new List<int>();
        for (int i = 0; i < objs.Length; i++) { offsets.Add(pdf.Length); pdf.Append(i + 1).Append(" 0 obj\n").Append(objs[i]).Append("\nendobj\n"); }
        int xref = pdf.Length;
        pdf.Append("xref\n0 ").Append(objs.Length + 1).Append("\n0000000000 65535 f \n");
        foreach (int o in offsets) pdf.Append(o.ToString("D10")).Append(" 00000 n \n");
        pdf.Append("trailer\n<< /Size ").Append(objs.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
        return Encoding.ASCII.GetBytes(pdf.ToString());
    }
}
