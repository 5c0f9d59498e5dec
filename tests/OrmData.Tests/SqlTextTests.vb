''' <summary>
''' What OrmDb builds as text for each dialect, with no database.
''' </summary>
Public Class SqlTextTests

    ''' <summary>
    ''' Builds an OrmDb with only the dialect set, so these tests cover text generation that needs
    ''' no server or credentials.
    ''' </summary>
    Private Shared Function NewDb(dialect As OrmDb.SqlDialect) As OrmDb
        Return New OrmDb With {.SelctedSQLDialect = dialect}
    End Function

    <Fact>
    Public Sub ConnectionStringForEachDialect()
        Dim db As New OrmDb With {.SelctedSQLDialect = OrmDb.SqlDialect.SQLServer, .IP = "host,1433", .DatabaseName = "Shop",
                                  .Username = "sa", .Password = "pw"}
        Assert.Equal("Data Source=host,1433;Initial Catalog=Shop;User Id=sa;Password=pw;", CStr(db.ConnectionString))
        ' One instance is switched between dialects, so ConnectionString must be rebuilt from the
        ' current properties on each read.
        db.SelctedSQLDialect = OrmDb.SqlDialect.Access
        db.DatabaseName = "C:\shop.mdb"
        ' For Access, DatabaseName is the file path and the user is always Admin, whatever
        ' Username holds.
        Assert.Equal("Driver={Microsoft Access Driver (*.mdb)};Dbq=C:\shop.mdb;Uid=Admin;Pwd=pw", CStr(db.ConnectionString))
        ' An empty password drops the whole Pwd segment, separator included.
        db.Password = ""
        Assert.Equal("Driver={Microsoft Access Driver (*.mdb)};Dbq=C:\shop.mdb;Uid=Admin", CStr(db.ConnectionString))
        db.SelctedSQLDialect = OrmDb.SqlDialect.Mysql
        ' The lambda is needed so the exception is raised inside Assert.Throws.
        Assert.Throws(Of NotImplementedException)(Function() CStr(db.ConnectionString))
    End Sub

    <Fact>
    Public Sub StringsAndNumbers()
        Dim sql = NewDb(OrmDb.SqlDialect.SQLServer)
        Dim acc = NewDb(OrmDb.SqlDialect.Access)
        ' Quotes are doubled in both dialects; Access also splices the question mark back in as
        ' chr(63), closing and reopening the literal around it.
        Assert.Equal("'l''aria?'", sql.fStr("l'aria?"))
        Assert.Equal("'l''aria'& chr(63) &''", acc.fStr("l'aria?"))
        ' Nothing gives an empty literal for strings but NULL for numbers; whitespace-only input
        ' also counts as missing for fNum and fDbl.
        Assert.Equal("''", sql.fStr(Nothing))
        Assert.Equal("NULL", sql.fNum(Nothing))
        Assert.Equal("NULL", sql.fNum(" "))
        Assert.Equal("1.5", sql.fNum(1.5))
        Assert.Equal("2.5", sql.fDbl("2,5"))
        Assert.Equal("NULL", sql.fDbl(" "))
        Assert.Equal("1", sql.fBool(True))
        Assert.Equal("0", sql.fBool(False))
        Assert.Equal("'S'", acc.fBool("True"))
        Assert.Equal("'N'", acc.fBool("False"))
        Assert.Equal("NULL", acc.fBool(""))
        Assert.True(sql.Bool("1"))
        Assert.False(sql.Bool("0"))
        Assert.Equal(" REPLACE(CAST(X AS DECIMAL(12,2)),'.',',') ", sql.fImpR("X"))
        ' The overload with 2 divides by 100 first, so 1234 renders as 12,34.
        Assert.Equal(" REPLACE(CAST(CAST(X AS DECIMAL(12,2))/100 AS DECIMAL(12,2)),'.',',')", sql.fImpR("X", 2))
    End Sub

    <Fact>
    Public Sub Dates()
        Dim sql = NewDb(OrmDb.SqlDialect.SQLServer)
        Dim acc = NewDb(OrmDb.SqlDialect.Access)
        Assert.Equal("NULL", sql.fDate(Nothing))
        Assert.Equal("NULL", sql.fDate(" "))
        ' Dots in the time become colons, keeping day-first order.
        Assert.Equal("'15/12/2026 10:30:00'", sql.fDate("15/12/2026 10.30.00"))
        Assert.Equal("'15/12/2026'", acc.fDate("15/12/2026"))
        Assert.Equal("NULL", CStr(acc.fDateCmp(Nothing)))
        Assert.Equal("'15/12/2026 10:30'", CStr(sql.fDateCmp("15/12/2026 10.30")))
        ' Access comparisons need a hash-delimited year-first literal, so 15/12/2026 turns into
        ' #2026/12/15#.
        Assert.Equal("#2026/12/15#", CStr(acc.fDateCmp("15/12/2026")))
        ' The column is sliced as ddmmyyyy: characters 1-2 day, 3-4 month, 5-8 year.
        Assert.Equal("Mid(D,5,4) & '/' & Mid(D,3,2) & '/' & Mid(D,1,2)", acc.FormatDateYYYYMMDD("D"))
        Assert.Equal("Cstr(IIf(Mid(D,3,2) IS NULL,'',Mid(D,3,2))) & Cstr(IIf('/' IS NULL,'','/')) & Cstr(IIf(Mid(D,5,4) IS NULL,'',Mid(D,5,4)))",
                     acc.FormatDateMMYYYY("D"))
    End Sub

    <Fact>
    Public Sub Expressions()
        Dim sql = NewDb(OrmDb.SqlDialect.SQLServer)
        Dim acc = NewDb(OrmDb.SqlDialect.Access)
        Const castC As String = "CAST(C AS VARCHAR(1000))"
        Dim sqlC As String = "CASE  WHEN " & castC & " = '' OR " & castC & " IS NULL THEN '' ELSE " & castC & " END "
        Assert.Equal("CASE  WHEN C IS NULL THEN 0 ELSE C END ", CStr(sql.IsNULL("C", "0")))
        Assert.Equal("IIf(C IS NULL,0,C)", CStr(acc.IsNULL("C", "0")))
        ' SQL Server casts the column and maps empty or null to '' before +, so one null operand
        ' cannot null the result; Access wraps each side in Cstr(IIf(...)) and joins with &.
        Assert.Equal("'a' + " & sqlC, sql.Concat("'a'", "C"))
        Assert.Equal("Cstr(IIf('a' IS NULL,'','a')) & Cstr(IIf(C IS NULL,'',C))", acc.Concat("'a'", "C"))
        ' Zeros equal to the width are prefixed and the rightmost kept, so 7 at width 3 gives 007;
        ' in the Access call, True appends them and keeps the leftmost.
        Assert.Equal(" RIGHT('000' + " & sqlC & ",3)", sql.fPad("C", 3))
        Assert.Equal(" LEFT(Cstr(IIf(C IS NULL,'',C)) & Cstr(IIf('000' IS NULL,'','000')),3)", acc.fPad("C", 3, True))
        Assert.Equal("RIGHT(Cstr(IIf('**' IS NULL,'','**')) & Cstr(IIf(IIf(C IS NULL,'',CStr(C)) IS NULL,'',IIf(C IS NULL,'',CStr(C)))),2)",
                     CStr(acc.fPad("C", "*", True, 2)))
        Assert.Equal("CASE  WHEN IsNumeric(C)=1 THEN CAST(CAST(C AS bigint) AS varchar(8000)) ELSE C END ", CStr(sql.fStrRimuoviZeroIniziali("C")))
        ' Non-numeric values get a bigint sentinel placing them last in either direction, with the
        ' raw column as tie-breaker; Access returns the column alone.
        Assert.Equal("CASE  WHEN IsNumeric(C)=1 THEN CAST(C AS bigint) ELSE -9223372036854775807 END ,C DESC", sql.fOrdinamentoNumerico("C", True))
        Assert.Equal("CASE  WHEN IsNumeric(C)=1 THEN CAST(C AS bigint) ELSE 9223372036854775807 END ,C", sql.fOrdinamentoNumerico("C"))
        Assert.Equal("C", acc.fOrdinamentoNumerico("C", True))
        ' Start 2, length 1: the text before position 2 and after position 2 surround the new
        ' value.
        Assert.Equal("LEFT(C, 2-1) & 'x'  &  MID(C, 2 + 1)", CStr(acc.Stuff("C", "2", "1", "'x'")))
        Assert.Equal("IIf(C IS NULL,0,C)", acc.ValueIfNull("C", "0", False))
        Assert.Equal("CASE  WHEN C=1 THEN 2 ELSE C END ", CStr(sql.ValueIfValue("C", "1", "2")))
    End Sub

    <Fact>
    Public Sub Filters()
        Dim sql = NewDb(OrmDb.SqlDialect.SQLServer)
        Dim acc = NewDb(OrmDb.SqlDialect.Access)
        Assert.Equal("F LIKE '%a%' AND F LIKE '%b%'", sql.fTutteLeParoleInLike("a b", "F"))
        Assert.Equal("F LIKE '%a%'", acc.fTutteLeParoleInLike("a", "F"))
        ' Empty entries are skipped, and an empty list yields 1=0, matching no rows.
        Assert.Equal("(F='a' OR F='b' )", sql.OrFilter(New List(Of String) From {"a", "", "b"}, "F"))
        Assert.Equal("(1=0 )", sql.OrFilter(New List(Of String), "F"))
        Assert.Equal("(F=1 OR F=2 )", sql.InFilter(New List(Of String) From {"1", "2"}, "F", numeric:=True))
        Assert.Equal("(F LIKE '%a%' )", sql.InFilter(New List(Of String) From {"a"}, "F", filtroLike:=True))
        Assert.Equal("(F='a' )", acc.InFilter(New List(Of String) From {"a"}, "F"))
        ' A list holding only empty strings falls back to 1=0 as well.
        Assert.Equal("(1=0 )", sql.InFilter(New List(Of String) From {""}, "F"))
        ' The four cases cover containment either way and partial overlap at each end.
        Assert.Equal("(     (a <= c AND b >= d)  OR (a >= c AND b <= d)  OR (a <  c AND b >  c)  OR (a <  d   AND b >  d)  )",
                     CStr(sql.OverlappedInterval("a", "b", "c", "d")))
    End Sub

    <Fact>
    Public Sub JetLockSettingIsANoOpOffWindows()
        Dim acc = NewDb(OrmDb.SqlDialect.Access)
        ' Passes if the increase and reset calls complete without throwing.
        acc.LockPerFileIncrease()
        acc.LockPerFileReset()
    End Sub

    <Fact>
    Public Sub CloneCopiesTheSettings()
        Dim db As New OrmDb With {.SelctedSQLDialect = OrmDb.SqlDialect.Access, .DatabaseName = "a.mdb", .Password = "pw"}
        ' The copy must be a new instance carrying the same settings, shown by an identical
        ' connection string.
        Dim copy As OrmDb = db.Clone()
        Assert.NotSame(db, copy)
        Assert.Equal(CStr(db.ConnectionString), CStr(copy.ConnectionString))
    End Sub

End Class
