/*
 * Checks VCFWCFCalc against small seeded tables. MD.VCFTable holds density rows with one column
 * per quarter degree, and MD.T53B holds temperature, observed density and density at 15 rows.
 * Results come back rounded to four decimals, and 0 when the density falls outside the table.
 */
using VCFWCF;
using Xunit;
using static VBTests.Db;

public class VCFWCFTests
{
    /// <summary>
    /// The static constructor seeds both tables once, before any test of the class runs.
    /// </summary>
    static VCFWCFTests()
    {
        Exec("Delete From MD.VCFTable", "Delete From MD.T53B",
             "Insert Into MD.VCFTable (dens_15, t2000, t2025, t2050) Values (0.844, 0.99560, 0.99512, 0.99490), (0.846, 0.99570, 0.99522, 0.99500)",
             "Insert Into MD.T53B Values (20.25, 0.8400, 0.8430), (20.25, 0.8420, 0.8450), (20.5, 0.8420, 0.8452), (20.5, 0.8440, 0.8471)");
    }

    [Fact]
    public void VolumeCorrectionOnAndBetweenTheDensityGrid()
    {
        var rs = NewRS();
        // 20.3 C snaps to 20.25 (column t2025), 20.4 C to 20.5 (t2050).
        Assert.Equal(0.9951, VCFWCFCalc.CalVCF(ref rs, 20.3, 0.844));
        // 0.99490 here and 0.99512 above come back rounded to four decimals, as 0.9949 and 0.9951.
        Assert.Equal(0.9949, VCFWCFCalc.CalVCF(ref rs, 20.4, 0.844));
        // 0.8456 lies between 0.844 and 0.846: 0.2 * 0.99512 + 0.8 * 0.99522 = 0.99520.
        Assert.Equal(0.9952, VCFWCFCalc.CalVCF(ref rs, 20.3, 0.8456));
        // No row for the density.
        Assert.Equal(0.0, VCFWCFCalc.CalVCF(ref rs, 20.3, 0.900));
        // State 0 means the recordset was left closed after the calls.
        Assert.Equal(0, rs.State);
    }

    [Fact]
    public void WeightCorrection()
    {
        // Both expected values lie 0.0011 below the density and are compared to 10 decimals. A
        // negative density gives 0.
        Assert.Equal(0.8439, VCFWCFCalc.CalWCF(0.845), 10);
        Assert.Equal(0.8445, VCFWCFCalc.CalWCF(0.8456), 10);
        Assert.Equal(0.0, VCFWCFCalc.CalWCF(-1));
    }

    [Fact]
    public void DensityAt15InsideAndOutsideTheTableInBothDialects()
    {
        var rs = NewRS();
        // Dtt 0.841 lies between 0.840 (D15 0.843) and 0.842 (D15 0.845) at 20.25 C.
        Assert.Equal(0.844, VCFWCFCalc.DTT2D15(ref rs, 20.3, 0.841));
        Assert.Equal(0.844, VCFWCFCalc.DTT2D15SQL(ref rs, 20.3, 0.841));
        Assert.Equal(0.845, VCFWCFCalc.DTT2D15(ref rs, 20.3, 0.842));
        Assert.Equal(0.0, VCFWCFCalc.DTT2D15(ref rs, 20.3, 0.9));
        Assert.Equal(0.0, VCFWCFCalc.DTT2D15SQL(ref rs, 20.3, 0.83));
    }
}
