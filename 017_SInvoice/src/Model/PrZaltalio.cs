/*
 * Holds one sale line with its pump, payment and customer references, plus ToPrZaltalio, which
 * groups a list of such lines under a transaction date, an id and two codes. Each constructor
 * fills a different subset of fields and leaves the rest at their defaults: null for strings and
 * zero for numbers. The three short constructors store a card number cut to at most
 * PAYMENTCARD_LENGTH characters. The long constructor records pump command, return and send values
 * and never sets cardID, tranType or refNumber.
 */
using System;
using System.Collections.Generic;

namespace SInvoice.Model
{
    public class PrZaltalio
    {
        /// <summary>
        /// Card numbers longer than this are cut to their leading six characters before being
        /// stored in cardID.
        /// </summary>
        public const int PAYMENTCARD_LENGTH = 6;

        public string productId { get; set; }
        public decimal donGia { get; set; }
        public decimal dispamt { get; set; }
        public string tranType { get; set; }
        public string cardID { get; set; }
        public string priceID { get; set; }
        public decimal giaTrThue { get; set; }
        public decimal thueBVMT { get; set; }
        public decimal perVAT { get; set; }
        public decimal soluong { get; set; }
        public decimal tienThue { get; set; }
        public decimal tienHang { get; set; }
        public decimal amtVAT { get; set; }
        public long ZaltalioRefI { get; set; }
        public string refNumber { get; set; }
        public string licenseId { get; set; }
        public long paylogId { get; set; }
        public string productC { get; set; }
        public string productN { get; set; }
        public string ContractNo { get; set; }
        public string QuotaId { get; set; }
        /// <summary>
        /// Nullable, so an unset point value reads as null rather than 0; no constructor here
        /// assigns it.
        /// </summary>
        public Double? Point { get; set; }
        public string LogID { get; set; }
        public long PumpId { get; set; }
        public decimal SalePrice { get; set; }
        public long CmdTime { get; set; }
        public decimal CmdAmt { get; set; }
        public decimal CmdQty { get; set; }
        public long RetTime { get; set; }
        public decimal RetAmt { get; set; }
        public decimal RetQty { get; set; }
        public long LogTime { get; set; }
        public long StartTime { get; set; }
        public long EndTime { get; set; }
        public long LogType { get; set; }
        public long PumpTranType { get; set; }
        public string MerchantID { get; set; }
        public string TerminalID { get; set; }
        public string PayReqID { get; set; }
        public long PayResTime { get; set; }
        public string PayRefNo { get; set; }
        public decimal SendBRITETORAmt { get; set; }
        public long PayMethod { get; set; }
        public string CustCardNo { get; set; }
        public string AprovalCode { get; set; }
        public string PayState { get; set; }
        public string PayInfo { get; set; }
        public string BankCode { get; set; }
        public decimal RemainingAmt { get; set; }
        public long PayType { get; set; }
        public long ResultType { get; set; }
        public string CustCardHash { get; set; }
        public decimal ReturnAmt { get; set; }
        public string ManualStatus { get; set; }
        public string PosEntryMode { get; set; }
        public string PosWorkPeriod { get; set; }
        public string InvNo { get; set; }
        public string InvKey { get; set; }
        public long SendBritetorStatus { get; set; }
        public string SendBritetorMsg { get; set; }
        public long VoucherState { get; set; }
        public decimal VoucherPoint { get; set; }
        public long VoucherID { get; set; }
        public string SoPhieu { get; set; }
        public int TimeTran { get; set; }
        public long rootCustId { get; set; }
        public long custId { get; set; }
        public long toCustId { get; set; }
        public long creditCustId { get; set; }
        public long ivCustId { get; set; }
        public long pointCustId { get; set; }
        public string plxidOfPointCust { get; set; }
        public long custQuotaId { get; set; }
        public long vehicleType { get; set; }

        /// <summary>
        /// Leaves every property at its default, so fields are filled one by one through the
        /// setters.
        /// </summary>
        public PrZaltalio()
        { }

        /// <summary>
        /// Sets product, dispensed amount, card prefix, tranType and refNumber; donGia stays 0.
        /// </summary>
        public PrZaltalio(string prdC, decimal dispamt, string cardNo, string tranType, string refNumber)
        {
            productId = prdC;
            this.dispamt = dispamt;
            // Examples: "123456789" stores "123456"; "1234" is shorter than the limit and is kept
            // whole; null or "" is stored as given, which avoids calling Substring on null.
            if (cardNo != null && cardNo != "") cardID = cardNo.Substring(0, Math.Min(PAYMENTCARD_LENGTH, cardNo.Length));
            else cardID = cardNo;
            this.tranType = tranType;
            this.refNumber = refNumber;
        }

        /// <summary>
        /// Adds the unit price donGia to the fields the previous constructor sets.
        /// </summary>
        public PrZaltalio(string prId, decimal price, decimal dispamt, string cardNo, string tranType, string refNumber)
        {
            productId = prId;
            donGia = price;
            this.dispamt = dispamt;
            if (cardNo != null && cardNo != "") cardID = cardNo.Substring(0, Math.Min(PAYMENTCARD_LENGTH, cardNo.Length));
            else cardID = cardNo;
            this.tranType = tranType;
            this.refNumber = refNumber;
        }

        /// <summary>
        /// Same as the previous constructor, plus licenseId.
        /// </summary>
        public PrZaltalio(string prId, decimal price, decimal dispamt, string cardNo, string tranType, string refNumber, string licenseid)
        {
            productId = prId;
            donGia = price;
            this.dispamt = dispamt;
            if (cardNo != null && cardNo != "") cardID = cardNo.Substring(0, Math.Min(PAYMENTCARD_LENGTH, cardNo.Length));
            else cardID = cardNo;
            this.tranType = tranType;
            this.refNumber = refNumber;
            this.licenseId = licenseid;
        }

        /// <summary>
        /// Takes its values positionally, so callers must keep this long argument order. prId and
        /// prdC land in productId and productC, which are separate fields.
        /// </summary>
        public PrZaltalio(string prId, string prdC, string prdN, decimal price, decimal dispamt, long refI, string licenseid, long paylogId, string ctrNo, string quotaId, string unitLogId, long pumpId, long logType, long cmdTime, decimal cmdAmt, decimal cmdQty, long retTime, decimal retAmt, decimal retQty, long startTime, long pumpTranType, string mid, string tid, decimal sendAmt, long resultType, string posWorkPeriodId, long sendBritetorStatus, string sendBritetorMsg, decimal salePrice, long payMethod, int timeTran)
        {
            productId = prId;
            donGia = price;
            this.dispamt = dispamt;
            this.ZaltalioRefI = refI;
            this.licenseId = licenseid;
            this.paylogId = paylogId;

            this.productC = prdC;
            this.productN = prdN;
            this.QuotaId = quotaId;
            this.ContractNo = ctrNo;
            this.LogID = unitLogId;
            this.PumpId = pumpId;
            this.CmdTime = cmdTime;
            this.CmdAmt = cmdAmt;
            this.CmdQty = cmdQty;
            this.RetTime = retTime;
            this.RetAmt = retAmt;
            this.RetQty = retQty;
            // retTime fills RetTime, LogTime and EndTime, so all three carry the same value after
            // this constructor.
            this.LogTime = retTime;
            this.StartTime = startTime;
            this.EndTime = retTime;
            this.LogType = logType;
            this.PumpTranType = pumpTranType;
            this.MerchantID = mid;
            this.TerminalID = tid;
            this.SendBRITETORAmt = sendAmt;
            this.ResultType = resultType;
            this.PosWorkPeriod = posWorkPeriodId;
            this.SendBritetorStatus = sendBritetorStatus;
            this.SendBritetorMsg = sendBritetorMsg;
            this.SalePrice = salePrice;
            this.PayMethod = payMethod;
            this.TimeTran = timeTran;
        }
    }

    /// <summary>
    /// Groups the lines of one transaction with its date, id, BritetorId and wsCode.
    /// </summary>
    public class ToPrZaltalio
    {
        public long TransDate { get; set; }
        public decimal TxnId { get; set; }
        public List<PrZaltalio> PrZaltalioList { get; set; }
        public string BritetorId { get; set; }
        public string wsCode { get; set; }

        public ToPrZaltalio(long tDate, decimal txnId, string britetorId, string wsC, List<PrZaltalio> lstPrZaltalio)
        {
            this.TransDate = tDate;
            // Math.Floor drops any fraction from txnId: 12345.9 is stored as 12345, and -1.5
            // becomes -2.
            this.TxnId = Math.Floor(txnId);
            this.BritetorId = britetorId;
            // The list reference itself is stored, so later changes the caller makes to that list
            // show up in PrZaltalioList.
            this.PrZaltalioList = lstPrZaltalio;
            this.wsCode = wsC;
        }
    }
}
