/*
 * Checks a transaction document before it is saved and returns an error message, or an empty
 * string when nothing blocks the save. It also builds follow-up SQL for some document types. The
 * checks run in a fixed order: the shift date window, then a switch on the upper-cased type code,
 * then the WS3 and V422/V423/411/412 edit checks on child transactions, and last a customer credit
 * check. Grid values are read through frmitem, frmcell and frmcellNum, and every database query
 * goes through the one shared recordset RS. Each message starts with "@;". Statements added to
 * followupSQL each end with the same two-character terminator, and some contain the literal
 * [=BATCH] token in place of a batch number.
 */
#pragma warning disable CS0105
using System.Dynamic;
using System.Data;
using System;
using System.Web.Configuration;
using System.Web;
using Newtonsoft.Json;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using System.Web.SessionState;
using BOSG;
using BOSL;
#pragma warning restore CS0105
namespace SaveTR
{
public sealed partial class EvalTR
{

	/// <summary>
	/// Doubles each single quote so the value can sit inside a quoted SQL literal; for example
	/// O'Neil becomes O''Neil. A null value gives an empty string.
	/// </summary>
	private static string SqlEscape(string value)
	{
		if (value == null)
		{
			return "";
		}
		return value.Replace("'", "''");
	}

	/// <summary>
	/// Returns the first blocking message it records, or "" when no check fails. Later checks can
	/// replace an earlier message. The ref parameters followupSQL and creditarea are rewritten for
	/// the caller. RS must be closed on entry because every branch opens it and closes it again
	/// after reading.
	/// </summary>
	public static string BeforeUpdateEval(ref ADODB.Recordset RS, string trtab, string trTypeCode, string WShift, bool IsEdit, ref long Batch, ref string followupSQL, ref double[] elmTotalsAmt, ref double[] elmTotalsDisp, ref string[] mainwaters, ref string creditarea, ref long TrDate, ref long EditTrDate)
	{
		int n = 0;

		int VarType = 0;
		string msg = "";
		int i;
		int j;
		double StockI = 0;
		bool found;
		string aObjCode = "";
		string aObjPref = "";
		string itemKey;
		string colRef;
		string rowRef;

		// The shift window applies only when a shift is given and the type is not WS5. TrDate must
		// not be before the shift's WDate, and it must not be after CloseDate when CloseDate is
		// not NULL.
		if (Operators.CompareString(WShift, "", false) != 0 && Operators.CompareString(Strings.UCase(trTypeCode), "WS5", false) != 0)
		{
			string shiftQuery = "Select WDate, CloseDate From WShift Where I='" + SqlEscape(WShift) + "'";
			RS.Open(localsetting.QryCheckRW(ref shiftQuery));
			if (Operators.ConditionalCompareObjectLess(TrDate, RS.Fields[0].Value, false))
			{
				msg = "@;Ngày chứng từ không được nhỏ hơn ngày mở ca (" + localsetting.DateTimeStrVN(RS.Fields[0].Value) + ")";
			}
			else if (!Information.IsDBNull(RS.Fields[1].Value) && Operators.ConditionalCompareObjectGreater(TrDate, RS.Fields[1].Value, false))
			{
				msg = "@;Ngày chứng từ không được lớn hơn ngày đóng ca (" + localsetting.DateTimeStrVN(RS.Fields[1].Value) + ")";
			}
			RS.Close();
		}

		switch (Strings.UCase(trTypeCode))
		{
			case "491":
				// Closing document: queues an update that sets the shift's CloseDate to this
				// document's date and sets WStatus to 1.
				followupSQL = followupSQL + "Update WShift Set CloseDate=" + Conversions.ToString(TrDate) + ", WStatus=1 Where I='" + SqlEscape(WShift) + "'Œ¿";
				break;

			case "SE1":
			case "SE2":
			case "SE3":
			case "SE4":
			case "SE5":
			case "WS5":
			case "WS1":
			{
				// For WS1 the grid code is fixed at 10031. Unless its src item is "-1", the first
				// row whose code part is non-empty queues one SeriNumber update from that row's
				// column 2 number. The break stops the loop at that row, and the code then falls
				// through to the range-overlap check shared with the SE and WS5 types.
				if (Operators.CompareString(Strings.UCase(trTypeCode), "WS1", false) == 0)
				{
					aObjCode = "10031";
					itemKey = "src" + aObjCode;
					if (Operators.CompareString(frmitem(ref itemKey), "-1", false) != 0)
					{
						itemKey = "waterMaxLines" + aObjCode;
						int loopTo = Conversions.ToInteger(frmitem(ref itemKey));
						for (i = 1; i <= loopTo; i++)
						{
							colRef = Conversions.ToString(0);
							rowRef = Conversions.ToString(i);
							string ObjCode = frmcell(ref aObjCode, ref colRef, ref rowRef);
							// The row index is read back from rowRef after each grid call, so the
							// loop goes on from whatever row value the call leaves there.
							i = Conversions.ToInteger(rowRef);
							aObjPref = mdef.ExtractCodePart(ref ObjCode);
							if (Operators.CompareString(aObjPref, "", false) != 0)
							{
								colRef = Conversions.ToString(2);
								rowRef = Conversions.ToString(i);
								string seriNum = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
								i = Conversions.ToInteger(rowRef);
								long seriNumValue = Conversions.ToLong(seriNum);
								followupSQL = followupSQL + "Update SeriNumber Set Seri='" + SqlEscape(aObjPref) + "', num=" + Conversions.ToString(seriNumValue) + " Where POS=" + HttpContext.Current.Session["U_POS"] + " And '" + SqlEscape(aObjPref) + "' In (Select C From InvMaster Where SEType=1)Œ¿";
								break;
							}
						}
					}
				}
				else
				{
					itemKey = "elmCode1";
					aObjCode = frmitem(ref itemKey);
				}

				itemKey = "waterMaxLines" + aObjCode;
				// Each filled row i holds a number range, with the start in column 2 and the end
				// in column 3. Each later row j with the same column 0 value is tested against it.
				// For example, if row i is 100..200 and row j is 150..300, then 150 lies inside
				// 100..200 and the message names both rows. The first overlap found ends both
				// loops.
				int loopTo1 = (int)Math.Round(Conversions.ToDouble(frmitem(ref itemKey)) - 1d);
				for (i = 1; i <= loopTo1; i++)
				{
					colRef = Conversions.ToString(0);
					rowRef = Conversions.ToString(i);
					string aTmpVal = frmcell(ref aObjCode, ref colRef, ref rowRef);
					i = Conversions.ToInteger(rowRef);
					if (Operators.CompareString(aTmpVal, "", false) != 0)
					{
						colRef = Conversions.ToString(2);
						rowRef = Conversions.ToString(i);
						string tmpVal1 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
						i = Conversions.ToInteger(rowRef);
						long long1 = Conversions.ToLong(tmpVal1);
						colRef = Conversions.ToString(3);
						rowRef = Conversions.ToString(i);
						string tmpVal2 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
						i = Conversions.ToInteger(rowRef);
						long long2 = Conversions.ToLong(tmpVal2);
						int ik = i + 1;
						itemKey = "waterMaxLines" + aObjCode;
						int loopTo2 = Conversions.ToInteger(frmitem(ref itemKey));
						for (j = ik; j <= loopTo2; j++)
						{
							colRef = Conversions.ToString(0);
							rowRef = Conversions.ToString(j);
							string newValueAA1 = frmcell(ref aObjCode, ref colRef, ref rowRef);
							j = Conversions.ToInteger(rowRef);

							colRef = Conversions.ToString(0);
							rowRef = Conversions.ToString(i);
							string newValueAA2 = frmcell(ref aObjCode, ref colRef, ref rowRef);
							i = Conversions.ToInteger(rowRef);
							if (Operators.CompareString(newValueAA1, newValueAA2, false) == 0)
							{
								colRef = Conversions.ToString(2);
								rowRef = Conversions.ToString(j);
								string tmpVal11 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
								j = Conversions.ToInteger(rowRef);
								long long11 = Conversions.ToLong(tmpVal11);
								colRef = Conversions.ToString(3);
								rowRef = Conversions.ToString(j);
								string tmpVal21 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
								j = Conversions.ToInteger(rowRef);
								long long21 = Conversions.ToLong(tmpVal21);
								// The three tests are: j's start lies inside i's range, j's end
								// lies inside i's range, or i's start lies inside j's range.
								if (((long11 >= long1) & (long11 <= long2)) | ((long21 >= long1) & (long21 <= long2)) | ((long1 >= long11) & (long1 <= long21)))
								{
									msg = "@;Không cho phép nhập dãy số trùng nhau (dòng " + Conversions.ToString(i) + " và " + Conversions.ToString(j) + ");";
									break;
								}
							}
						}
					}
					if (Operators.CompareString(msg, "", false) != 0)
					{
						break;
					}
				}

				break;
			}

			case "412C":
			{
				// Sums quantities (column 6) per extracted product code into parallel arrays.
				// Slots 1..n are used and slot 0 stays empty. For example, rows A 5, B 3, A 2 give
				// codes [A, B] and totals [7, 3].
				string[] elmTotalsCode = new string[100 + 1];
				double[] elmTotalsDispCode = new double[100 + 1];
				itemKey = "elmCode1";
				aObjCode = frmitem(ref itemKey);
				itemKey = "waterMaxLines" + aObjCode;
				int loopTo3 = (int)Math.Round(Conversions.ToDouble(frmitem(ref itemKey)) - 1d);
				for (i = 1; i <= loopTo3; i++)
				{
					colRef = Conversions.ToString(0);
					rowRef = Conversions.ToString(i);
					string ObjCode = frmcell(ref aObjCode, ref colRef, ref rowRef);
					i = Conversions.ToInteger(rowRef);
					if (Operators.CompareString(ObjCode, "", false) != 0)
					{
						colRef = Conversions.ToString(0);
						rowRef = Conversions.ToString(i);
						string aObjCodeY = frmcell(ref aObjCode, ref colRef, ref rowRef);
						i = Conversions.ToInteger(rowRef);
						string objCode = mdef.ExtractCodePart(ref aObjCodeY);
						found = false;
						// Linear search over the codes collected so far. A new code takes the next
						// slot, and n is incremented under checked arithmetic.
						int loopTo4 = n;
						for (j = 1; j <= loopTo4; j++)
						{
							if (Operators.CompareString(elmTotalsCode[j], objCode, false) == 0)
							{
								double prevDisp = elmTotalsDispCode[j];
								colRef = Conversions.ToString(6);
								rowRef = Conversions.ToString(i);
								string qtyVal = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
								i = Conversions.ToInteger(rowRef);
								elmTotalsDispCode[j] = prevDisp + Conversions.ToDouble(qtyVal);
								found = true;
								break;
							}
						}
						if (!found)
						{
							n = checked(n + 1);
							elmTotalsCode[n] = objCode;
							colRef = Conversions.ToString(6);
							rowRef = Conversions.ToString(i);
							string qtyVal = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
							i = Conversions.ToInteger(rowRef);
							elmTotalsDispCode[n] = Conversions.ToDouble(qtyVal);
						}
					}
				}

				// Each aggregated code and total must match a row of the source document (N equal
				// to the src item) whose v_Pa code matches and whose i6 equals the total exactly.
				// The first mismatch stops the loop. Otherwise StockI keeps the WShift value of
				// the last matched row.
				int loopTo5 = n;
				for (i = 1; i <= loopTo5; i++)
				{
					itemKey = "elmCode1";
					string srcKey = "src" + frmitem(ref itemKey);
					string checkQuery = "Select TR.I,WShift From " + trtab + " TR Inner Join v_Pa On waterID=v_Pa.I Where TR.N='" + SqlEscape(frmitem(ref srcKey)) + "' And v_Pa.C='" + SqlEscape(elmTotalsCode[i]) + "' And i6=" + Conversions.ToString(elmTotalsDispCode[i]);
					RS.Open(localsetting.QryCheckRW(ref checkQuery));
					if (RS.EOF)
					{
						msg = "@;Mã hàng hóa " + elmTotalsCode[i] + " không khớp với chứng từ chốt tạm!";
						RS.Close();
						break;
					}
					else
					{
						StockI = Conversions.ToDouble(RS.Fields["WShift"].Value);
						RS.Close();
					}
				}
				// When every code matched, followupSQL is replaced rather than appended. The new
				// text updates this batch's rows to type 412, using the TT id read from BOS.TT and
				// the WShift saved in StockI, and then deletes the source document's rows for the
				// session's POS.
				if (Operators.CompareString(msg, "", false) == 0)
				{
					RS.Open("Select I From BOS.TT Where C='412'");
					followupSQL = "Update " + trtab + " Set B=-I,SrcID=i8,src=i8,T='412',TT=" + RS.Fields[0].Value + ",E=412,Wshift=" + Conversions.ToString(StockI) + " Where B=[=BATCH]Œ¿";
					itemKey = "elmCode1";
					string srcKey = "src" + frmitem(ref itemKey);
					followupSQL = followupSQL + "Delete From " + trtab + " Where N='" + SqlEscape(frmitem(ref srcKey)) + "' And DstID=" + HttpContext.Current.Session["U_POS"] + "Œ¿";
					RS.Close();
				}

				break;
			}

			case "G101":
			case "Z002":
				// Replaces followupSQL with one update copying i8 into SrcID and src for the rows
				// of this batch.
				followupSQL = "Update " + trtab + " Set SrcID=i8,src=i8 Where B=[=BATCH]Œ¿";
				break;

			// Requires at least one row with a non-empty column 0 value in the first grid.
			case "411":
			{
				itemKey = "elmCode1";
				aObjCode = frmitem(ref itemKey);
				found = false;
				itemKey = "waterMaxLines" + aObjCode;
				int loopTo6 = Conversions.ToInteger(frmitem(ref itemKey));
				for (i = 1; i <= loopTo6; i++)
				{
					colRef = Conversions.ToString(0);
					rowRef = Conversions.ToString(i);
					string aTmpVal = frmcell(ref aObjCode, ref colRef, ref rowRef);
					i = Conversions.ToInteger(rowRef);
					if (Operators.CompareString(aTmpVal, "", false) != 0)
					{
						found = true;
						break;
					}
				}

				if (!found)
				{
					msg = "@;Cần nhập hàng hóa vào tab(Tiền hàng)!";
				}

				break;
			}

			case "412":
			{
				itemKey = "elmCode1";
				aObjCode = frmitem(ref itemKey);
				itemKey = "src" + aObjCode;
				string custSrc = frmitem(ref itemKey);
				// These checks run only when CustomerCheck returns true for the grid's src value.
				// In that case an edited 412 is rejected outright. A new 412 checks each row's
				// quantity against what remains on the order line named by that row's RefI item.
				if (CustomerCheck(ref RS, ref custSrc))
				{
					if (!IsEdit)
					{
						itemKey = "waterMaxLines" + aObjCode;
						int loopTo6 = Conversions.ToInteger(frmitem(ref itemKey));
						for (i = 1; i <= loopTo6; i++)
						{
							colRef = Conversions.ToString(0);
							rowRef = Conversions.ToString(i);
							string aTmpVal = frmcell(ref aObjCode, ref colRef, ref rowRef);
							i = Conversions.ToInteger(rowRef);
							if (Operators.CompareString(aTmpVal, "", false) != 0)
							{
								itemKey = "RefI" + aObjCode + "__" + Conversions.ToString(i);
								string remainQuery = "SELECT T801.I6 - Sum(TR.I6) Remain, T801.N ORD FROM T2011 TR LEFT JOIN HQ.TORDER T801 "
								+ "ON TR.REFI = T801.I And T801.E = 8001 WHERE TR.REFI = '" + SqlEscape(frmitem(ref itemKey)) + "' GROUP BY T801.I6, T801.N";
								RS.Open(localsetting.QryCheckRW(ref remainQuery));
								if (!RS.EOF)
								{
									object remain = RS.Fields["Remain"].Value;
									colRef = Conversions.ToString(6);
									rowRef = Conversions.ToString(i);
									string tmpVal1 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
									i = Conversions.ToInteger(rowRef);
									// Remain is the order's I6 minus the sum of I6 already booked
									// against it. For example, with remain 10 and a row quantity
									// of 12, 10 - 12 = -2 < 0, so the row is rejected and the loop
									// stops.
									if (Operators.ConditionalCompareObjectLess(Operators.SubtractObject(remain, tmpVal1), 0, false))
									{
										string msgHead = "@;Không được phép xuất hàng do lượng còn đơn hàng " + RS.Fields["ORD"].Value + " là " + RS.Fields["Remain"].Value + " < ";
										colRef = Conversions.ToString(6);
										rowRef = Conversions.ToString(i);
										string tmpVal2 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
										i = Conversions.ToInteger(rowRef);
										msg = msgHead + tmpVal2 + " at line number: " + Conversions.ToString(i) + ".";
										RS.Close();
										break;
									}

								}

								RS.Close();
							}
						}
					}
					else
					{
						msg = "@;Chứng từ 412 bán hàng toàn quốc không được phép sửa!";
					}

				}

				break;
			}

			case "Z011":
			case "Y011":
			{
				itemKey = "elmCode1";
				aObjCode = frmitem(ref itemKey);
				itemKey = "waterMaxLines" + aObjCode;
				int loopTo7 = (int)Math.Round(Conversions.ToDouble(frmitem(ref itemKey)) - 1d);

				for (i = 1; i <= loopTo7; i++)
				{
					colRef = Conversions.ToString(0);
					rowRef = Conversions.ToString(i);
					string aTmpVal = frmcell(ref aObjCode, ref colRef, ref rowRef);
					i = Conversions.ToInteger(rowRef);
					if (Operators.CompareString(aTmpVal, "", false) != 0)
					{
						// Y011 reads CustContract from the MD schema; Z011 uses the unqualified
						// table. The contract number comes from column 11 of each filled row.
						string contractHead = "Select CAcct, v_Customer.C From " + Interaction.IIf(Operators.CompareString(Strings.UCase(trTypeCode), "Y011", false) == 0, "MD.", "")
						+ "CustContract Inner Join v_Customer On Cust=v_Customer.I Inner Join MD.CreditArea On Role=CreditArea.I Where CustContract.I='";
						colRef = Conversions.ToString(11);
						rowRef = Conversions.ToString(i);
						string contractNo = frmcell(ref aObjCode, ref colRef, ref rowRef);
						i = Conversions.ToInteger(rowRef);
						RS.Open(contractHead + SqlEscape(contractNo) + "'");
						if (!RS.EOF)
						{
							itemKey = "waterClass" + aObjCode + "_" + Conversions.ToString(i);
							string classVal = frmitem(ref itemKey);
							// The contract's CAcct must equal the code part of the row's
							// waterClass item, and its customer code must equal the code part of
							// column 0. A missing contract or either mismatch stops the loop with
							// a row-numbered message.
							if (Operators.CompareString(mdef.ExtractCodePart(ref classVal), mdef.StrNull(RS.Fields[0].Value), false) != 0)
							{
								msg = "@;Số hợp đồng không khớp với Loại hình công nợ. Dòng " + Conversions.ToString(i) + ".";
								RS.Close();
								break;
							}
							colRef = Conversions.ToString(0);
							rowRef = Conversions.ToString(i);
							string custCell = frmcell(ref aObjCode, ref colRef, ref rowRef);
							i = Conversions.ToInteger(rowRef);
							if (Operators.CompareString(mdef.ExtractCodePart(ref custCell), mdef.StrNull(RS.Fields[1].Value), false) != 0)
							{
								msg = "@;Số hợp đồng không khớp với mã khách. Dòng " + Conversions.ToString(i) + ".";
								RS.Close();
								break;
							}
						}
						else
						{
							msg = "@;Không tìm thấy hợp đồng. Dòng " + Conversions.ToString(i) + ".";
							RS.Close();
							break;
						}

						RS.Close();

					}
				}

				break;
			}

			case "IVX":
			{
				// The linkrefs item is a semicolon-separated list of pairs split on a colon. For
				// example, "10:20;11:21" queues two IVXLinks inserts, each with the [=BATCH] token
				// between the two parts. An edit with no linkrefs is refused.
				itemKey = "linkrefs";
				if (Operators.CompareString(frmitem(ref itemKey), "", false) != 0)
				{
					itemKey = "linkrefs";
					string[] EV = Strings.Split(frmitem(ref itemKey), ";", -1, CompareMethod.Binary);
					int loopTo8 = Information.UBound(EV, 1);
					for (i = 0; i <= loopTo8; i++)
					{
						string[] Stl = Strings.Split(EV[i], ":", -1, CompareMethod.Binary);
						followupSQL = followupSQL + "Insert Into IVXLinks Values('" + SqlEscape(Stl[0]) + "',[=BATCH],'" + SqlEscape(Stl[1]) + "')Œ¿";
					}
				}
				else if (IsEdit)
				{
					msg = "@;Không cho phép sửa hóa đơn IVX.";
				}

				break;
			}
		}

		// When editing a WS3, every pump code in this batch's child transactions must still appear
		// as a code part in column 0 of the second grid (elmCode2). A pump missing from the grid
		// stops the scan.
		if (Operators.CompareString(Strings.UCase(trTypeCode), "WS3", false) == 0)
		{
			if (IsEdit)
			{
				string pumpQuery = "Select Pump.C As PumpCode From " + trtab + " T1 Inner " + "Join " + trtab + " T2 On T1.I = T2.RefI Inner Join Pump On T2.WaterID=Pump.I " + "Where T1.B=" + Conversions.ToString(Batch);
				RS.Open(localsetting.QryCheckRW(ref pumpQuery));
				if (!RS.EOF)
				{
					itemKey = "elmCode2";
					aObjCode = frmitem(ref itemKey);
					while (!RS.EOF)
					{
						found = false;
						itemKey = "waterMaxLines" + aObjCode;
						int loopTo9 = Conversions.ToInteger(frmitem(ref itemKey));
						for (i = 1; i <= loopTo9; i++)
						{
							string pumpCode = Conversions.ToString(RS.Fields["PumpCode"].Value);
							colRef = Conversions.ToString(0);
							rowRef = Conversions.ToString(i);
							string aNewValue = frmcell(ref aObjCode, ref colRef, ref rowRef);
							i = Conversions.ToInteger(rowRef);
							if (Operators.CompareString(pumpCode, mdef.ExtractCodePart(ref aNewValue), false) == 0)
							{
								found = true;
								break;
							}
						}
						if (!found)
						{
							msg = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)";
							break;
						}
						RS.MoveNext();

					}
				}
				RS.Close();
			}
		}

		// A non-negative SetORIndex result is treated as the type being one of V422, V423, 411 or
		// 412. When editing, each child row's WaterID must equal some entry of mainwaters from
		// index 1 up to the first grid's line count.
		if (mdef.SetORIndex((object)Strings.UCase(trTypeCode), "V422", "V423", "411", "412") >= 0)
		{
			if (IsEdit)
			{
				string childQuery = "Select T2.WaterID, T2.I6 As Qty From " + trtab + " T1 Inner Join " + trtab + " T2 On T1.I = T2.RefI Where T1.B=" + Conversions.ToString(Batch);
				RS.Open(localsetting.QryCheckRW(ref childQuery));
				if (!RS.EOF)
				{
					itemKey = "elmCode1";
					aObjCode = frmitem(ref itemKey);
					while (!RS.EOF)
					{
						found = false;
						itemKey = "waterMaxLines" + aObjCode;
						int loopTo10 = Conversions.ToInteger(frmitem(ref itemKey));
						for (i = 1; i <= loopTo10; i++)
						{
							if (Operators.ConditionalCompareObjectEqual(RS.Fields["WaterID"].Value, mainwaters[i], false))
							{
								found = true;
								break;
							}
						}
						if (!found)
						{
							msg = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)";
							break;
						}
						RS.MoveNext();

					}
				}
				RS.Close();
			}
		}

		// The credit check runs only when no message has been set so far, a credit area is given,
		// and the type is not 412C, Z002, CK1 or IV2.
		if (Operators.CompareString(msg, "", false) == 0 && Operators.CompareString(creditarea, "", false) != 0 && Operators.CompareString(Strings.UCase(trTypeCode), "412C", false) != 0 && Operators.CompareString(Strings.UCase(trTypeCode), "Z002", false) != 0 && Operators.CompareString(Strings.UCase(trTypeCode), "CK1", false) != 0 && Operators.CompareString(Strings.UCase(trTypeCode), "IV2", false) != 0)
		{
			string aPOSCode = Conversions.ToString(HttpContext.Current.Session["U_POS"]);
			itemKey = "elmCode1";
			string srcKey = "src" + frmitem(ref itemKey);
			string custSrc = frmitem(ref srcKey);
			string aCustCode = mdef.ExtractCodePart(ref custSrc);
			// Angle brackets are written where double quotes belong, and the two Replace calls
			// below turn every one of them into char 34. One line with code X and quantity 5 adds
			// {"ProductCode":"X","Price":"-1","Qty":"5","SubTotal":"-1"} to TRXLines.
			string jsonx = "{<PLXID>:<-1>,<CompanyCode>:<-1>,<POSCode>:<-1>,<TRXDate>:<" + Conversions.ToString(TrDate) + ">,<CreditArea>:<" + creditarea + ">,<TRXLines>:[";
			itemKey = "elmCode1";
			aObjCode = frmitem(ref itemKey);
			itemKey = "waterMaxLines" + aObjCode;
			int loopTo11 = Conversions.ToInteger(frmitem(ref itemKey));
			for (i = 1; i <= loopTo11; i++)
			{
				colRef = Conversions.ToString(0);
				rowRef = Conversions.ToString(i);
				string newValueAA1 = frmcell(ref aObjCode, ref colRef, ref rowRef);
				i = Conversions.ToInteger(rowRef);
				if (Operators.CompareString(newValueAA1, "", false) != 0)
				{
					colRef = Conversions.ToString(0);
					rowRef = Conversions.ToString(i);
					string tempString = frmcell(ref aObjCode, ref colRef, ref rowRef);
					i = Conversions.ToInteger(rowRef);
					string productCode = mdef.ExtractCodePart(ref tempString);
					colRef = Conversions.ToString(6);
					rowRef = Conversions.ToString(i);
					string tmpVal11 = frmcellNum(ref aObjCode, ref colRef, ref rowRef);
					i = Conversions.ToInteger(rowRef);
					jsonx = jsonx + "{<ProductCode>:<" + productCode + ">,<Price>:<-1>,<Qty>:<" + tmpVal11 + ">,<SubTotal>:<-1>},";
				}
			}
			// The line loop leaves a trailing comma after the last entry; RemoveLastChar is
			// applied to the text before "]}" closes the array and the object.
			jsonx = mdef.RemoveLastChar(ref jsonx) + "]}";
			jsonx = Strings.Replace(jsonx, "<", char.ConvertFromUtf32(34), 1, -1, CompareMethod.Binary);
			jsonx = Strings.Replace(jsonx, ">", char.ConvertFromUtf32(34), 1, -1, CompareMethod.Binary);
			// When editing, the filter excludes rows whose B equals this batch; the filter is
			// passed to clsCustCredit together with elmTotalsDisp[1].
			string editFilter = Conversions.ToString(Interaction.IIf(IsEdit, " And B<>" + Conversions.ToString(Batch), ""));
			clsCustCredit Credit = new clsCustCredit(ref jsonx, ref RS, ref aPOSCode, ref aCustCode, ref elmTotalsDisp[1], ref trtab, ref editFilter);
			string tmpMsg = "";
			msg = "";
			// msg is cleared before the call and filled through the ref argument. The returned
			// value replaces creditarea for the caller. A non-zero VarType turns msg into an
			// error, using the text the call set or else the numeric code.
			creditarea = Credit.mCreditCheck(ref tmpMsg, ref VarType, ref msg);
			if (VarType != 0)
			{
				if (Operators.CompareString(msg, "", false) != 0)
				{
					msg = "@;" + msg;
				}
				else
				{
					msg = "@;Error Code: " + Conversions.ToString(VarType);
				}
			}

			Credit.Close();
			Credit = null;
			// This comparison is case-sensitive, unlike the upper-cased checks above. An edited
			// 412 that already has an IVXLinks row for this batch is refused, and that message
			// replaces any message from the credit check.
			if (Operators.CompareString(trTypeCode, "412", false) == 0)
			{
				if (IsEdit)
				{
					RS.Open("Select IVXLinks.IVB From " + trtab + " TR Inner Join IVXLinks On TR.I=TRXI Where TR.B=" + Conversions.ToString(Batch));
					if (!RS.EOF)
					{
						msg = "@;Chứng từ đã xuất hóa đơn (IVX #" + RS.Fields[0].Value + "). Không cho phép sửa.";
					}
					RS.Close();
				}
			}
		}

		return msg;
	}
}
}
