/*
 * Plain data classes for the e-invoice web service: reply shapes that service replies are read
 * into, request bodies the service class builds, and invoice records with their buyer, items, tax
 * rates and totals. They hold no logic. When Newtonsoft.Json serializes or deserializes them with
 * default settings, the lower-camel property names are the JSON keys as written. On reading, a key
 * missing from a reply leaves its member at the type's default: null for strings and objects, 0
 * for numbers.
 */
using System;
using System.Collections.Generic;

namespace SInvoice.Model
{
    // From Viettel
    //Response Json
    public class Response
    {
        /// <summary>
        /// The cancel and print paths read replies into this class. CheckError reads errorCode
        /// under one service version and data, error and code under the other, so which members are
        /// filled depends on the version that answered.
        /// </summary>
        public string message { get; set; }// lỗi
        public string errorCode { get; set; }

        public string data { get; set; }

        /// <summary>
        /// This is kept as text. CheckError turns it into a number with long.TryParse and uses 9999
        /// when it is not numeric, while the cancel path compares it directly with the string
        /// "400".
        /// </summary>
        public string code { get; set; }

        public string error { get; set; }

        /// <summary>
        /// The print path returns this string after a "00||" prefix without decoding it, so
        /// whatever encoding the service uses reaches the caller unchanged.
        /// </summary>
        public string fileToBytes { get; set; }

        public Result result { get; set; }
    }

    /// <summary>
    /// Reply that carries lists of cancel and invoice ids. Each list element wraps one Int64, so a
    /// JSON array of objects, each with a single id key, binds to these lists.
    /// </summary>
    public class ResponseMTT
    {
        public string errorCode { get; set; }
        public List<ListCancelID> listCancelID { get; set; }
        public List<ListInvoiceID> listInvoiceID { get; set; }
    }

    public class ListCancelID
    {
        /// <summary>
        /// Int64 holds ids larger than an int can.
        /// </summary>
        public Int64 cancelId { get; set; }
    }

    public class ListInvoiceID
    {
        
        public Int64 invoiceId { get; set; }
    }


    /// <summary>
    /// Catch-all reply with list, single-invoice and cancel members side by side. Any of them that
    /// a given call does not return stays null or 0.
    /// </summary>
    public class Response_Json
    {
        public string fileToBytes { get; set; }
        public string errorCode { get; set; }
        public Int64 invoiceId { get; set; }
        public string invoiceNo { get; set; }
        public Int64 total { get; set; }
        public List<invoiceData> invoiceCollection { get; set; }
        /// <summary>
        /// A nested object with its own errorCode, separate from the outer errorCode.
        /// </summary>
        public ResponseGetTransactionInfo invoice { get; set; }
        public Int64 cancelId { get; set; }
    }

    public class ResponseGetTransactionInfo
    {
        public string errorCode { get; set; }
        public List<invoiceGetTransactionData> invoiceCollection { get; set; }
    }

    public class ResponseGetInvoiceInfo
    {
        public string errorCode { get; set; }
        /// <summary>
        /// Here invoiceCollection is a single object, not a list as in ResponseGetTransactionInfo,
        /// so this class fits only replies that send one object under that key.
        /// </summary>
        public InvoiceInfo invoiceCollection { get; set; }
    }

    /// <summary>
    /// GetListInvoiceDataControlUseID fills this and sends it as the JSON body. Both dates go
    /// through as the caller's strings with no parsing or reformatting.
    /// </summary>
    public class GetListInvoiceDataControIInfo
    {
        public string supplierTaxCode { get; set; }
        public string fromDate { get; set; }
        public string toDate { get; set; }
    }

    public class Response_Json_W
    {
        public string fileToBytes { get; set; }
        public string errorCode { get; set; }
    }

    public class ResponseLostBill
    {
        public string description { get; set; }
        /// <summary>
        /// Numeric status, unlike the string codes used in the other reply classes.
        /// </summary>
        public int status { get; set; }
    }

    public class responseGetAccessToken
    {
        /// <summary>
        /// The service class reads this token and sends "access_token=" followed by its value as
        /// the request header for V2 calls.
        /// </summary>
        public string access_token { get; set; }

    }


    /// <summary>
    /// json  request param obj on servce
    /// </summary>
    public class RepresentationFile
    {
        /// <summary>
        /// The print path serializes this class. transactionUuid holds the zero-padded id produced
        /// by GenerateUUID, and fileType is always "PDF" there.
        /// </summary>
        public string supplierTaxCode { get; set; }
        public string invoiceNo { get; set; }
        public string templateCode { get; set; }
        public string transactionUuid { get; set; }
        public string fileType { get; set; }
    }

    public class searchByTransactionUuid
    {

        /// <summary>
        /// The same two keys that the cancel path sends as form fields when it looks up an invoice
        /// by transaction id.
        /// </summary>
        public string supplierTaxCode { get; set; }
        public string transactionUuid { get; set; }

    }


    /// <summary>
    /// Every member is a string, dates included, so no date parsing happens on deserialization and
    /// callers pass dates on exactly as received.
    /// </summary>
    public class Result
    {
        public string reservationCode { get; set; }
        public string invEInvoice { get; set; }
        public string sign { get; set; }
        public string invMTTcode { get; set; }
        public string invGDTcode { get; set; }
        public string status { get; set; }
        public string templateCode { get; set; }
        public string invoiceIssuedDate { get; set; }
        public string transactionUuid { get; set; }
        public string invFkey { get; set; }
        public string invoiceType { get; set; }
        public string invoiceTypeName { get; set; }
        public string invoiceTemplateNo { get; set; }
        public string invoiceNo { get; set; }
        public string issueDate { get; set; }
    }

    #region Mo Ta Hoadon  webservice 

    public class invoiceData
    {
        /// <summary>
        /// One element of Response_Json.invoiceCollection, with the invoice id as Int64 and all
        /// dates as strings.
        /// </summary>
        public string templateCode { get; set; }
        public string invoiceNo { get; set; }
        public string invoiceIssuedDate { get; set; }
        public string transactionUuid { get; set; }
        public string invoiceType { get; set; }
        public string invoiceTypeName { get; set; }
        public string signedDate { get; set; }
        public Int64 invoiceId { get; set; }
    }

    public class invoiceGetTransactionData
    {
        public string templateCode { get; set; }
        public string invoiceSeries { get; set; }
        public string invoiceNumber { get; set; }
        public string invoiceIssuedDate { get; set; }
        public string signedDate { get; set; }
        public Int64 invoiceId { get; set; }
        public string pattern { get; set; }
        /// <summary>
        /// An int, unlike the string status in Result.
        /// </summary>
        public int exchangeStatus { get; set; }
    }

    public class invoiceBuyer
    {
        /// <summary>
        /// Mã đơn vị quan hệ ngân sách (chỉ áp dụng khi hóa đơn cho Cơ quan quản lý nhà nước, Đơn vị sự nghiệp công lập)
        /// </summary>
        public string buyerBudgetRelationId { get; set; }
        /// <summary>
        /// Mã số thuế người mua hàng
        /// </summary>
        public string buyerCode { get; set; }
        /// <summary>
        ///  endregion Mã cơ quan (chỉ áp dụng khi hóa đơn cho Cơ quan quản lý nhà nước, Đơn vị sự nghiệp công lập)
        /// </summary>
        public string buyerDepartmentCode { get; set; }
        /// <summary>
        /// Email người mua hàng
        /// </summary>
        public string buyerEmail { get; set; }
        /// <summary>
        /// Mã chương trình, dự án (chỉ áp dụng khi hóa đơn cho Cơ quan quản lý nhà nước, Đơn vị sự nghiệp công lập)
        /// </summary>
        public string buyerProjectId { get; set; }
        /// <summary>
        ///Tên người mua hàng
        /// </summary>
        public string buyerName { get; set; }
        //Địa chỉ người mua hàng
        public string buyerAddressLine { get; set; }
        /// <summary>
        /// Phường xã người mua hàng
        /// </summary>
        public string buyerWard { get; set; }
        /// <summary>
        /// Số điện thoại người mua hàng
        /// </summary>
        public string buyerPhoneNumber { get; set; }
        /// <summary>
        /// Chức danh người đại diện trước pháp luật (của doanh nghiệp)
        /// </summary>
        public string buyerLegalName { get; set; }
        /// <summary>
        /// Số định danh cá nhân
        /// </summary>
        public string buyerIdNo { get; set; }        /// <summary>
                                                     /// Loại định danh cá nhân
                                                     /// </summary>
        public string buyerIdType { get; set; }

    }
    /// <summary>
    /// A key/label/value entry. The value is always stored as text, and valueType names the type it
    /// is meant to have.
    /// </summary>
    public class Additional_Information
    {
        public string keyTag { get; set; }
        public string valueType { get; set; }
        public string keyLabel { get; set; }
        public string value { get; set; }

    }

    public class invoiceItemInfo
    {
        public string itemCode { get; set; }
        public string lineNumber { get; set; }
        public string itemName { get; set; }
        public int selection { get; set; }
        public int itemType { get; set; }
        public string unitName { get; set; }
        /// <summary>
        /// Prices, quantities and amounts are Int64, so fractional values cannot be carried here;
        /// only taxPercentage is a double.
        /// </summary>
        public System.Int64 unitPrice { get; set; }
        public System.Int64 quantity { get; set; }
        public System.Int64 itemTotalAmountWithoutTax { get; set; }
        public double taxPercentage { get; set; }
        public System.Int64 taxAmount { get; set; }
        /// <summary>
        /// Nullable, so a key missing from the JSON stays null instead of reading as 0.
        /// </summary>
        public System.Nullable<int> isIncreaseItem { get; set; }
        public System.Int64 itemDiscount { get; set; }
        public string itemNote { get; set; }
        public System.Int64 discountPercentage { get; set; }


    }
    public class summarizeInfo
    {
        public System.Int64 sumOfTotalLineAmountWithoutTax { get; set; }
        public System.Int64 totalAmountWithoutTax { get; set; }
        public System.Int64 totalTaxAmount { get; set; }
        public System.Int64 totalAmountWithTax { get; set; }
        /// <summary>
        /// The total in words is sent alongside the numeric totals. The discount and promotion
        /// amounts are strings, unlike the Int64 totals above them.
        /// </summary>
        public string totalAmountWithTaxInWords { get; set; }
        public string discountAmount { get; set; }
        public string settlementDiscountAmount { get; set; }
        public string promotionAmount { get; set; }

    }
    public class ListInvoiceProcess
    {
        public string taxCode { get; set; }
        public string invoiceNo { get; set; }
    }

    /// <summary>
    /// A full invoice record. taxRatesList, buyerInfo and checkSum are public fields rather than
    /// properties, and Newtonsoft.Json serializes both by default.
    /// </summary>
    public class LstInvoiceBO
    {
        public taxRate taxRatesList;

        public BuyerInfo buyerInfo;
        public string checkSum;

        public string id { get; set; }
        /// <summary>
        ///Hình thức thanh toán tiền mặt/chuyển khoản
        /// </summary>
        public string paymentStatus { get; set; }
        /// <summary>
        /// Hình thức thanh toán tiền mặt/chuyển khoản
        /// Thanh toan
        /// </summary>
        public string paymentType { get; set; }
        public List<invoiceItemInfo> invoiceItems { get; set; }
        public string companyTaxCode { get; set; }

        //Tên thương mại của công ty
        public string companyTradeName { get; set; }

        public string companyAddress { get; set; }

        public string companyPhoneNumber { get; set; }
        public string bankNumber { get; set; }

        public string bankDetails { get; set; }

        public string invoiceSeries { get; set; }

        /// <summary>
        /// Stored separately from invoiceItems.Count, and nothing in this class keeps the two
        /// equal.
        /// </summary>
        public int numberOfLines { get; set; }

        public string invoiceTypeScreen { get; set; }

        public bool expendInvoice { get; set; }

        public bool deletedInvoice { get; set; }

        public string issueDateStr { get; set; }

        public string paymentTypeName { get; set; }
        public string paymentPeriodName { get; set; }

        public string currencyCode { get; set; }

        /// <summary>
        /// A double, so the rate can carry fractions while the amounts elsewhere are whole Int64
        /// values.
        /// </summary>
        public double exchangeRate { get; set; }
        public int grossItemInformationField { get; set; }
        public int extractedByDecree123 { get; set; }

        public string taxAmount { get; set; }
        public summarizeInfo summarizeInfo { get; set; }

        public string templateCode { get; set; }

        public string templateDescription { get; set; }
        public int issuingTime { get; set; }
        public string invoiceType { get; set; }
        public string invoiceTypeName { get; set; }
        /// <summary>
        /// A long, wide enough for transaction ids beyond the int range.
        /// </summary>
        public long transactionId { get; set; }

        public string fkey { get; set; }
        public string invoiceIssuedDate { get; set; }

        public string signedDate { get; set; }

        public string generalInvoiceInfo { get; set; }
        public string sellerPhoneNumber { get; set; }

        public List<Additional_Information> additionalInfo { get; set; }

        public bool viewTransactionCode { get; set; }

    }
    public class BuyerInfo
    {
        public string buyerPhoneNumber { get; set; }

        public string buyerCode { get; set; }

        public string buyerDepartmentCode { get; set; }
        public string buyerBudgetRelationId { get; set; }
        public string buyerProjectId { get; set; }
        public string buyerName { get; set; }
        public string buyerAddressLine { get; set; }

        public string buyerEmail { get; set; }

        public string buyerWard { get; set; }

        public string buyerLegalName { get; set; }

        public string buyerIdType { get; set; }

        public string buyerIdNo { get; set; }

        public string buyerTaxCode { get; set; }
        /// <summary>
        /// An int flag, not a bool, so any integer the service sends is accepted as it is.
        /// </summary>
        public int buyerNotGetInvoice { get; set; }
        public string buyerBankName { get; set; }
        public string buyerBankAccount { get; set; }

    }
    /// <summary>
    /// Each rate is a public double field, not a property.
    /// </summary>
    public class taxRate
    {
        public double VAT10Rate;
        public double VAT5Rate;
        public double taxRateKCT;
        public double taxRateKhongChiuThue;
        public double taxRateKhongKeKhaiNopThue;
    }


    #endregion

    public class DataModel
    {
        /// <summary>
        /// Wraps a list of the row type that the service class fills from query results, so the
        /// list is carried under the key "data".
        /// </summary>
        public List<DataDSInfo> data { get; set; }
    }

}
