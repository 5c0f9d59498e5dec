<OrmTableDefinition("Vals")>
Public Class TestValues
    Inherits OrmTable

    <OrmColumnDefinition("K", PrimaryKey:=True)>
    Public Property K As Integer
    <OrmColumnDefinition> Public Property D As DateTime
    <OrmColumnDefinition> Public Property ND As DateTime?
    <OrmColumnDefinition> Public Property S As String
    <OrmColumnDefinition> Public Property I As Integer
    <OrmColumnDefinition> Public Property NI As Integer?
    <OrmColumnDefinition> Public Property L As Long
    <OrmColumnDefinition> Public Property NL As Long?
    <OrmColumnDefinition> Public Property Dbl As Double
    <OrmColumnDefinition> Public Property NDbl As Double?
End Class

''' <summary>
''' Maps a Boolean onto the text column S of the same Vals table; it is saved just once, in
''' ValuesOfEachColumnTypeAndNullGoBothWays, where that save must throw NotImplementedException.
''' </summary>
<OrmTableDefinition("Vals")>
Public Class TestBoolean
    Inherits OrmTable

    <OrmColumnDefinition("K", PrimaryKey:=True)>
    Public Property K As Integer
    <OrmColumnDefinition("S")>
    Public Property Flag As Boolean
End Class

''' <summary>
''' Saving, loading, updating and deleting through OrmDb and OrmTable, on the SQL Server stand-in started in this process.
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Lazy runs this once, on the first read of Server.Value by whichever test instance comes
    ''' first; port 0 lets the system choose a free port, and the folder is removed when the process
    ''' exits.
    ''' </summary>
    Private Shared ReadOnly Server As New Lazy(Of SqlServer.TdsServer)(
        Function()
            Dim folder = IO.Directory.CreateTempSubdirectory("ormdata-tests").FullName
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() IO.Directory.Delete(folder, True)
            Dim s As New SqlServer.TdsServer(0, IO.Path.Combine(folder, "tests.db"))
            s.Start()
            Return s
        End Function)

    Private ReadOnly db As New OrmDb With {.SelctedSQLDialect = OrmDb.SqlDialect.SQLServer, .IP = "127.0.0.1," & Server.Value.Port,
                                           .DatabaseName = "tests"}

    ''' <summary>
    ''' Rebuilding all three tables before each test is what lets assertions such as IDs 1 and 2, or
    ''' ProssimoID returning 1, hold whatever order the tests run in.
    ''' </summary>
    Public Sub New()
        For Each t In {"Parent", "Child", "Vals"}
            db.ExecQry("DROP TABLE IF EXISTS " & t)
        Next
        db.ExecQry("CREATE TABLE Parent (ID INT PRIMARY KEY, Name NVARCHAR(50), Born DATETIME, Amount FLOAT)")
        db.ExecQry("CREATE TABLE Child (ChildID INT PRIMARY KEY, ParentID INT, Label NVARCHAR(50))")
        db.ExecQry("CREATE TABLE Vals (K INT, D DATETIME, ND DATETIME, S NVARCHAR(50), I INT, NI INT, L BIGINT, NL BIGINT, Dbl FLOAT, NDbl FLOAT)")
    End Sub

    Private Function Count(tableAndFilter As String) As Integer
        Dim tbl As DataTable = Nothing
        ' tableAndFilter is pasted straight after FROM, so a WHERE clause can ride along, as in
        ' the NULL check of the value test.
        db.ExecQry("SELECT COUNT(*) FROM " & tableAndFilter, tbl)
        Return CInt(tbl.Rows(0)(0))
    End Function

    Private Function SaveFamily(name As String, ParamArray labels As String()) As Parent
        Dim p As New Parent(db) With {.Name = name}
        For Each label In labels
            p.Children.Add(New Child With {.Label = label})
        Next
        p.SaveChanges(True)
        Return p
    End Function

    Private Function Load(id As Integer?) As Parent
        Dim p As New Parent(db) With {.ID = id}
        p.GetFromDatabase(p, True)
        Return p
    End Function

    <Fact>
    Public Sub SaveChangesInsertsWithTheNextKey()
        Dim first As New Parent(db) With {.Name = "a"}
        first.SaveChanges()
        Dim second As New Parent(db) With {.Name = "b"}
        second.SaveChanges()
        ' Both tables start empty and have no IDENTITY column, so the keys come from the ORM: 1
        ' for the first row, then 2, the same next-key rule that ProssimoID shows.
        Assert.Equal(1, first.ID)
        Assert.Equal(2, second.ID)
        Assert.Equal(2, Count("Parent"))
        Assert.Equal("b", Load(2).Name)
    End Sub

    <Fact>
    Public Sub SaveChangesWithRelatedCopiesTheParentKeyToEachChild()
        SaveFamily("a")
        Dim p = SaveFamily("b", "x", "y")
        Assert.Equal({2, 2}, p.Children.Select(Function(c) c.ParentID.Value))
        Assert.Equal({1, 2}, p.Children.Select(Function(c) c.ChildID.Value))
        Assert.Equal(2, Count("Child"))
        ' Both children hold ParentID 2, yet the expected list is (2), so JoinCode lists each
        ' value once, unlike JoinResults below, which gives (1,1) for two rows.
        Assert.Equal("(2)", db.JoinCode("Child", "ParentID", "", False))
        p.Children(0).Label = "saved again"
        p.SaveChanges(True)
        ' A second SaveChanges(True) on the same objects updates the children rather than
        ' inserting new ones, so the count stays at 2.
        Assert.Equal(2, Count("Child"))
        Assert.Equal("saved again", Load(2).Children(0).Label)
    End Sub

    <Fact>
    Public Sub UpdateWritesALoadedEntityBackByItsKey()
        SaveFamily("a")
        SaveFamily("b")
        Dim p = Load(1)
        p.Name = "changed"
        p.SaveChanges()
        Assert.Equal("changed", Load(1).Name)
        Assert.Equal("b", Load(2).Name)
        Assert.Equal(2, Count("Parent"))
    End Sub

    <Fact>
    Public Sub GetFromDatabaseFillsTheChildrenAndFailsOnAMissingKey()
        SaveFamily("a", "x", "y")
        Dim p = Load(1)
        Assert.Equal("a", p.Name)
        Assert.True(p.EntityFromDatabase AndAlso p.RelatedEntitiesLoaded)
        Assert.Equal({"x", "y"}, p.Children.Select(Function(c) c.Label))
        Assert.True(p.Children.All(Function(c) c.EntityFromDatabase AndAlso c.ParentID = 1))
        Dim missing As New Parent(db) With {.ID = 99}
        Dim ex = Assert.Throws(Of Exception)(Sub() missing.GetFromDatabase(missing))
        Assert.Equal("Entità non presente nel database", ex.Message)
        Assert.Null(missing.Connection)
    End Sub

    <Fact>
    Public Sub DeleteWithCascadeRemovesTheChildrenFirst()
        SaveFamily("a", "x", "y")
        SaveFamily("b", "z")
        Load(1).Delete(True)
        Assert.Equal("(2)", db.JoinCode("Parent", "ID", "", False))
        Assert.Equal("(2)", db.JoinCode("Child", "ParentID", "", False))
        Dim p = Load(2)
        Using conn = db.GetNewConnection()
            ' With the caller's connection and transaction set, the same cascade must work; the
            ' count of 0 is only checked after Commit.
            p.Connection = conn
            p.Transaction = conn.BeginTransaction()
            p.Delete(True)
            p.Transaction.Commit()
        End Using
        Assert.Equal(0, Count("Parent") + Count("Child"))
    End Sub

    <Fact>
    Public Sub ValuesOfEachColumnTypeAndNullGoBothWays()
        Dim born As New DateTime(1980, 5, 17, 10, 30, 15)
        ' TestValues declares no constructor, so the OrmDb is set through the Db property instead.
        Dim full As New TestValues With {.Db = db, .K = 1, .D = born, .ND = born, .S = "l'a", .I = 7, .NI = 8, .L = 5000000000, .NL = 6,
                                         .Dbl = 1.25, .NDbl = 2.5}
        full.SaveChanges()
        ' Only K and D are set: the nullable columns stay Nothing and must be stored as NULL, as
        ' the count below checks, while I, L and Dbl keep their zero defaults.
        Dim empty As New TestValues With {.Db = db, .K = 2, .D = born}
        empty.SaveChanges()
        Dim back As New TestValues With {.Db = db, .K = 1}
        back.GetFromDatabase(back)
        Assert.Equal({born, born}, {back.D, back.ND.Value})
        Assert.Equal("l'a", back.S)
        Assert.Equal({7, 8}, {back.I, back.NI.Value})
        ' 5000000000 is above Int32.MaxValue, so L only comes back intact if the column travels as
        ' BIGINT.
        Assert.Equal({5000000000L, 6L}, {back.L, back.NL.Value})
        Assert.Equal({1.25, 2.5}, {back.Dbl, back.NDbl.Value})
        back = New TestValues With {.Db = db, .K = 2}
        back.GetFromDatabase(back)
        Assert.Equal(1, Count("Vals WHERE ND IS NULL AND NI IS NULL AND NL IS NULL AND NDbl IS NULL"))
        Assert.Null(back.ND)
        Assert.Null(back.NI)
        Assert.Null(back.NL)
        Assert.Null(back.NDbl)
        Assert.Throws(Of NotImplementedException)(Sub() Call New TestBoolean With {.Db = db, .K = 3, .Flag = True}.SaveChanges())
    End Sub

    <Fact>
    Public Sub ExecQryRunsOnItsOwnOrTheCallersConnectionAndLogs()
        Dim logged As New List(Of String)
        ' LogMethod and EnableLog are shared by every OrmDb, so logging is switched off again in
        ' Finally whether or not the deletes succeed.
        OrmDb.LogMethod = Sub(sql) logged.Add(sql)
        OrmDb.EnableLog = True
        SaveFamily("a", "x")
        logged.Clear()
        Try
            db.ExecQry("DELETE FROM Child")
            Using conn = db.GetNewConnection()
                Assert.Equal(ConnectionState.Open, conn.State)
                Dim trans = conn.BeginTransaction()
                db.ExecQry("DELETE FROM Parent", conn, trans)
                trans.Commit()
            End Using
        Finally
            OrmDb.EnableLog = False
        End Try
        ' Both statements are logged exactly as given, one run on the OrmDb's own connection and
        ' one on the caller's.
        Assert.Equal({"DELETE FROM Child", "DELETE FROM Parent"}, logged)
        Assert.Equal(0, Count("Parent") + Count("Child"))
    End Sub

    <Fact>
    Public Sub QueriesFillADataTableAReaderAndASchema()
        SaveFamily("a", "x", "y")
        Using conn = db.GetNewConnection()
            Dim tbl As DataTable = Nothing
            db.ExecQry("SELECT Label FROM Child ORDER BY Label", tbl, conn)
            Assert.Equal({"x", "y"}, tbl.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            Using reader = db.ExecDataReader("SELECT Name FROM Parent", conn)
                Assert.True(reader.Read())
                Assert.Equal("a", reader.GetString(0))
            End Using
        End Using
        Dim schema As DataTable = Nothing
        db.ExecQrySchema("SELECT ChildID, Label FROM Child", schema)
        Assert.Equal({"ChildID", "Label"}, schema.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({GetType(Integer), GetType(String)}, schema.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
    End Sub

    <Fact>
    Public Sub ProssimoIDAndIntegrityByField()
        ' ProssimoID returns text: 1 on an empty table, then 3 after keys 1 and 2, one above the
        ' highest.
        Assert.Equal("1", db.ProssimoID("ID", "Parent"))
        SaveFamily("a")
        SaveFamily("b")
        Assert.Equal("3", db.ProssimoID("ID", "Parent"))
        ' IntegrityByField is expected to be true for a Name that exists (b) and false for one
        ' that does not (c).
        Assert.True(db.IntegrityByField("Name", "Parent", db.fStr("b")))
        Assert.False(db.IntegrityByField("Name", "Parent", db.fStr("c")))
    End Sub

    <Fact>
    Public Sub JoinCodeAndJoinResultsListValuesOrTheirEmptyForms()
        SaveFamily("a", "x", "y")
        Assert.Equal("('x','y')", db.JoinCode("Child", "Label", "ORDER BY Label", True))
        Assert.Equal("(1,2)", db.JoinCode("Child", "ChildID", "ORDER BY ChildID", False))
        ' With no rows, both forms still give a one-item list, ('ççç') for text and (-1) for
        ' numbers, never an empty pair of brackets.
        Assert.Equal("('ççç')", db.JoinCode("Child", "Label", "WHERE ParentID IS NULL", True))
        Assert.Equal("(-1)", db.JoinCode("Child", "ChildID", "WHERE ParentID IS NULL", False))
        Dim tbl As DataTable = Nothing
        db.ExecQry("SELECT ParentID FROM Child", tbl)
        Assert.Equal("(1,1)", db.JoinResults(tbl, False))
        Assert.Equal("(-1)", db.JoinResults(New DataTable(), False))
    End Sub

    <Fact>
    Public Sub SchemaDBListsTheTablesAndGetSchemaFiltersOne()
        Assert.Equal({"Child", "Parent", "Vals"}, db.SchemaDB().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TABLE_NAME"))))
        Dim one = db.GetSchema("Tables", "TABLE_NAME", "'Child'")
        Assert.Equal("BASE TABLE", CStr(one.Rows.Cast(Of DataRow).Single()("TABLE_TYPE")))
        For i = 1 To 100
            db.GetSchema("Tables", "", "")
        Next
    End Sub

    <Fact>
    Public Sub AFailingSaveRollsItsOwnTransactionBackAndRethrows()
        db.ExecQry("DROP TABLE Child")
        Assert.ThrowsAny(Of Common.DbException)(Sub() SaveFamily("a", "x"))
        ' With Child dropped, the child insert fails; a Parent count of 0 shows the parent row was
        ' undone with SaveChanges' own transaction before the DbException reached the test.
        Assert.Equal(0, Count("Parent"))
    End Sub

    <Fact>
    Public Sub ACallersConnectionAndTransactionAreNeitherCommittedNorClosed()
        Using conn = db.GetNewConnection()
            Dim trans = conn.BeginTransaction()
            Call New Parent(db, conn, trans) With {.Name = "a"}.SaveChanges()
            Assert.Equal(ConnectionState.Open, conn.State)
            ' Count runs on a connection of its own and sees no row, so SaveChanges did not commit
            ' the caller's transaction.
            Assert.Equal(0, Count("Parent"))
            trans.Rollback()
        End Using
    End Sub

    <Fact>
    Public Sub UpdateOrDeleteWithoutAKeyValueFails()
        Dim p As New Parent(db) With {.EntityFromDatabase = True}
        ' EntityFromDatabase set to True while ID is still Nothing sends both calls down the
        ' key-based update and delete paths, which must refuse the missing key.
        Assert.StartsWith("Chiave primaria per il campo", Assert.Throws(Of Exception)(Sub() p.SaveChanges()).Message)
        Assert.StartsWith("Chiave primaria per il campo", Assert.Throws(Of Exception)(Sub() p.Delete()).Message)
    End Sub

End Class
