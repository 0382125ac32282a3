/*
 * Turns the rows returned by a SQL query into one or more Viettel e-invoice payloads, posts the
 * first of them, and records the outcome in the database. Rows are read from the shared RS
 * recordset and grouped by consecutive RefKey values. Each group becomes one InvoiceInfo with its
 * line items, running totals, payment, tax breakdown and custom metadata. Credentials are then
 * prepared: Basic-style base64 for V1, or a token fetched from endPointToken for V2. The JSON
 * response decides the status written to TrTab and to EINVLog, and a pipe-delimited summary is
 * returned. RS must be closed after reading because the same object is then passed to
 * databasesys.SQLExec for the updates.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Globalization;
using Newtonsoft.Json;
using ADODB;
using SInvoice.Utilities;
using Microsoft.VisualBasic;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using SInvoice.Model;
using BOSL;

namespace SInvoice
{
    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// Needs serviceVersion, the endpoints, the credentials and RS to be set on the instance
        /// beforehand. The returned string is empty only when the request path never sets
        /// returnMsg; otherwise its pipe-separated fields carry reservation code, invoice number,
        /// sign flag, error code and message.
        /// </summary>
        private string CreateInvoiceViettelLogUseID(string sqlCommand, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            // digitNumber is an instance field, so a blank setting leaves whatever value it
            // already had; it later sets how many decimals item quantities are rounded to.
            string digits = Utils.getDigitNumber(RS);
            if (!string.IsNullOrEmpty(digits.Trim()))
            {
                digitNumber = int.Parse(digits);
            }
            bool isGetNumberPlate = Utils.isGetNumberPlate(RS);
            bool isGetNumberPlateMisa = Utils.isGetNumberPlateMisa(RS);
            string res = "";
            string resultMsg = "";
            string returnMsg = "";
            string sqlUpdateTrtab = "";
            int invstatus = -100;
            Model.CreateInvoiceOutput createInvoiceResult = new Model.CreateInvoiceOutput();
            Model.Response rInvPushResult = new Model.Response();
            Model.CommonInvoiceInput inv = new Model.CommonInvoiceInput();
            long ercode = -1;
            // The query must return the columns read below (RefKey, PCode, PDir, DocDate, SOHD,
            // NGAYHD and so on); a missing column throws when its field is first accessed.
            RS.Open(sqlCommand);

            string InvID = "0";
            decimal vat = 0;
            // An empty result set skips all work and ends in the exception at the bottom of the
            // method.
            if (!RS.EOF)
            {
                // Seeded from the first row, so the first row never counts as the start of a new
                // group; only a change of RefKey between consecutive rows splits invoices, so rows
                // must arrive ordered by RefKey.
                string TransactionID_Old = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();

                decimal SumAmountWithoutTax = 0;
                decimal SumAmountWithoutTax2 = 0;
                decimal TaxAmount = 0;
                decimal SumAmountWithTax = 0;

                PaymentMethodName paymentMethodName = new PaymentMethodName();
                // Line numbers restart at 1 for every invoice because this counter is reset when a
                // group closes.
                int lineNumber = 0;
                List<ItemInfo> ListItem = new List<ItemInfo>();
                InvoiceInfo invoice = new InvoiceInfo();
                List<InvoiceInfo> listInvoice = new List<InvoiceInfo>();

                while (!RS.EOF)
                {
                    lineNumber++;
                    ItemInfo itemInfo = new ItemInfo();
                    itemInfo.lineNumber = lineNumber;
                    itemInfo.selection = 1;
                    try
                    {
                        // A non-numeric Selection value makes int.Parse throw; the empty catch
                        // keeps the default of 1 set just above.
                        itemInfo.selection = RS.Fields["Selection"].Value is DBNull ? 1 : int.Parse(RS.Fields["Selection"].Value.ToString());
                    }
                    catch (Exception)
                    {

                    }

                    itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                    itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();

                    itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                    // Unit price is rounded to 4 decimals, while quantity uses digitNumber
                    // decimals.
                    itemInfo.unitPrice = Math.Round(RS.Fields["PPrice"].Value is DBNull ? 0 : (decimal)RS.Fields["PPrice"].Value, 4);
                    itemInfo.quantity = Math.Round(RS.Fields["PQty"].Value is DBNull ? 0 : (decimal)RS.Fields["PQty"].Value, digitNumber);

                    itemInfo.taxPercentage = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                    itemInfo.taxAmount = RS.Fields["PVat"].Value is DBNull ? 0 : (decimal)RS.Fields["PVat"].Value;
                    itemInfo.itemTotalAmountWithoutTax = RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value;
                    itemInfo.discountAmountWithoutTax = RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value;
                    itemInfo.itemTotalAmountWithTax = RS.Fields["PTotal"].Value is DBNull ? 0 : (decimal)RS.Fields["PTotal"].Value;
                    itemInfo.itemTotalAmountAfterDiscount = RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value;
                    // PDir gives each row a sign. For a row with PDir -1, PAmount 100, PVat 10 and
                    // PTotal 110, TaxAmount drops by 10, SumAmountWithoutTax is unchanged,
                    // SumAmountWithoutTax2 drops by 100 and SumAmountWithTax drops by 110. With
                    // PDir 0 or above, all four totals grow by the row's amounts.
                    TaxAmount += (int)RS.Fields["PDir"].Value >= 0 ? itemInfo.taxAmount : -itemInfo.taxAmount;
                    // Unlike the next line, this total ignores negative rows rather than
                    // subtracting them, so it only ever adds the positive-direction line amounts.
                    SumAmountWithoutTax += (int)RS.Fields["PDir"].Value < 0 ? 0 : itemInfo.itemTotalAmountWithoutTax;
                    SumAmountWithoutTax2 += (int)RS.Fields["PDir"].Value >= 0 ? itemInfo.itemTotalAmountWithoutTax : -itemInfo.itemTotalAmountWithoutTax;
                    SumAmountWithTax += (int)RS.Fields["PDir"].Value >= 0 ? itemInfo.itemTotalAmountWithTax : -itemInfo.itemTotalAmountWithTax;
                    ListItem.Add(itemInfo);
                    InvID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                    // Header fields are rewritten on every row of the group, so each ends up
                    // holding the values of the group's last row.
                    invoice.generalInvoiceInfo.templateCode = Template;
                    // For V2 the invoice type is everything before the first slash, for example
                    // "1/ABC" gives "1", or the first character when there is no slash. Otherwise
                    // a template longer than 6 characters gives its first 6, for example "ABCDEFG"
                    // gives "ABCDEF", and other lengths give the first character.
                    if (invoice.generalInvoiceInfo.templateCode != null && serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                    {
                        int vitri = Template.IndexOf("/");
                        if (vitri != -1)
                        {
                            invoice.generalInvoiceInfo.invoiceType = Template.Substring(0, vitri);
                        }
                        else
                        {
                            invoice.generalInvoiceInfo.invoiceType = Template.Substring(0, 1).Trim();
                        }
                    }
                    else if (invoice.generalInvoiceInfo.templateCode != null && invoice.generalInvoiceInfo.templateCode.Length > 6)
                    {
                        invoice.generalInvoiceInfo.invoiceType = Template.Substring(0, 6).Trim();
                    }
                    else if (invoice.generalInvoiceInfo.templateCode != null && invoice.generalInvoiceInfo.templateCode.Length == 5)
                    {
                        invoice.generalInvoiceInfo.invoiceType = Template.Substring(0, 1).Trim();
                    }
                    else
                    {
                        invoice.generalInvoiceInfo.invoiceType = Template.Substring(0, 1).Trim();
                    }

                    // The UUID built from RefKey is sent to the service and also later used as the
                    // key in the WHERE I = clause of the TrTab updates, so both must stay derived
                    // from the same value.
                    invoice.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["RefKey"].Value.ToString());
                    invoice.generalInvoiceInfo.invoiceSeries = Seri;

                    object docDate = RS.Fields["DocDate"].Value is DBNull ? null : RS.Fields["DocDate"].Value;
                    // V2 expects the issued date as the value from TotalMilliseconds, V1 the
                    // string from DateTimeStrVN; a null DocDate is passed through to either
                    // helper.
                    invoice.generalInvoiceInfo.invoiceIssuedDate = serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? TotalMilliseconds(docDate) : DateTimeStrVN(docDate);

                    invoice.generalInvoiceInfo.currencyCode = "VND";
                    invoice.generalInvoiceInfo.exchangeRate = "1";
                    invoice.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                    invoice.generalInvoiceInfo.adjustmentType = "1";

                    invoice.generalInvoiceInfo.paymentStatus = true;
                    invoice.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    invoice.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    invoice.generalInvoiceInfo.cusGetInvoiceRight = true;
                    invoice.generalInvoiceInfo.userName = "";
                    invoice.generalInvoiceInfo.validation = "0";



                    invoice.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                    invoice.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                    invoice.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                    invoice.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                    invoice.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                    invoice.buyerInfo.buyerBankName = RS.Fields["cusBankName"].Value is DBNull ? "" : RS.Fields["cusBankName"].Value.ToString();
                    invoice.buyerInfo.buyerBankAccount = RS.Fields["cusBankNo"].Value is DBNull ? "" : RS.Fields["cusBankNo"].Value.ToString();
                    // Dots are stripped from the phone number, so "090.123.456" becomes
                    // "090123456".
                    if (invoice.buyerInfo.buyerPhoneNumber.Contains("."))
                        invoice.buyerInfo.buyerPhoneNumber = invoice.buyerInfo.buyerPhoneNumber.Replace(".", "");
                    invoice.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();
                    // A blank buyer address sets buyerNotGetInvoice to 1; otherwise the field
                    // keeps its default.
                    if (string.IsNullOrEmpty(invoice.buyerInfo.buyerAddressLine)) invoice.buyerInfo.buyerNotGetInvoice = 1;


                    // The payments list is rebuilt on each row and holds one entry from PAYMETHOD.
                    paymentMethodName = new PaymentMethodName();
                    paymentMethodName.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    List<PaymentMethodName> Listpayment = new List<PaymentMethodName>();
                    Listpayment.Add(paymentMethodName);
                    invoice.payments = Listpayment;
                    // vat keeps only the current row's rate, so the single tax breakdown below
                    // carries the last row's percentage together with the whole group's totals.
                    vat = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;

                    // Totals are recomputed from the running sums on every row and rounded to
                    // whole units, so after the group's last row they reflect all of its lines.
                    invoice.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(SumAmountWithoutTax, 0);
                    invoice.summarizeInfo.totalAmountWithoutTax = Math.Round(SumAmountWithoutTax2, 0);
                    invoice.summarizeInfo.totalTaxAmount = Math.Round(TaxAmount, 0);
                    invoice.summarizeInfo.totalAmountWithTax = Math.Round(SumAmountWithTax, 0);

                    invoice.summarizeInfo.totalAmountAfterDiscount = Math.Round(SumAmountWithoutTax2, 0);
                    // A total that is not greater than zero, zero included, is converted from its
                    // absolute value and gets a fixed prefix in front of the words.
                    if (invoice.summarizeInfo.totalAmountWithTax > 0)
                        invoice.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(invoice.summarizeInfo.totalAmountWithTax.ToString());
                    else invoice.summarizeInfo.totalAmountWithTaxInWords = "Âm " + WebUtils.numberToWord((invoice.summarizeInfo.totalAmountWithTax * -1).ToString());

                    // One breakdown entry per invoice: taxable amount is the signed net sum and
                    // tax is the signed tax sum, both unrounded.
                    List<Model.TaxBreakdowns> ListTaxBreak = new List<TaxBreakdowns>();
                    Model.TaxBreakdowns taxBreakDown = new TaxBreakdowns();
                    taxBreakDown.taxPercentage = vat;
                    taxBreakDown.taxableAmount = SumAmountWithoutTax2;
                    taxBreakDown.taxAmount = TaxAmount;
                    ListTaxBreak.Add(taxBreakDown);
                    invoice.taxBreakdowns = ListTaxBreak;
                    // The V1 metadata always holds the contract number and contract date entries;
                    // V2 starts instead from a copy of listMetadataAddon.
                    List<Model.Metadata> metadata = new List<Metadata>();
                    Model.Metadata contractNo = new Metadata();
                    contractNo.invoiceCustomFieldId = 963;
                    contractNo.keyTag = "contractNo";
                    contractNo.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();

                    contractNo.keyLabel = "Số hợp đồng";
                    contractNo.valueType = "text";
                    contractNo.isRequired = false;
                    contractNo.isSeller = false;
                    metadata.Add(contractNo);

                    Model.Metadata contractDate = new Metadata();
                    contractDate.invoiceCustomFieldId = 964;
                    contractDate.keyTag = "contractDate";
                    contractDate.keyLabel = "Ngày hợp đồng";
                    contractDate.valueType = "text";
                    contractDate.isRequired = false;
                    contractDate.isSeller = false;
                    try
                    {
                        // NGAYHD is cut at the first dot and parsed as a long before being turned
                        // into a date string and reformatted as dd/MM/yyyy. A null NGAYHD uses
                        // "0". Any parse failure is caught, which sets dateValue to 0 and leaves
                        // stringValue unset.
                        string contractDateText = "0";
                        if (RS.Fields["NGAYHD"].Value != DBNull.Value)
                            contractDateText = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];
                        contractDate.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(contractDateText))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        contractDate.dateValue = 0;
                    }

                    metadata.Add(contractDate);
                    // The List constructor copies the elements into a new list, so adding the
                    // number plate below does not change listMetadataAddon itself.
                    List<Model.Metadata> metadataV2 = new List<Metadata>(listMetadataAddon);
                    if (isGetNumberPlate || isGetNumberPlateMisa)
                    {
                        // số xe của customer
                        try
                        {
                            Model.Metadata numberPlate = new Metadata();
                            // The key tag depends on which setting is on; when both are on,
                            // "LicensePlates" wins. A missing numberPlate column throws here and
                            // is only written to the console, so the plate is left out.
                            numberPlate.keyTag = isGetNumberPlate ? "LicensePlates" : "CustomField2";
                            numberPlate.invoiceCustomFieldId = 964;
                            numberPlate.stringValue = RS.Fields["numberPlate"].Value is DBNull ? "" : RS.Fields["numberPlate"].Value.ToString();
                            numberPlate.keyLabel = "Biển số xe";
                            numberPlate.valueType = "text";
                            numberPlate.isRequired = false;
                            numberPlate.isSeller = false;

                            // The plate entry joins the V1 list or the V2 list, never both,
                            // matching which list is assigned to invoice.metadata below.
                            if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                            {
                                metadata.Add(numberPlate);
                            }
                            if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                            {
                                metadataV2.Add(numberPlate);
                            }
                        }
                        catch (Exception w)
                        {
                            System.Console.WriteLine(w);
                        }

                    }

                    if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                    {
                        invoice.metadata = metadata;
                    }
                    if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                    {
                        invoice.metadata = metadataV2;
                    }
                    // After the advance, the next row is checked to decide whether the current
                    // invoice is complete.
                    RS.MoveNext();

                    if (!RS.EOF)
                    {

                        string TransactionID = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                        // A new RefKey closes the current invoice: its items are attached, it is
                        // added to the list, and the sums, line counter and item list are reset
                        // for the next group.
                        if (TransactionID_Old != TransactionID)
                        {
                            invoice.itemInfo = ListItem;
                            listInvoice.Add(invoice);
                            TransactionID_Old = TransactionID;
                            invoice = new InvoiceInfo();
                            SumAmountWithoutTax = 0;
                            SumAmountWithoutTax2 = 0;
                            TaxAmount = 0;
                            SumAmountWithTax = 0;
                            lineNumber = 0;

                            ListItem = new List<ItemInfo>();
                        }
                    }
                    else
                    {
                        // At the end of the data the last open invoice is attached and added, so
                        // every group, including a single-row one, lands in listInvoice.
                        invoice.itemInfo = ListItem;
                        listInvoice.Add(invoice);
                    }
                }
                inv.commonInvoiceInputs = listInvoice;

                // Closed here because RS is reused as the recordset argument of the SQLExec calls
                // further down.
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
                System.Console.WriteLine(JsonConvert.SerializeObject(inv, Formatting.Indented));
                if (inv.commonInvoiceInputs.Count > 0)
                {
                    string dataPass = "";
                    if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                    {
                        // V1 sends user:password base64-encoded as the authorization data.
                        dataPass = CreateRequest.Base64Encode(user + ":" + password);
                    }
                    else
                    {
                        // V2 first exchanges the credentials for a token. Any failure there,
                        // including an unparsable response, is logged with the user name and
                        // endpoint and rethrown as a generic exception, so nothing is posted.
                        string accountData = "{\"username\":\"" + user + "\",\"password\":\"" + password + "\"}";
                        try
                        {
                            string message = CreateRequest.webRequestgetToken(endPointToken, accountData, timeOut, ref resultMsg);
                            Log.AppendLine("Msg Token: [" + message + "]" + resultMsg);
                            responseGetAccessToken responeToken = JsonConvert.DeserializeObject<responseGetAccessToken>(message);
                            dataPass = "access_token=" + responeToken.access_token;
                        }
                        catch (Exception eToken)
                        {
                            Log.AppendLine("Có lỗi xảy ra khi lấy Token (" + endPointToken + "): " + user + " [" + eToken.Message + "]");
                            throw new Exception("Có lỗi xảy ra khi lấy Token. Kiểm tra lại tài khoản đăng nhập");
                        }
                    }

                    string type = "application/json";
                    Log.AppendLine("URL: " + endPointPublish);
                    Log.AppendLine("User: " + user);
                    // The password and header are masked in the log; the user name and payload are
                    // written in clear.
                    Log.AppendLine("Pass: ******");
                    Log.AppendLine("Head: ******");
                    Log.AppendLine("Data: " + JsonConvert.SerializeObject(inv.commonInvoiceInputs[0]));
                    // Only the first grouped invoice is serialized and posted, even when the query
                    // produced several groups.
                    res = CreateRequest.webRequest(endPointPublish, JsonConvert.SerializeObject(inv.commonInvoiceInputs[0]), dataPass, "POST", type, timeOut, ref resultMsg, serviceVersion);
                    Log.AppendLine("Msg Create: " + resultMsg);
                    Log.AppendLine("Response: " + res);
                    System.Console.WriteLine("result " + res);
                    // checkReTry becomes true only when the response parses and its first result
                    // has a reservationCode without "ERR". The branch below then runs only if the
                    // raw response text still contains "ERR" elsewhere. Any parse failure leaves
                    // the flag false and falls through to normal handling.
                    bool checkReTry = false;
                    try
                    {
                        ResponsePushTT78 ketquaPush = null;
                        ketquaPush = JsonConvert.DeserializeObject<ResponsePushTT78>(res);
                        string ketqua = ketquaPush.result[0].reservationCode.ToString();
                        if (ketqua != null && !ketqua.Contains("ERR"))
                        {
                            checkReTry = true;
                        }
                    }
                    catch
                    {

                    }
                    if (checkReTry && res.Contains("ERR"))
                    {
                        returnMsg = "false";
                        // This path uses fixed error code 11 and status 3, clears U5, and returns
                        // early without the normal Response parsing.
                        ercode = 11;
                        string seriInv = inv.commonInvoiceInputs[0].generalInvoiceInfo.invoiceSeries;
                        string template1 = inv.commonInvoiceInputs[0].generalInvoiceInfo.templateCode;
                        string idChungTu = inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                        invstatus = 3;
                        System.Console.WriteLine("transactionUuid " + idChungTu);
                        sqlUpdateTrtab = "Update " + TrTab + " Set U4 =" + invstatus.ToString() + ", i11 = '" + SqlText(seriInv) + "',U5 = null Where I = " + SqlNumber(idChungTu);
                        long errorRecordId = 0;
                        if (sqlUpdateTrtab != "")
                        {
                            try
                            {
                                bool execFlag = true;
                                string execArg1 = "";
                                string execArg2 = "";
                                string execOp = "U";
                                long execKey = errorRecordId;
                                databasesys.SQLExec(ref RS, ref sqlUpdateTrtab, ref execFlag, ref execArg1, ref execArg2, ref TrTab, ref execKey, ref execOp);
                            }
                            catch (Exception rsex)
                            {
                                Log.AppendLine(rsex.ToString());
                            }
                        }

                        try
                        {
                            // The invoice number is stored as the literal text 'null' here, and
                            // the raw response is kept as the remark.
                            sqlUpdateTrtab = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + invstatus.ToString() + "," + SqlNumber(inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid) + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + SqlText(res) + "',2," + COMPANY + "," + POS + ",'I'," + U + "," + localsetting.SQLgetDate().ToString() + ")";
                            bool execFlag = true;
                            string execArg1 = "";
                            string execArg2 = "";
                            string execOp = "I";
                            string logTable = "EINVLog";
                            long execKey = -1;
                            databasesys.SQLExec(ref RS, ref sqlUpdateTrtab, ref execFlag, ref execArg1, ref execArg2, ref logTable, ref execKey, ref execOp);
                        }
                        catch (Exception rsex)
                        {
                            Log.AppendLine(rsex.ToString());
                        }

                        // The early result has six leading separators, then "false", the code 11
                        // and the raw response, so callers can split it on "||" the same way as
                        // the other results.
                        return "||||||" + returnMsg + "||" + ercode.ToString() + "||" + res + "||";
                    }
                    rInvPushResult = JsonConvert.DeserializeObject<Response>(res);
                    // res is cleared after parsing, so the normal result string never contains the
                    // raw response.
                    res = "";

                    // CheckError also sets ercode through its out parameter; the value it sets
                    // here is the one used to pick the failure branch below.
                    resultMsg = inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + CheckError(rInvPushResult, out ercode);

                    System.Console.WriteLine("resultEX " + resultMsg);
                    string VATinvoiceDate = inv.commonInvoiceInputs[0].generalInvoiceInfo.invoiceIssuedDate;
                    string Note = inv.commonInvoiceInputs[0].generalInvoiceInfo.invoiceNote;
                    string templateCode = inv.commonInvoiceInputs[0].generalInvoiceInfo.templateCode;
                    string invoiceSeries = inv.commonInvoiceInputs[0].generalInvoiceInfo.invoiceSeries.Trim();
                    // The issue date stored in i5 comes from localsetting's current date-time, not
                    // from invoiceIssuedDate.
                    string InvDate = localsetting.AyDateTime();
                    long VATIssueDate = localsetting.DateTimeParse(ref InvDate);
                    string invNumber = "";

                    // An empty errorCode counts as success.
                    if (string.IsNullOrEmpty(rInvPushResult.errorCode))
                    {
                        // The series is re-read from the left of the returned invoice number,
                        // using the length of the series that was sent, and the remainder is the
                        // number. For series "AB12" and invoiceNo "AB120000007", this gives series
                        // "AB12" and number "0000007".
                        invoiceSeries = Strings.Left(rInvPushResult.result.invoiceNo, invoiceSeries.Length);
                        string checkSignValue = "true";
                        invNumber = rInvPushResult.result.invoiceNo.Replace(invoiceSeries, "");

                        Log.AppendLine("InvNumber " + invNumber);
                        Log.AppendLine("invoiceSeries " + invoice.generalInvoiceInfo.invoiceSeries);

                        string reservationCode = rInvPushResult.result.reservationCode;
                        int paymentType = 0;
                        switch (inv.commonInvoiceInputs[0].payments[0].paymentMethodName)
                        {
                            case "TM":
                                paymentType = 1; break;
                            case "CK":
                                paymentType = 2; break;
                            case "TM/CK":
                                paymentType = 3; break;
                            case "PHIEU":
                                paymentType = 4; break;
                            case "KHAC":
                                paymentType = 9; break;
                            default:
                                paymentType = 0; break;
                        }
                        invstatus = 0;
                        // Success writes status 0, the note, issue date, series, number and
                        // reservation code back to the source row located by the transaction UUID.
                        sqlUpdateTrtab = "Update " + TrTab + " Set U4 = " + invstatus.ToString() + ", i2 =" + SqlNumber(Note) + ", i5 =" + VATIssueDate.ToString() + ", i11 ='" + SqlText(invoiceSeries) + "', i12 ='" + SqlText(invNumber) + "', U5 ='" + SqlText(reservationCode) + "' Where I = " + SqlNumber(inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid);
                        // CheckError is called a second time inside this concatenation, so ercode
                        // may be reassigned before the EINVLog insert below uses it.
                        returnMsg = returnMsg + reservationCode + "||" + invNumber + "||||" + checkSignValue + "||" + ercode.ToString() + "||" + CheckError(rInvPushResult, out ercode) + "||" + reservationCode;
                        rInvPushResult.errorCode = "OK";
                    }
                    else
                    {
                        string checkSignValue = "false";
                        // Error codes 4 and 5 are stored directly as the U4 status; every other
                        // error stores status 3. In both cases U5 is set to null and the result
                        // carries empty reservation and number fields with "false" as the sign
                        // value.
                        if (ercode == 4 || ercode == 5)
                        {
                            rInvPushResult.result = new Result();

                            sqlUpdateTrtab = "Update " + TrTab + " Set U4 = " + ercode.ToString() + ", i11 = '" + SqlText(invoiceSeries) + "', U5 = null Where I = " + SqlNumber(inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid);
                            returnMsg = returnMsg + "||||||" + checkSignValue + "||" + ercode.ToString() + "||" + CheckError(rInvPushResult, out ercode) + "||";
                        }
                        else
                        {
                            invstatus = 3;
                            rInvPushResult.result = new Result();
                            sqlUpdateTrtab = "Update " + TrTab + " Set U4 =" + invstatus.ToString() + ", i11 = '" + SqlText(invoiceSeries) + "', U5 = null Where I = " + SqlNumber(inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid);
                            returnMsg = returnMsg + "||||||" + checkSignValue + "||" + ercode.ToString() + "||" + CheckError(rInvPushResult, out ercode) + "||";
                        }
                    }
                    long h = 0;
                    // Update failures are only logged, so the EINVLog insert still runs whatever
                    // happens to the TrTab update.
                    if (sqlUpdateTrtab != "")
                    {
                        try
                        {
                            bool execFlag = true;
                            string execArg1 = "";
                            string execArg2 = "";
                            string execOp = "U";
                            long execKey = h;
                            databasesys.SQLExec(ref RS, ref sqlUpdateTrtab, ref execFlag, ref execArg1, ref execArg2, ref TrTab, ref execKey, ref execOp);
                        }
                        catch (Exception rsex)
                        {
                            Log.AppendLine(rsex.ToString());
                        }
                    }

                    try
                    {
                        // On failure invNumber is still empty, so the log row gets an empty
                        // invoice number; the remark holds the same string this method returns,
                        // and the N prefix keeps it as Unicode text.
                        sqlUpdateTrtab = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + SqlText(invNumber) + "'," + invstatus.ToString() + "," + SqlNumber(inv.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid) + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + SqlText(returnMsg) + "',2," + COMPANY + "," + POS + ",'I'," + U + "," + localsetting.SQLgetDate().ToString() + ")";
                        bool execFlag = true;
                        string execArg1 = "";
                        string execArg2 = "";
                        string execOp = "I";
                        string logTable = "EINVLog";
                        long execKey = -1;
                        databasesys.SQLExec(ref RS, ref sqlUpdateTrtab, ref execFlag, ref execArg1, ref execArg2, ref logTable, ref execKey, ref execOp);
                    }
                    catch (Exception rsex)
                    {
                        Log.AppendLine(rsex.ToString());
                    }

                }
            }
            else
            {
                // Raised when the query returns no rows; nothing is sent or logged in that case.
                throw new Exception("Chứng từ không tồn tại");
            }
            return returnMsg;
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a quoted SQL literal, for example
        /// "a'b" becomes "a''b"; null stays null.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// A value that parses as an invariant-culture decimal is returned unchanged and unquoted,
        /// for example "123" or "1.5E3". Anything else is quoted with its quotes doubled, so "12a"
        /// becomes "'12a'" and null becomes "''".
        /// </summary>
        private static string SqlNumber(string value)
        {
            decimal number;
            if (value != null && decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
            {
                return value;
            }
            return "'" + SqlText(value ?? "") + "'";
        }
    }
}
