namespace SInvoice
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using Microsoft.VisualBasic;
    using System;
    using System.Collections.Generic;
    using System.Text;

    using System.Globalization;
    using System.Security.Cryptography.X509Certificates;
    using System.Web;

    using ADODB;
    using BOSL;
    using System.Linq;
    using System.IO.Compression;
    using SInvoice.Utilities;
    using SInvoice.Model;

    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// Doubles each single quote so the text can sit inside a '...' literal in the SQL built
        /// below, so it's becomes it''s. A null value gives an empty string, and no other character
        /// is changed.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }


        /// <summary>
        /// Returns ||-separated fields. On success they are the reservation code, the invoice
        /// number, an empty field, "true", the result code, CheckError's message and the
        /// reservation code again. Failures leave the first three fields empty and put "false" in
        /// the fourth, or "88" when building the invoice failed. An empty string comes back when
        /// the query yields no rows or cannot be opened. RS and RS1 are opened here, so they must
        /// not already be open.
        /// </summary>
        public string CreateInvoiceViettelUseIDLog(string sqlCommand, string TrTab, string Template, string Seri, System.Text.StringBuilder Log)
        {

            // A non-blank digit count replaces digitNumber, which sets the decimals quantities are
            // rounded to below. This parse runs before the try block, so a non-numeric value
            // throws straight to the caller instead of being logged.
            string field = Utils.getDigitNumber(RS);
            if (!string.IsNullOrEmpty(field.Trim()))
            {
                this.digitNumber = int.Parse(field);
            }
            // These two flags decide whether every invoice gets a number-plate metadata entry, and
            // which key tag that entry carries.
            bool valueisgetNumberPlate = Utils.isGetNumberPlate(RS);
            bool valueisNumberPlateMisa = Utils.isGetNumberPlateMisa(RS);
            string result = "";
            string resultEX = "";
            string sql = "";
            string exceptionn = "";
            string invNo = "";
            // Stays -100 unless a branch below sets it. The 4/5 failure branch leaves it alone, so
            // its EINVLog row gets invstatus -100.
            int errorEINV = -100;
            Model.CreateInvoiceOutput createInvoiceOutput = new Model.CreateInvoiceOutput();
            Model.Response res = new Model.Response();
            Model.CommonInvoiceInput invoices = new SInvoice.Model.CommonInvoiceInput();
            long resultCode = -1;

            // The raw query goes to both the log and the console before it runs.
            Log.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " sqlCommand " + sqlCommand + " \r\n ");
            System.Console.WriteLine("sqlCommand" + sqlCommand);
            try
            {
                // If the open fails, the outer catch only logs the error, so the method returns an
                // empty string.
                this.RS.Open(sqlCommand, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);

                string invID = "0";
                // Kept apart from currentRefKey because a DBNull RefKey is "" here but "0" there.
                // This value feeds the error update in the inner catch, and that update only marks
                // the first group.
                string firstRefKey = "";
                decimal TaxRate;
                if (!RS.EOF)
                {

                    // Any exception while building or sending ends in the catch below. Causes
                    // include bad casts, missing columns and a rethrown token-update error. That
                    // catch marks the first RefKey's row with U4 = 3 and returns the 88 string.
                    try
                    {
                        // currentRefKey names the group being filled and is compared with the next
                        // row's RefKey after each MoveNext.
                        string currentRefKey = ((RS.Fields["RefKey"].Value is DBNull) ? "0" : RS.Fields["RefKey"].Value.ToString());
                        firstRefKey = (RS.Fields["RefKey"].Value is DBNull) ? "" : RS.Fields["RefKey"].Value.ToString();
                        // Running totals for the current group, reset to zero when a new RefKey
                        // begins.
                        decimal sumOfTotalLineAmountWithoutTax = 0;
                        decimal totalAmountWithoutTax = 0;
                        decimal totalTaxAmount = 0;
                        decimal totalAmountWithTax = 0;
                        PaymentMethodName paymentMethodName = new PaymentMethodName();
                        // rowNumber restarts for each invoice, so the first item of every group
                        // gets lineNumber 1.
                        int rowNumber = 0;

                        List<ItemInfo> listItems = new List<ItemInfo>();
                        InvoiceInfo invoice = new InvoiceInfo();
                        List<InvoiceInfo> listInvoices = new List<InvoiceInfo>();

                        // Rows must arrive grouped by RefKey. Each row adds one item, and a new
                        // invoice starts only when the next row's RefKey differs, so a key that
                        // reappears later becomes a separate invoice. Header, buyer, payment,
                        // metadata and fuel data are rewritten on every row, so the last row of a
                        // group decides them.
                        while (!RS.EOF)
                        {
                            ++rowNumber;
                            ItemInfo item = new ItemInfo
                            {
                                lineNumber = rowNumber,
                                selection = 1
                            };
                            try
                            {
                                // DBNull gives 1. A non-numeric Selection is swallowed, keeping
                                // the default of 1 set in the initializer.
                                item.selection = (RS.Fields["Selection"].Value is DBNull) ? 1 : int.Parse(RS.Fields["Selection"].Value.ToString());
                            }
                            catch (Exception) { }
                            item.itemCode = (RS.Fields["PCode"].Value is DBNull) ? "" : RS.Fields["PCode"].Value.ToString();
                            item.itemName = (RS.Fields["PName"].Value is DBNull) ? "" : RS.Fields["PName"].Value.ToString();
                            item.unitName = (RS.Fields["PUnit"].Value is DBNull) ? "" : RS.Fields["PUnit"].Value.ToString();
                            // Price keeps 4 decimals and quantity keeps digitNumber decimals,
                            // while the amount columns are taken as stored. The direct decimal
                            // casts throw if the provider returns another numeric type, which
                            // lands in the inner catch.
                            item.unitPrice = Math.Round((RS.Fields["PPrice"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PPrice"].Value), 4);
                            item.quantity = Math.Round((RS.Fields["PQty"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PQty"].Value), this.digitNumber);
                            item.taxPercentage = (RS.Fields["VatPerc"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["VatPerc"].Value);
                            item.itemTotalAmountWithoutTax = (RS.Fields["PAmount"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PAmount"].Value);
                            item.taxAmount = (RS.Fields["PVat"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PVat"].Value);
                            // Both the discount amount and the after-discount amount are filled
                            // from PAmount, the same value as the pre-tax line total.
                            item.discountAmountWithoutTax = (RS.Fields["PAmount"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PAmount"].Value);
                            item.itemTotalAmountWithTax = (RS.Fields["PTotal"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PTotal"].Value);
                            item.itemTotalAmountAfterDiscount = (RS.Fields["PAmount"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["PAmount"].Value);
                            // Only a negative PTotal marks a line as decreasing; zero counts as
                            // increasing.
                            item.isIncreaseItem = (item.itemTotalAmountWithTax < decimal.Zero) ? false : true;

                            // A PDir below zero makes the row count against the totals. For
                            // example, PAmount 100 with PDir 1 and PAmount 30 with PDir -1 give
                            // totalAmountWithoutTax 70. sumOfTotalLineAmountWithoutTax skips the
                            // negative row and stays 100. The (int) cast throws on DBNull or on a
                            // non-int column.
                            totalTaxAmount += ((int)RS.Fields["PDir"].Value < 0) ? 0-item.taxAmount : item.taxAmount;
                            sumOfTotalLineAmountWithoutTax += ((int)RS.Fields["PDir"].Value < 0) ? decimal.Zero : item.itemTotalAmountWithoutTax;
                            totalAmountWithoutTax += ((int)RS.Fields["PDir"].Value < 0) ? 0-item.itemTotalAmountWithoutTax : item.itemTotalAmountWithoutTax;
                            totalAmountWithTax += ((int)RS.Fields["PDir"].Value < 0) ? 0-item.itemTotalAmountWithTax : item.itemTotalAmountWithTax;

                            listItems.Add(item);

                            // invID and invNo are overwritten on every row, so after the loop they
                            // hold the last row's values. invNo also drives the sale-log lookup
                            // below.
                            invID = ((RS.Fields["InvID"].Value is DBNull) ? "0" : RS.Fields["InvID"].Value.ToString());

                            invNo = (RS.Fields["DocNo"].Value is DBNull) ? "0" : RS.Fields["DocNo"].Value.ToString();

                            // invoiceType comes from Template. Under V2 it is the text before the
                            // first '/', so "AB/12" gives "AB", or the first character when there
                            // is no '/'. Otherwise a template longer than 6 characters gives its
                            // first 6 and one of exactly 5 gives its first character. Any other
                            // length leaves invoiceType unset. An empty Template under V2 makes
                            // Substring throw.
                            invoice.generalInvoiceInfo.templateCode = Template;
                            if (invoice.generalInvoiceInfo.templateCode != null && serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                            {
                                int idx = Template.IndexOf("/");
                                if (idx != -1)
                                {
                                    invoice.generalInvoiceInfo.invoiceType = Template.Substring(0, idx);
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
                            // transactionUuid is derived from RefKey and later goes unquoted into
                            // every "Where I =" clause, so it also serves as the key of the TrTab
                            // row being updated.
                            invoice.generalInvoiceInfo.transactionUuid = GenerateUUID(((RS.Fields["RefKey"].Value is DBNull) ? "" : RS.Fields["RefKey"].Value.ToString()));
                            invoice.generalInvoiceInfo.invoiceSeries = Seri;
                            object val = (RS.Fields["DocDate"].Value is DBNull) ? null : RS.Fields["DocDate"].Value;
                            // V2 sends the document date through TotalMilliseconds and V1 through
                            // DateTimeStrVN. A DBNull date passes null to either one.
                            invoice.generalInvoiceInfo.invoiceIssuedDate = (serviceVersion == VIETTEL_SERVICE_VERSION.V2) ? TotalMilliseconds(val) : DateTimeStrVN(val);
                            invoice.generalInvoiceInfo.currencyCode = "VND";
                            invoice.generalInvoiceInfo.exchangeRate = "1";
                            // invoiceNote carries the raw DocDate text. After a successful post it
                            // is written to column i2 through SqlNumber.
                            invoice.generalInvoiceInfo.invoiceNote = (RS.Fields["DocDate"].Value is DBNull) ? "" : RS.Fields["DocDate"].Value.ToString();
                            invoice.generalInvoiceInfo.adjustmentType = "1";
                            invoice.generalInvoiceInfo.paymentStatus = true;
                            // PAYMETHOD fills both payment fields here and the single payments
                            // entry below. Its text is later matched against fixed codes after
                            // success.
                            invoice.generalInvoiceInfo.paymentType = (RS.Fields["PAYMETHOD"].Value is DBNull) ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            invoice.generalInvoiceInfo.paymentTypeName = (RS.Fields["PAYMETHOD"].Value is DBNull) ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            invoice.generalInvoiceInfo.cusGetInvoiceRight = true;
                            invoice.generalInvoiceInfo.userName = "";
                            invoice.generalInvoiceInfo.validation = "0";

                            invoice.buyerInfo.buyerName = (RS.Fields["Buyer"].Value is DBNull) ? "" : RS.Fields["Buyer"].Value.ToString();
                            invoice.buyerInfo.buyerLegalName = (RS.Fields["CusName"].Value is DBNull) ? "" : RS.Fields["CusName"].Value.ToString();
                            invoice.buyerInfo.buyerTaxCode = (RS.Fields["CusTaxCode"].Value is DBNull) ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                            invoice.buyerInfo.buyerAddressLine = (RS.Fields["CusAddr"].Value is DBNull) ? "" : RS.Fields["CusAddr"].Value.ToString();
                            invoice.buyerInfo.buyerPhoneNumber = (RS.Fields["CusPhone"].Value is DBNull) ? "" : RS.Fields["CusPhone"].Value.ToString();
                            invoice.buyerInfo.buyerBankName = (RS.Fields["cusBankName"].Value is DBNull) ? "" : RS.Fields["cusBankName"].Value.ToString();
                            invoice.buyerInfo.buyerBankAccount = (RS.Fields["cusBankNo"].Value is DBNull) ? "" : RS.Fields["cusBankNo"].Value.ToString();
                            if (invoice.buyerInfo.buyerPhoneNumber.Contains("."))
                                invoice.buyerInfo.buyerPhoneNumber = invoice.buyerInfo.buyerPhoneNumber.Replace(".", "");
                            invoice.buyerInfo.buyerEmail = (RS.Fields["CusEmail"].Value is DBNull) ? "" : RS.Fields["CusEmail"].Value.ToString(); ;
                            // An empty address sets buyerNotGetInvoice to 1. Nothing resets it
                            // within the group, so one such row is enough to set it for the whole
                            // invoice.
                            if (string.IsNullOrEmpty(invoice.buyerInfo.buyerAddressLine))
                                invoice.buyerInfo.buyerNotGetInvoice = 1;

                            paymentMethodName = new PaymentMethodName();
                            paymentMethodName.paymentMethodName = (RS.Fields["PAYMETHOD"].Value is DBNull) ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            List<PaymentMethodName> payments = new List<PaymentMethodName>();
                            payments.Add(paymentMethodName);
                            invoice.payments = payments;
                            // TaxRate is read on every row, so the single breakdown carries the
                            // last row's VAT percentage even when a group mixes rates.
                            TaxRate = (RS.Fields["VatPerc"].Value is DBNull) ? decimal.Zero : ((decimal)RS.Fields["VatPerc"].Value);
                            // The summary totals are rounded to whole units with Math.Round's
                            // default to-even rule, so 2.5 becomes 2 and 3.5 becomes 4. The tax
                            // breakdown below uses the unrounded running totals.
                            // totalAmountAfterDiscount repeats totalAmountWithoutTax.
                            invoice.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sumOfTotalLineAmountWithoutTax, 0);
                            invoice.summarizeInfo.totalAmountWithoutTax = Math.Round(totalAmountWithoutTax, 0);
                            invoice.summarizeInfo.totalTaxAmount = Math.Round(totalTaxAmount, 0);
                            invoice.summarizeInfo.totalAmountWithTax = Math.Round(totalAmountWithTax, 0);
                            invoice.summarizeInfo.totalAmountAfterDiscount = Math.Round(totalAmountWithoutTax, 0);                     
                            // Each of the three flags is false only when its rounded total is
                            // negative.
                            invoice.summarizeInfo.isTotalAmountPos = (invoice.summarizeInfo.totalAmountWithTax < decimal.Zero) ? false : true;
                            invoice.summarizeInfo.isTotalTaxAmountPos = (invoice.summarizeInfo.totalTaxAmount < decimal.Zero) ? false : true;
                            invoice.summarizeInfo.isTotalAmtWithoutTaxPos = (invoice.summarizeInfo.totalAmountWithoutTax < decimal.Zero) ? false : true;

                            
                            // Positive totals are spelled out directly. Zero and negative totals
                            // take the else branch, which spells out the value times -1 after the
                            // "Âm " prefix, so a zero total also gets the prefix.
                            if (invoice.summarizeInfo.totalAmountWithTax > decimal.Zero)
                                invoice.summarizeInfo.totalAmountWithTaxInWords = Utilities.WebUtils.numberToWord(invoice.summarizeInfo.totalAmountWithTax.ToString());
                            else
                                invoice.summarizeInfo.totalAmountWithTaxInWords = "Âm " + Utilities.WebUtils.numberToWord((invoice.summarizeInfo.totalAmountWithTax * decimal.MinusOne).ToString());


                            // One breakdown entry covers the whole invoice, whatever rates its
                            // lines carry.
                            List<TaxBreakdowns> taxbreakdowns = new List<TaxBreakdowns>();
                            TaxBreakdowns taxbreakdown = new TaxBreakdowns();
                            taxbreakdown.taxPercentage = TaxRate;
                            taxbreakdown.taxableAmount = totalAmountWithoutTax;
                            taxbreakdown.taxAmount = totalTaxAmount;

                            taxbreakdowns.Add(taxbreakdown);
                            invoice.taxBreakdowns = taxbreakdowns;

                            List<Metadata> metadata = new List<Metadata>();
                            // A fresh copy of listMetadataAddon is made on every row, so adding
                            // the plate to it never changes the shared field or piles up plates.
                            List<Metadata> metadataV2 = new List<Metadata>(listMetadataAddon);
                            Metadata contractNo = new Metadata();
                            // The custom field ids 963 and 964, the key tags and the labels are
                            // sent as they stand. The plate entry below reuses 964.
                            contractNo.invoiceCustomFieldId = 963;
                            contractNo.keyTag = "contractNo";
                            contractNo.keyLabel = "Số hợp đồng";
                            contractNo.valueType = "text";
                            contractNo.isRequired = false;
                            contractNo.isSeller = false;
                            contractNo.stringValue = (RS.Fields["SOHD"].Value is DBNull) ? "" : RS.Fields["SOHD"].Value.ToString();
                            metadata.Add(contractNo);
                            Metadata contractDate = new Metadata();
                            contractDate.invoiceCustomFieldId = 964;
                            contractDate.keyTag = "contractDate";
                            contractDate.keyLabel = "Ngày hợp đồng";
                            contractDate.valueType = "text";
                            contractDate.isRequired = false;
                            contractDate.isSeller = false;
                            // NGAYHD is read as a number. Any fraction after '.' is cut off, the
                            // integer goes through DateTimeStrVN, and the text is re-parsed with
                            // DateTime.Parse under the current culture and formatted as
                            // dd/MM/yyyy. DBNull feeds 0. Any failure sets dateValue to 0 and
                            // leaves stringValue unset.
                            try
                            {
                                string lstrDateTime = "0";
                                if (!(RS.Fields["NGAYHD"].Value is DBNull))
                                    lstrDateTime = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];

                                contractDate.stringValue = System.DateTime.Parse(DateTimeStrVN(long.Parse(lstrDateTime))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                            }
                            catch (Exception)
                            {
                                contractDate.dateValue = 0;
                            }

                            metadata.Add(contractDate);

                            // The plate entry needs a numberPlate column. If reading it throws,
                            // the error goes only to the console and the invoice is sent without a
                            // plate.
                            if (valueisgetNumberPlate || valueisNumberPlateMisa)
                            {
                                try
                                {
                                    Metadata numberPlate = new Metadata();
                                    numberPlate.invoiceCustomFieldId = 964;
                                    // When both flags are set, valueisgetNumberPlate wins the key
                                    // tag.
                                    numberPlate.keyTag = valueisgetNumberPlate ? "LicensePlates" : "CustomField2";
                                    numberPlate.keyLabel = "Biển số xe";
                                    numberPlate.valueType = "text";
                                    numberPlate.isRequired = false;
                                    numberPlate.isSeller = false;
                                    numberPlate.stringValue = (RS.Fields["numberPlate"].Value is DBNull) ? "" : RS.Fields["numberPlate"].Value.ToString();

                                    // V1 keeps the plate in the per-invoice metadata list. V2 adds
                                    // it to a per-row copy of the listMetadataAddon field, which is
                                    // then used as the whole metadata list on the next lines.
                                    if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                                    {
                                        metadata.Add(numberPlate);
                                    }
                                    if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                                    {
                                        metadataV2.Add(numberPlate);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    System.Console.WriteLine(ex);
                                }

                            }

                            // V1 sends the two contract entries plus the optional plate. V2 sends
                            // only the addon copy plus the optional plate, without the contract
                            // entries.
                            if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                            {
                                invoice.metadata = metadata;
                            }
                            if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                            {
                                invoice.metadata = metadataV2;
                            }
                            Log.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Set dữ liệu hóa đơn thành công \r\n ");

                            // Sale logs are linked through ZaltalioRefID = DocNo. SqlNumber makes
                            // DocNo enter the query as a number, and a non-numeric DocNo throws,
                            // so the invoice is not built. A DBNull DocNo becomes "0" and matches
                            // ZaltalioRefID 0.
                            if (invNo != null && invNo.Length > 0)
                            {
                                // The lookup runs again for every row of the group and replaces
                                // invoice.fuelReading each time, so the last row's DocNo decides
                                // the readings.
                                List<FuelReading> fuelReadings = new List<FuelReading>();

                                // Pump and product names come from left joins, so a log without a
                                // matching PUMP or v_Pa row still yields a reading, with empty
                                // codes and names.
                                RS1.Open(" Select LogId As idLog, PUMP.C As pumpCode, PUMP.N As pumpName, v_Pa.C As productCode, v_Pa.N As productName, " +
                                    " RetQty As qtyLog, SalePrice As priceLog, StartTime As startDate, EndTime As endDate, " +
                                    " ZaltalioRefID As batch, RetAmt As thanhTienLog " +
                                    " From SaleLog " +
                                    " Left Join PUMP On PUMP.I=SaleLog.Pump " +
                                    " Left join v_Pa On v_Pa.I=SaleLog.P " +
                                    " Where ZaltalioRefID= " + SqlNumber(invNo), Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                                // Each SaleLog row becomes one reading. DBNull text becomes "" and
                                // DBNull amounts become 0.
                                while (!RS1.EOF)
                                {
                                    FuelReading fuelReading = new FuelReading();
                                    fuelReading.idLog = (RS1.Fields["idLog"].Value is DBNull) ? "" : RS1.Fields["idLog"].Value.ToString();
                                    fuelReading.pumpCode = (RS1.Fields["pumpCode"].Value is DBNull) ? "" : RS1.Fields["pumpCode"].Value.ToString();
                                    fuelReading.pumpName = (RS1.Fields["pumpName"].Value is DBNull) ? "" : RS1.Fields["pumpName"].Value.ToString();
                                    fuelReading.productCode = (RS1.Fields["productCode"].Value is DBNull) ? "" : RS1.Fields["productCode"].Value.ToString();
                                    fuelReading.productName = (RS1.Fields["productName"].Value is DBNull) ? "" : RS1.Fields["productName"].Value.ToString();
                                    fuelReading.qtyLog = (RS1.Fields["qtyLog"].Value is DBNull) ? decimal.Zero : ((decimal)RS1.Fields["qtyLog"].Value);
                                    fuelReading.priceLog = (RS1.Fields["priceLog"].Value is DBNull) ? decimal.Zero : ((decimal)RS1.Fields["priceLog"].Value);
                                    // Start and end times go through DateTimeStrSecond and then
                                    // ViettelDateTimeV2, whichever service version is in use.
                                    fuelReading.startDate = (RS1.Fields["startDate"].Value is DBNull) ? "" : SInvoice.Utilities.Utils.ViettelDateTimeV2(SInvoice.Utilities.Utils.DateTimeStrSecond(RS1.Fields["startDate"].Value.ToString()));
                                    fuelReading.endDate = (RS1.Fields["endDate"].Value is DBNull) ? "" : SInvoice.Utilities.Utils.ViettelDateTimeV2(SInvoice.Utilities.Utils.DateTimeStrSecond(RS1.Fields["endDate"].Value.ToString()));
                                    fuelReading.batch = (RS1.Fields["batch"].Value is DBNull) ? "" : RS1.Fields["batch"].Value.ToString();
                                    fuelReading.thanhTienLog = (RS1.Fields["thanhTienLog"].Value is DBNull) ? decimal.Zero : ((decimal)RS1.Fields["thanhTienLog"].Value);

                                    fuelReadings.Add(fuelReading);


                                    RS1.MoveNext();
                                }
                                // RS1 is closed after each lookup so that the next row's Open can
                                // reuse it.
                                if (RS1.State != 0)
                                    RS1.Close();
                                invoice.fuelReading = fuelReadings;
                            }


                            // After the move, a different RefKey closes the current invoice. Its
                            // items are attached, it is stored, and the totals, line counter and
                            // item list restart. At end of data the last invoice is stored, so at
                            // least one invoice exists whenever the loop completes.
                            RS.MoveNext();
                            if (!RS.EOF)
                            {
                                string nextRefKey = ((RS.Fields["RefKey"].Value is DBNull) ? "0" : RS.Fields["RefKey"].Value.ToString());
                                if (currentRefKey != nextRefKey)
                                {
                                    invoice.itemInfo = listItems;
                                    listInvoices.Add(invoice);
                                    currentRefKey = nextRefKey;
                                    invoice = new InvoiceInfo();
                                    sumOfTotalLineAmountWithoutTax = decimal.Zero;
                                    totalAmountWithoutTax = decimal.Zero;
                                    totalTaxAmount = decimal.Zero;
                                    totalAmountWithTax = decimal.Zero;
                                    rowNumber = 0;
                                    listItems = new List<ItemInfo>();

                                }
                            }
                            else
                            {

                                invoice.itemInfo = listItems;
                                listInvoices.Add(invoice);
                            }
                        }
                        invoices.commonInvoiceInputs = listInvoices;
                        if (RS.State != 0)
                            RS.Close();


                        // The whole batch, every group included, is printed. Only
                        // commonInvoiceInputs[0] is posted and written back below.
                        System.Console.WriteLine(JsonConvert.SerializeObject(invoices, Formatting.Indented));
                        // This test holds whenever the loop completed, because the last group is
                        // stored at end of data.
                        if (invoices.commonInvoiceInputs.Count > 0)
                        {
                            // V1 uses Base64 of user:password. V2 first posts the credentials as
                            // JSON to endPointToken and then sends "access_token=" plus the
                            // returned token.
                            string auth = "";
                            if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                            {
                                auth = CreateRequest.Base64Encode(this.user + ":" + this.password);

                            }
                            else
                            {
                                string bodyGetToken = "{\"username\":\""+this.user+"\",\"password\":\""+ this.password + "\"}";
                                try
                                {
                                    // A reply that is not JSON makes DeserializeObject throw, and
                                    // a null reply object makes the access_token read throw. Both
                                    // cases go to the catch below.
                                    string respGetToken = CreateRequest.webRequestgetToken(endPointToken, bodyGetToken, timeOut, ref exceptionn);
                                    Log.AppendLine("Msg Token: ["+respGetToken+"]"+ exceptionn);
                                    responseGetAccessToken responseToken = JsonConvert.DeserializeObject<responseGetAccessToken>(respGetToken);

                                    auth = "access_token=" + responseToken.access_token;
                                }
                                catch (Exception ex)
                                {

                                    // A failed token request marks the first invoice's row with U4
                                    // = 3, clears i11 and U5, logs the error and carries on. The
                                    // post below then goes out with an empty auth value. If this
                                    // status update fails too, the rethrow reaches the inner catch
                                    // and the call returns the 88 string.
                                    sql = "Update " + TrTab + " Set U4 =3, i11 = '',U5 = null Where I = " + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "";
                                    long rowAffectedToken = 0;
                                    if (sql != "")
                                    {
                                        try
                                        {
                                            bool blnEventLog = true; string strEventMsg = ""; string strModule = ""; string pstrUpdFields = "U"; long rows = rowAffectedToken;
                                            BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref TrTab, ref rows, ref pstrUpdFields);
                                        }
                                        catch (Exception ex2)
                                        {
                                            Log.AppendLine("Có lỗi xảy ra khi update lỗi tạo" + ex2.ToString());
                                            throw new Exception("Có lỗi xảy ra khi update lỗi tạo" + ex2.ToString());
                                        }
                                    }
                                    Log.AppendLine("Có lỗi xảy ra khi lấy Token (" + endPointToken + "): " + this.user + " ["+ex.Message+"]");
                                }

                            }

                            // Password and auth value are masked in the log, but the request body
                            // is logged in full.
                            string headers = "application/json";
                            Log.AppendLine("serviceVersion: " + serviceVersion.ToString());
                            Log.AppendLine("URL: " + endPointPublish);
                            Log.AppendLine("User: " + user);
                            Log.AppendLine("Pass: ***");
                            Log.AppendLine("Head: " + (string.IsNullOrEmpty(auth) ? "" : "***"));
                            Log.AppendLine("Data: " + JsonConvert.SerializeObject(invoices.commonInvoiceInputs[0]));
                            // exceptionn is passed by ref and carries any transport message, which
                            // is logged next to the response.
                            result = CreateRequest.webRequest(endPointPublish, JsonConvert.SerializeObject(invoices.commonInvoiceInputs[0]), auth, "POST", headers, timeOut, ref exceptionn, serviceVersion);
                            
                            Log.AppendLine("Msg Create: " + exceptionn);
                            Log.AppendLine("Response: " + result);


                            System.Console.WriteLine("result: " + result);

                            // resultOfConnect is true only when the response parses as JSON and
                            // has a result.reservationCode without "ERR". A missing token makes
                            // ToString throw on null, and the empty catch leaves the flag false.
                            bool resultOfConnect = false;
                            try
                            {
                                var jsonresult = JsonConvert.DeserializeObject<JObject>(result);
                                string reservationCode = ((JToken)jsonresult).SelectToken("result.reservationCode").ToString();
                                if (reservationCode != null && !reservationCode.Contains("ERR"))
                                {
                                    resultOfConnect = true;
                                }
                            }
                            catch { }

                            // Both early branches require resultOfConnect, so they fire only when
                            // the reservation code looks valid but "ERR" or "UnAuthorize" appears
                            // elsewhere in the response text. Each branch sets U4 = 3, inserts an
                            // EINVLog row and returns code 11. This branch returns the raw
                            // response as the message.
                            if (resultOfConnect && result.Contains("ERR"))
                            {
                                resultEX = "false";
                                resultCode = 11;
                                string invoiceSeri = invoices.commonInvoiceInputs[0].generalInvoiceInfo.invoiceSeries;
                                string template = invoices.commonInvoiceInputs[0].generalInvoiceInfo.templateCode;
                                string transactionUuid = invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                                errorEINV = 3;
                                System.Console.WriteLine("transactionUuid " + transactionUuid);

                                // The series is quoted and escaped, while transactionUuid goes in
                                // unquoted as the row key.
                                sql = "Update " + TrTab + " Set U4 =" + errorEINV.ToString() + ", i11 = '" + EscapeSqlLiteral(invoiceSeri) + "',U5 = null Where I = " + transactionUuid + "";
                                long rowAffected1 = 0;
                                if (sql != "")
                                {
                                    try
                                    {
                                        bool blnEventLog = true; string strEventMsg = ""; string strModule = ""; string pstrUpdFields = "U"; long rows = rowAffected1;
                                        BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref TrTab, ref rows, ref pstrUpdFields);
                                    }
                                    catch (Exception ex2)
                                    {
                                        Log.AppendLine(ex2.ToString());
                                    }
                                }
                                try
                                {
                                    // invno is the text 'null', not SQL NULL, since no number was
                                    // issued. As in every EINVLog insert here, T is 2 and Op is
                                    // 'I'.
                                    sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) "
                                         + "Values('null'," + errorEINV.ToString() + "," + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ","
                                         + resultCode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + EscapeSqlLiteral(result) + "',2," + COMPANY.ToString() + ","
                                         + POS.ToString() + ",'I'," + U.ToString() + "," + localsetting.SQLgetDate().ToString() + ")";
                                    bool blnEventLog = true; string strEventMsg = ""; string strModule = "I"; string pstrTable = "EINVLog"; long pRows = -1;
                                    BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref pstrTable, ref pRows, ref strModule);
                                }
                                catch (Exception ex2)
                                {
                                    Log.AppendLine(ex2.ToString());
                                }
                                return "||||||" + resultEX + "||" + resultCode.ToString() + "||" + result + "||";
                            }
                            else if (resultOfConnect && result.Contains("UnAuthorize"))
                            {
                                resultEX = "false";
                                resultCode = 11;
                                string invoiceSeri = invoices.commonInvoiceInputs[0].generalInvoiceInfo.invoiceSeries;
                                string template = invoices.commonInvoiceInputs[0].generalInvoiceInfo.templateCode;
                                string transactionUuid = invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                                errorEINV = 3;
                                System.Console.WriteLine("transactionUuid " + transactionUuid);

                                sql = "Update " + TrTab + " Set U4 =" + errorEINV.ToString() + ", i11 = '" + EscapeSqlLiteral(invoiceSeri) + "',U5 = null Where I = " + transactionUuid + "";
                                long rowAffected1 = 0;
                                if (sql != "")
                                {
                                    try
                                    {
                                        bool blnEventLog = true; string strEventMsg = ""; string strModule = ""; string pstrUpdFields = "U"; long rows = rowAffected1;
                                        BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref TrTab, ref rows, ref pstrUpdFields);
                                    }
                                    catch (Exception ex2)
                                    {
                                        Log.AppendLine(ex2.ToString());
                                    }
                                }
                                try
                                {
                                    sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) "
                                         + "Values('null'," + errorEINV.ToString() + "," + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ","
                                         + resultCode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + EscapeSqlLiteral(result) + "',2," + COMPANY.ToString() + ","
                                         + POS.ToString() + ",'I'," + U.ToString() + "," + localsetting.SQLgetDate().ToString() + ")";
                                    bool blnEventLog = true; string strEventMsg = ""; string strModule = "I"; string pstrTable = "EINVLog"; long pRows = -1;
                                    BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref pstrTable, ref pRows, ref strModule);
                                }
                                catch (Exception ex2)
                                {
                                    Log.AppendLine(ex2.ToString());
                                }
                                // Unlike the ERR branch, this one returns a fixed message instead
                                // of the response text.
                                return "||||||" + resultEX + "||" + resultCode.ToString() + "||Kiểm tra lại user pass đăng nhập service||";
                            }


                            // From here the response must deserialize to Model.Response; if it
                            // does not, the exception lands in the inner catch. CheckError fills
                            // resultCode through its out parameter and returns the message.
                            res = JsonConvert.DeserializeObject<Model.Response>(result);
                            result = "";
                            // resultEX is only printed to the console on this path and is not part
                            // of the returned string.
                            resultEX = invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + CheckError(res, out resultCode);
                            System.Console.WriteLine("resultEX " + resultEX);




                            string invoiceIssuedDate = invoices.commonInvoiceInputs[0].generalInvoiceInfo.invoiceIssuedDate;
                            string invoiceNote = invoices.commonInvoiceInputs[0].generalInvoiceInfo.invoiceNote;
                            string template1 = invoices.commonInvoiceInputs[0].generalInvoiceInfo.templateCode;
                            // Trim throws if the series is null, which ends in the inner catch.
                            string invoiceSeri1 = invoices.commonInvoiceInputs[0].generalInvoiceInfo.invoiceSeries.Trim();
                            string Now = BOSL.localsetting.AyDateTime();
                            // DateNow is the local time converted by DateTimeParse and is written
                            // unquoted into i5.
                            long DateNow = BOSL.localsetting.DateTimeParse(ref Now);
                            string invNumber = "";


                            // An empty errorCode counts as success, and every other value goes to
                            // the failure branch.
                            if (string.IsNullOrEmpty(res.errorCode))
                            {
                                // The returned invoiceNo is split by the length of the series that
                                // was sent. Series "AB" with invoiceNo "AB123" gives i11 "AB" and
                                // i12 "123". Replace removes every occurrence of that prefix, not
                                // only the leading one.
                                invoiceSeri1 = Strings.Left(res.result.invoiceNo, invoiceSeri1.Length);
                                string saleLog = "true";
                                invNumber = res.result.invoiceNo.Replace(invoiceSeri1, "");

                                Log.AppendLine("InvNumber " + invNumber);
                                Log.AppendLine("invoiceSeries " + invoice.generalInvoiceInfo.invoiceSeries);

                                // The reservation code is stored in U5 and returned as both the
                                // first and the last field.
                                string secretCode = res.result.reservationCode; int I5 = 0;
                                switch (invoices.commonInvoiceInputs[0].payments[0].paymentMethodName)
                                {
                                    case "TM": I5 = 1; break;
                                    case "CK": I5 = 2; break;
                                    case "TM/CK": I5 = 3; break;
                                    case "PHIEU": I5 = 4; break;
                                    case "KHAC": I5 = 9; break;
                                    default: I5 = 0; break;
                                }


                                // Success writes U4 = 0, i2 from invoiceNote, i5 from the current
                                // time, i11 as the series, i12 as the number and U5 as the
                                // reservation code.
                                errorEINV = 0;
                                sql = "Update " + TrTab
                                    + " Set U4 = " + errorEINV.ToString()
                                    + ", i2 =" + SqlNumber(invoiceNote) + ", i5 =" + DateNow + ", i11 ='" + EscapeSqlLiteral(invoiceSeri1) + "', i12 ='" + EscapeSqlLiteral(invNumber)
                                    + "', U5 ='" + EscapeSqlLiteral(secretCode) + "'"
                                    + " Where I = " + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "";


                                // resultCode.ToString() is evaluated before the second CheckError
                                // call, so the code field comes from the earlier call and the
                                // message from this one.
                                result = result + secretCode + "||" + invNumber + "||||" + saleLog + "||" + resultCode.ToString() + "||" + CheckError(res, out resultCode) + "||" + secretCode;
                                res.errorCode = "OK";


                            }
                            else
                            {
                                string saleLog = "false";
                                // Result codes 4 and 5 are stored as U4 directly and leave
                                // errorEINV at -100. Any other failure stores U4 = 3. Both paths
                                // clear U5 and give res an empty Result before CheckError runs
                                // again.
                                if (resultCode == 4 || resultCode == 5)
                                {
                                    res.result = new Model.Result();
                                    sql = "Update " + TrTab + " Set U4 = " + resultCode.ToString() + ", i11 = '" + EscapeSqlLiteral(invoiceSeri1) + "', U5 = null Where I = " + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "";

                                    result = result + "||||||" + saleLog + "||" + resultCode.ToString() + "||" + CheckError(res, out resultCode) + "||";
                                }
                                else
                                {
                                    errorEINV = 3;
                                    res.result = new Model.Result();
                                    sql = "Update " + TrTab + " Set U4 =" + errorEINV.ToString() + ", i11 = '" + EscapeSqlLiteral(invoiceSeri1) + "', U5 = null Where I = " + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "";
                                    result = result + "||||||" + saleLog + "||" + resultCode.ToString() + "||" + CheckError(res, out resultCode) + "||";
                                }



                            }

                            // A failed status update or log insert is only logged, so the returned
                            // string reflects the service reply even when the database was not
                            // changed.
                            long rowAffected = 0;
                            if (sql != "")
                            {
                                try
                                {
                                    bool blnEventLog = true; string strEventMsg = ""; string strModule = ""; string pstrUpdFields = "U"; long rows = rowAffected;
                                    BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref TrTab, ref rows, ref pstrUpdFields);
                                }
                                catch (Exception ex2)
                                {
                                    Log.AppendLine(ex2.ToString());
                                }
                            }

                            try
                            {
                                // The remark column stores the composed return string with quotes
                                // doubled, alongside the invoice number, errorEINV as invstatus
                                // and resultCode as ercode.
                                sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) "
                                     + "Values('" + EscapeSqlLiteral(invNumber) + "'," + errorEINV.ToString() + "," + invoices.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ","
                                     + resultCode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + EscapeSqlLiteral(result) + "',2," + COMPANY.ToString() + ","
                                     + POS.ToString() + ",'I'," + U.ToString() + "," + localsetting.SQLgetDate().ToString() + ")";
                                bool blnEventLog = true; string strEventMsg = ""; string strModule = "I"; string pstrTable = "EINVLog"; long pRows = -1;
                                BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref pstrTable, ref pRows, ref strModule);
                            }
                            catch (Exception ex2)
                            {
                                Log.AppendLine(ex2.ToString());
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // Marks only the row keyed by the first group's RefKey with U4 = 3 and the
                        // caller's series; later groups are not touched. RS is closed first
                        // because the failure may have happened mid-loop with the reader still
                        // open.
                        sql = "Update " + TrTab + " Set U4 = 3, i11 = '" + EscapeSqlLiteral(Seri) + "' Where I = " + GenerateUUID(firstRefKey) + "";
                        try
                        {
                            if (RS.State != 0) RS.Close();
                            bool blnEventLog = true; string strEventMsg = ""; string strModule = ""; string pstrUpdFields = "U"; long rows = 0;
                            BOSL.databasesys.SQLExec(ref RS, ref sql, ref blnEventLog, ref strEventMsg, ref strModule, ref TrTab, ref rows, ref pstrUpdFields);
                        }
                        catch (Exception) { }
                        Log.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Lỗi trong quá trình Set dữ liệu " + sql + ex.ToString() + ex.StackTrace + "\r\n");
                        result = "||||||88||88||Lỗi trong quá trình Set dữ liệu||";
                    }


                }
                else
                {
                    // With no rows, this empty exception goes to the outer handler and the method
                    // returns "".
                    throw new Exception("");
                }

            }
            catch (Exception ex)
            {
                // This catch only logs, so result keeps whatever it held, which is "" when nothing
                // set it.
                Log.AppendLine(ex.ToString());
            }
            return result;


        }






    }
}
