using System;
using BOSG;
using Newtonsoft.Json.Linq;

namespace SaveTR
{
/// <summary>
/// The customer's credit check before a sale is saved: the credit area's limit (MD.CreditArea)
/// against what the customer owes (the DispAmt of the customer's lines in the transaction
/// table, the document being edited left out) plus this document's amount.
/// </summary>
public class clsCustCredit
{
	private ADODB.Recordset RS;
	private readonly string custCode, trtab, editFilter, creditArea;
	private readonly double amount;

	public clsCustCredit(ref string json, ref ADODB.Recordset RS, ref string posCode, ref string custCode, ref double amount, ref string trtab, ref string editFilter)
	{
		this.RS = RS;
		this.custCode = custCode;
		this.amount = amount;
		this.trtab = trtab;
		this.editFilter = editFilter;
		creditArea = (string)JObject.Parse(json)["CreditArea"] ?? "";
	}

	/// <summary>
	/// Returns the credit area (its code); code is 0 when the sale fits the limit, 1 for an
	/// unknown customer or credit area, 2 over the limit, with msg telling why and tmpMsg the
	/// figures.
	/// </summary>
	public string mCreditCheck(ref string tmpMsg, ref int code, ref string msg)
	{
		string area = creditArea;
		string area0 = mdef.ExtractCodePart(ref area);
		string cust = mdef.GetSQLVal(ref RS, "Select I From v_Customer Where C='" + custCode.Replace("'", "''") + "'");
		RS.Open("Select CreditLimit From MD.CreditArea Where C='" + area0.Replace("'", "''") + "'");
		object limit = RS.EOF ? null : RS.Fields[0].Value;
		RS.Close();
		if (cust == "" || limit == null)
		{
			code = 1;
			msg = cust == "" ? "Không tìm thấy khách hàng " + custCode : "Không tìm thấy loại hình công nợ " + area0;
			return area0;
		}
		double owed = mdef.CDblNull(mdef.GetSQLVal(ref RS, "Select Sum(DispAmt) From " + trtab + " Where SrcID=" + cust + editFilter));
		tmpMsg = "Dư nợ " + mdef.FMN(owed, 0) + " + " + mdef.FMN(amount, 0) + " / hạn mức " + mdef.FMNull(limit, 0);
		if (!(limit is DBNull) && owed + amount > Convert.ToDouble(limit))
		{
			code = 2;
			msg = "Khách hàng " + custCode + " vượt hạn mức công nợ (" + tmpMsg + ")";
		}
		return area0;
	}

	public void Close()
	{
		RS = null;
	}
}
}
