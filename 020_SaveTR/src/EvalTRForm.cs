using System.Web;
using BOSG;

namespace SaveTR
{
// The transaction form as BeforeUpdateEval reads it: plain fields, and the grids' cells, named
// i<grid>_<column>__<row> as the form's scripts name them (TRX.TR1.Buildcalcjs).
public sealed partial class EvalTR
{
	private static string frmitem(ref string key)
	{
		return HttpContext.Current.Request[key] ?? "";
	}

	private static string frmcell(ref string grid, ref string col, ref string row)
	{
		string key = "i" + grid + "_" + col + "__" + row;
		return frmitem(ref key);
	}

	// A number cell without its thousands separators; an empty cell is 0.
	private static string frmcellNum(ref string grid, ref string col, ref string row)
	{
		string s = mdef.RemNumSepr(frmcell(ref grid, ref col, ref row)).Trim();
		return s == "" ? "0" : s;
	}

	// Whether the 412 order checks apply: the document's customer is one of the customers.
	private static bool CustomerCheck(ref ADODB.Recordset RS, ref string custSrc)
	{
		string code = mdef.ExtractCodePart(ref custSrc);
		if (code == "") return false;
		return mdef.GetSQLVal(ref RS, "Select I From v_Customer Where C='" + SqlEscape(code) + "'") != "";
	}
}
}
