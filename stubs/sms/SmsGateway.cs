// Stand-in for the SMS brand-name gateway (the outside service that 021 WebUtils.WebTool posts
// to), written from those calls. It keeps every message it accepts and answers from them:
//   POST /sms/send  {"date_scheduled": "...","data":[{"external_id","brand_name","phone","message"}]}
//     -> {"code":0,"count":n,...}; code 2 when a phone is not 8 to 15 digits or a message or brand
//        is empty, 3 when the body is no such JSON. A message is "sent" (status 1) at once, or
//        "scheduled" (status 0) while its date_scheduled (dd/MM/yyyy HH:mm) is still ahead.
//   GET /sms/list?...&status=&date_started=&date_ended=&limit=   (dates dd/MM/yyyy, status -1 all)
//     -> {"code":0,"data":[{"sms":[{record}]},{"sms":[{record}]},...]}, newest first.
// Usage: SmsGateway.exe <port>; it listens on 127.0.0.1 only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

static class SmsGateway
{
    class Sms
    {
        public int id; public string external_id, brand_name, phone, message; public DateTime received; public DateTime? scheduled;
        public int Status => scheduled.HasValue && scheduled.Value > DateTime.Now ? 0 : 1;
    }

    static readonly List<Sms> kept = new List<Sms>();
    const string DateFormat = "dd/MM/yyyy HH:mm";

    static void Main(string[] args)
    {
        var http = new HttpListener();
        http.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        http.Start();
        while (true)
        {
            var ctx = http.GetContext();
            string answer;
            try { answer = ctx.Request.HttpMethod == "POST" ? Send(new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()) : List(ctx.Request.QueryString); }
            catch (Exception ex) { answer = JsonConvert.SerializeObject(new { code = 99, message = ex.Message }); }
            var b = Encoding.UTF8.GetBytes(answer);
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.OutputStream.Write(b, 0, b.Length);
            ctx.Response.Close();
        }
    }

    static string Send(string body)
    {
        JObject req;
        try { req = JObject.Parse(body); } catch (JsonException) { return "{\"code\":3,\"message\":\"bad request\"}"; }
        var data = req["data"] as JArray;
        if (data == null || data.Count == 0) return "{\"code\":3,\"message\":\"no data\"}";
        DateTime when;
        DateTime? scheduled = DateTime.TryParseExact((string)req["date_scheduled"] ?? "", DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out when) ? when : (DateTime?)null;
        var batch = new List<Sms>();
        foreach (var d in data)
        {
            var sms = new Sms { external_id = (string)d["external_id"], brand_name = (string)d["brand_name"], phone = (string)d["phone"] ?? "", message = (string)d["message"] ?? "", received = DateTime.Now, scheduled = scheduled };
            if (!Regex.IsMatch(sms.phone, @"^\+?\d{8,15}$") || sms.message == "" || string.IsNullOrEmpty(sms.brand_name))
                return JsonConvert.SerializeObject(new { code = 2, message = "invalid phone, brand or message: " + sms.phone });
            batch.Add(sms);
        }
        lock (kept) { foreach (var s in batch) { s.id = kept.Count + 1; kept.Add(s); } }
        return JsonConvert.SerializeObject(new { code = 0, count = batch.Count, ids = batch.Select(s => s.id) });
    }

    static string List(System.Collections.Specialized.NameValueCollection q)
    {
        int status = int.TryParse(q["status"], out status) ? status : -1;
        int limit = int.TryParse(q["limit"], out limit) && limit > 0 ? limit : 100;
        DateTime from, to;
        bool hasFrom = DateTime.TryParseExact(q["date_started"] ?? "", "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out from);
        bool hasTo = DateTime.TryParseExact(q["date_ended"] ?? "", "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out to);
        List<Sms> found;
        lock (kept)
            found = kept.Where(s => (status < 0 || s.Status == status) && (!hasFrom || s.received.Date >= from) && (!hasTo || s.received.Date <= to))
                        .OrderByDescending(s => s.id).Take(limit).ToList();
        var records = found.Select(s => "{\"sms\":[" + JsonConvert.SerializeObject(new
        {
            s.id, s.external_id, s.brand_name, s.phone, s.message, status = s.Status,
            received = s.received.ToString(DateFormat, CultureInfo.InvariantCulture),
            scheduled = s.scheduled?.ToString(DateFormat, CultureInfo.InvariantCulture)
        }) + "]}");
        return "{\"code\":0,\"total\":" + found.Count + ",\"data\":[" + string.Join(",", records) + "]}";
    }
}
