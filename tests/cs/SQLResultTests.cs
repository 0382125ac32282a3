/*
 * Runs SQLCache and the BOSL.localsetting query guards against the MD.P table through VBTests.Db.
 * getIDSQLCached turns a "code - name" text into the row's id, or -1 when there is none, and keeps
 * its answers between calls. The guards hand back a statement they accept unchanged and throw for
 * the rest.
 */
using System;
using SQLResult;
using Xunit;
using static VBTests.Db;

public class SQLResultTests
{
    [Fact]
    public void CodeToIdFoundNotFoundCachedAndFiltered()
    {
        Exec("Delete From MD.P", "Insert Into MD.P (c, n, i) Values ('DO', 'Diesel', 7), ('RON95', 'Gasoline', 8)");
        // The cache is static, so it is emptied first; otherwise answers left by other tests could
        // stand in for the lookups here.
        SQLCache.cachedSQLResults.Clear();
        var rs = NewRS();
        string tab = "MD.P", code = "DO - Diesel", missing = "XX - None";
        Assert.Equal(7L, SQLCache.getIDSQLCached(ref rs, ref tab, ref code));
        Assert.Equal(-1L, SQLCache.getIDSQLCached(ref rs, ref tab, ref missing));
        // Cached: the row is gone, the id is still answered.
        Exec("Delete From MD.P Where C='DO'");
        Assert.Equal(7L, SQLCache.getIDSQLCached(ref rs, ref tab, ref code));
        // "J" adds field 6 of the syntax as a filter, with its request placeholders filled.
        VBTests.WebContext.NewContext("kind=Gas%25");
        // kind=Gas%25 decodes to Gas%, so the filter becomes N Like 'Gas%', which Gasoline matches
        // and Diesel does not.
        string gas = "RON95", diesel = "DO", syntax = "J,>1,>2,>3,>4,>5,>N Like '[^kind]'";
        Assert.Equal(8L, SQLCache.getIDSQLCached(ref rs, ref tab, ref gas, ref syntax));
        // The Diesel row exists again, so the -1 below comes from the filter and not from a
        // missing row.
        Exec("Insert Into MD.P (c, n, i) Values ('DO', 'Diesel', 7)");
        Assert.Equal(-1L, SQLCache.getIDSQLCached(ref rs, ref tab, ref diesel, ref syntax));
    }

    [Fact]
    public void GuardAcceptsReadsAndPlainWritesAndRefusesTheRest()
    {
        // The semicolon and the word delete sit inside quotes, so this read passes unchanged.
        string read = "Select I From MD.P Where C='a;b' Or N='delete x'";
        Assert.Equal(read, BOSL.localsetting.QryCheckRW(ref read));
        string write = "Update MD.P Set N='x' Where C='DO'";
        Assert.Equal(write, BOSL.localsetting.QryCheckRW(ref write));
        // A second statement after the semicolon is refused even though the first one only reads.
        string piggyback = "Select I From MD.P; Delete From MD.P";
        Assert.Equal("Data update are disabled", Assert.Throws<Exception>(() => BOSL.localsetting.QryCheckRW(ref piggyback)).Message);
        string into = "Select I into x From MD.P";
        Assert.Throws<Exception>(() => SQLCache.QryReadCheck(ref into));
        string comment = "Delete From MD.P -- all";
        Assert.Equal("SQL comments are disabled", Assert.Throws<Exception>(() => SQLCache.SQLCMDCheck(ref comment)).Message);
        Assert.Equal("SQL comments are disabled", Assert.Throws<Exception>(() => BOSL.localsetting.QryCheckRW(ref comment)).Message);
        // Inside quotes, -- is text and not a comment.
        string quoted = "Update MD.P Set N='a--b'";
        Assert.Equal(quoted, SQLCache.SQLCMDCheck(ref quoted));
    }
}
