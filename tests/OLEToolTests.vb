Imports System.Data.OleDb

' OLE DB (Jet / ACE) exists on Windows only: these cover the parts that touch no OleDb object.
Public Class OLEToolTests
    <Fact>
    Public Sub OleParameterHelpers()
        ' Type names are matched regardless of case, as "varwchar" and "GUID" show, and a name
        ' with no match yields OleDbType.Empty.
        Assert.Equal({OleDbType.VarWChar, OleDbType.Integer, OleDbType.Guid, OleDbType.Empty},
                     {"varwchar", "Integer", "GUID", "unknown"}.Select(AddressOf DBOLETool.GetOleDbParamDataType).ToArray())
        ' An empty string becomes Nothing for String but stays "" for AnsiString; DBNull becomes
        ' Nothing for Int32, and other values pass through.
        Assert.Null(DBOLETool.GetOleParamVal("", DbType.String))
        Assert.Null(DBOLETool.GetOleParamVal(DBNull.Value, DbType.Int32))
        Assert.Equal("", DBOLETool.GetOleParamVal("", DbType.AnsiString))
        Assert.Equal(5, DBOLETool.GetOleParamVal(5, DbType.Int32))
        ' Text length is counted after trimming, so "  ab " gives 2; Nothing gives 0, and a
        ' non-text type gives -1.
        Assert.Equal(2, DBOLETool.GetOleParamDataLength("VarChar", "  ab "))
        Assert.Equal(0, DBOLETool.GetOleParamDataLength("WChar", Nothing))
        Assert.Equal(-1, DBOLETool.GetOleParamDataLength("Integer", 5))
        Assert.Equal(3, DBOLETool.GetOleParamDataLength(SqlDbType.NVarChar, "abc"))
        Assert.Equal(-1, DBOLETool.GetOleParamDataLength(SqlDbType.Int, 5))
        Assert.Equal({SqlDbType.VarChar, SqlDbType.NVarChar, SqlDbType.Bit, SqlDbType.Int, SqlDbType.DateTime2, SqlDbType.BigInt},
                     {"AnsiString", "string", "Boolean", "Int32", "DateTime2", "unknown"}.Select(AddressOf DBOLETool.GetDbDataType).ToArray())
    End Sub

    <Fact>
    Public Sub TempTableNameByDateTime()
        ' The start is taken one second early because the stamp in the name has whole-second
        ' precision and could otherwise fall before a sub-second start time.
        Dim before As Date = Date.Now.AddSeconds(-1)
        Dim name As String = DBCreateTempDT.GetTempTableNameByDateTime()
        Assert.Matches("^##MyTmpDT_\d{21}$", name)
        ' Skipping the ten characters of "##MyTmpDT_" leaves 14 digits of local date and time; the
        ' remaining seven digits are not checked here.
        Dim stamp As Date = Date.ParseExact(name.Substring(10, 14), "yyyyMMddHHmmss", Nothing)
        Assert.InRange(stamp, before, Date.Now)
        Assert.Matches("^#Orders_\d{21}$", DBCreateTempDT.GetTempTableNameByDateTime("#Orders"))
        ' An empty prefix falls back to the default "##MyTmpDT".
        Assert.Matches("^##MyTmpDT_\d{21}$", DBCreateTempDT.GetTempTableNameByDateTime(""))
    End Sub
End Class
