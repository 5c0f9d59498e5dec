' What a program that references Orm.Data does: two entity classes, saved with their children, loaded,
' changed and deleted through OrmTable. Run it against a server: dotnet run --project example -- 127.0.0.1,14330

<OrmTableDefinition("Parent")>
Public Class Parent
    Inherits OrmTable

    Public Sub New(Optional db As OrmDb = Nothing, Optional conn As Common.DbConnection = Nothing,
                   Optional trans As Common.DbTransaction = Nothing)
        MyBase.New(db, conn, trans)
    End Sub

    <OrmColumnDefinition(PrimaryKey:=True)>
    Public Property ID As Integer?
    <OrmColumnDefinition("Name")>
    Public Property Name As String
    <OrmColumnDefinition("Born")>
    Public Property Born As DateTime?
    <OrmColumnDefinition("Amount")>
    Public Property Amount As Double?
    ''' <summary>
    ''' Starts as an empty list so Children.Add works on a new parent; the tests show
    ''' SaveChanges(True) copying the parent's ID into each child's ParentID.
    ''' </summary>
    <OrmForeignKey("ID", "ParentID")>
    Public Property Children As New List(Of Child)
End Class

<OrmTableDefinition>
Public Class Child
    Inherits OrmTable

    ''' <summary>
    ''' Main builds its children with no OrmDb at all; they are saved, loaded and deleted only
    ''' through the parent's calls with True.
    ''' </summary>
    Public Sub New(Optional db As OrmDb = Nothing, Optional conn As Common.DbConnection = Nothing,
                   Optional trans As Common.DbTransaction = Nothing)
        MyBase.New(db, conn, trans)
    End Sub

    <OrmColumnDefinition(PrimaryKey:=True)>
    Public Property ChildID As Integer?
    <OrmColumnDefinition>
    Public Property ParentID As Integer?
    <OrmColumnDefinition("Label")>
    Public Property Label As String
End Class

Module Program

    Sub Main(args As String())
        ' args(0) is the server address, host and port joined by a comma as in the run line above;
        ' with no argument this line throws.
        Dim db As New OrmDb With {.SelctedSQLDialect = OrmDb.SqlDialect.SQLServer, .IP = args(0), .DatabaseName = "demo"}
        OrmDb.EnableLog = True
        OrmDb.LogMethod = Sub(sql) Console.WriteLine("  SQL: " & sql)

        ' Both tables are dropped and recreated on each run, and neither key column is an
        ' IDENTITY, so keys come from the ORM and start again at 1.
        db.ExecQry("DROP TABLE IF EXISTS Parent")
        db.ExecQry("DROP TABLE IF EXISTS Child")
        db.ExecQry("CREATE TABLE Parent (ID INT PRIMARY KEY, Name NVARCHAR(50), Born DATETIME, Amount FLOAT)")
        db.ExecQry("CREATE TABLE Child (ChildID INT PRIMARY KEY, ParentID INT, Label NVARCHAR(50))")

        Dim parent As New Parent(db) With {.Name = "Rossi", .Born = New DateTime(1980, 5, 17), .Amount = 12.5}
        parent.Children.Add(New Child With {.Label = "first"})
        parent.Children.Add(New Child With {.Label = "second"})
        parent.SaveChanges(True)
        Console.WriteLine("Saved parent " & parent.ID & " with children " &
                          String.Join(", ", parent.Children.Select(Function(c) c.ChildID & " (parent " & c.ParentID & ")")))

        Dim loaded As New Parent(db) With {.ID = parent.ID}
        ' Only ID is set on this fresh entity; the call fills the other columns and, with True,
        ' the Children list, and throws if no row has that ID.
        loaded.GetFromDatabase(loaded, True)
        Show("Loaded", loaded)

        loaded.Name = "Bianchi"
        ' Nothing is saved as NULL, which Show prints as NULL through its HasValue check.
        loaded.Amount = Nothing
        loaded.Children(0).Label = "changed"
        loaded.SaveChanges(True)
        Dim changed As New Parent(db) With {.ID = parent.ID}
        changed.GetFromDatabase(changed, True)
        Show("Changed", changed)

        ' With True the children are deleted too, so the count printed below is 0.
        changed.Delete(True)
        Dim left As DataTable = Nothing
        db.ExecQry("SELECT COUNT(*) FROM Child", left)
        Console.WriteLine("Deleted parent " & changed.ID & "; children left: " & left.Rows(0)(0).ToString())
    End Sub

    Private Sub Show(what As String, p As Parent)
        Console.WriteLine(what & " parent " & p.ID & ": " & p.Name & ", born " & p.Born?.ToString("yyyy-MM-dd") &
                          ", amount " & If(p.Amount.HasValue, p.Amount.ToString(), "NULL"))
        For Each c In p.Children
            Console.WriteLine("  child " & c.ChildID & ": " & c.Label)
        Next
    End Sub

End Module
