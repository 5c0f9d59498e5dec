Imports System.Reflection

Public MustInherit Class OrmTable

   ''' <summary>
   ''' Chooses the path in SaveChanges: True runs Update and False runs Insert. SaveChanges and
   ''' GetFromDatabase set it to True once they succeed, so a second save of the same object updates
   ''' the row instead of inserting it again.
   ''' </summary>
   Public Property EntityFromDatabase As Boolean = False
   ''' <summary>
   ''' Only needed when no Connection is supplied: SaveChanges, GetFromDatabase and Delete then open
   ''' one through it. Every SQL statement is also run through it.
   ''' </summary>
   Public Property Db As OrmDb
   Public Property Connection() As Common.DbConnection
   Public Property Transaction() As Common.DbTransaction

   ''' <summary>
   ''' All three are optional, and nothing is opened here. GetFromDatabaseRelatedEntities creates
   ''' child entities through this exact (db, connection, transaction) signature, so derived classes
   ''' need a matching constructor.
   ''' </summary>
   Sub New(Optional db As OrmDb = Nothing, Optional dbConn As Common.DbConnection = Nothing, _
           Optional dbTrans As Common.DbTransaction = Nothing)
      Me.Db = db
      Me.Connection = dbConn
      Me.Transaction = dbTrans
   End Sub

   ''' <summary>
   ''' Holds the includeRelatedEntities flag from the last successful GetFromDatabase call.
   ''' </summary>
   Public Property RelatedEntitiesLoaded As Boolean = False

   ''' <summary>
   ''' Writes this entity as one unit of work. A connection or transaction opened here is committed
   ''' or rolled back and then closed here. One supplied by the caller is left open and uncommitted,
   ''' so the caller decides the outcome.
   ''' </summary>
   Public Sub SaveChanges(Optional includeRelatedEntities As Boolean = False)
      ' These flags record ownership before the properties are filled in below. The Finally block
      ' uses them to decide what to release.
      Dim userConnection As Boolean = Connection IsNot Nothing
      Dim userTransaction As Boolean = Transaction IsNot Nothing
      If Connection Is Nothing Then
         Connection = Db.GetNewConnection()
      End If
      If Transaction Is Nothing Then
         Transaction = Connection.BeginTransaction()
      End If
      Try
         If Me.EntityFromDatabase Then
            Update()
         Else
            Insert()
         End If
         ' Runs after Insert, so a primary key generated there is already on this object and can
         ' be copied into the children.
         If includeRelatedEntities Then
            SaveChangesRelatedEntities()
         End If
         If Not userTransaction Then  'Se la transazione è ambiente dell'utente non viene toccata
            Transaction.Commit()
         End If
         ' Set only after the statement and any related saves succeed, so a failed insert is tried
         ' again as an insert.
         Me.EntityFromDatabase = True
      Catch ex As Exception
         If Not userTransaction Then  'Se la transazione è ambiente dell'utente non viene toccata
            Transaction.Rollback()
         End If
         Throw ex
      Finally
         If Not userTransaction Then  'Se la transazione è ambiente dell'utente non viene toccata
            Transaction = Nothing
         End If
         If Not userConnection Then  'Se la connessione al database è ambiente dell'utente non viene toccata
            Connection.Close()
            Connection = Nothing
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Walks every property marked with OrmForeignKeyAttribute and treats its value as a collection
   ''' of OrmTable children. Each child gets this object's Db, connection and transaction, so its
   ''' own SaveChanges sees them as supplied by the caller. It then neither commits nor closes them,
   ''' and the whole tree commits or rolls back with the outermost call.
   ''' </summary>
   Private Sub SaveChangesRelatedEntities()
      For Each p As PropertyInfo In Me.GetType().GetProperties().Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmForeignKeyAttribute), True).Length > 0)
         Dim ks As OrmForeignKeyAttribute() = p.GetCustomAttributes(GetType(OrmForeignKeyAttribute), True)
         For Each e As OrmTable In p.GetValue(Me, Nothing)
            e.Db = Me.Db
            e.Connection = Me.Connection
            e.Transaction = Me.Transaction
            ' Copies each LocalKey value of the parent into the ForeignKey column of the child.
            ' For example, with LocalKey "Id" = 7 and ForeignKey "OrderId", the child's OrderId
            ' becomes 7 before it is saved.
            For Each KeyConstraint In ks
               Dim sourceP As PropertyInfo = Me.GetPropertyByDatabaseName(KeyConstraint.LocalKey)
               Dim destinationP As PropertyInfo = e.GetPropertyByDatabaseName(KeyConstraint.ForeignKey)
               SetPropertyValue(e, destinationP, sourceP.GetValue(Me, Nothing))
            Next
            ' Recurses with True, so grandchildren are saved in the same transaction.
            e.SaveChanges(True)
         Next

      Next
   End Sub

   ''' <summary>
   ''' Picks the Db formatter by the column's declared type, not the runtime type of val. A Nothing
   ''' in an Integer? column therefore still goes to fNum. DBNull is the only type that yields a
   ''' literal, and any other type throws.
   ''' </summary>
   Public Function SqlDatabaseFormat(val As Object, type As Type) As String
      Select Case type
         Case GetType(DateTime), GetType(Nullable(Of DateTime))
            Return Db.fDate(If(val Is Nothing, Nothing, val.ToString()))
         Case GetType(String)
            Return Db.fStr(val)
         Case GetType(Integer), GetType(Nullable(Of Integer))
            Return Db.fNum(val)
         Case GetType(Long), GetType(Nullable(Of Long))
            Return Db.fNum(val)
         Case GetType(Double), GetType(Nullable(Of Double))
            Return Db.fNum(val)
         Case GetType(DBNull)
            Return "NULL"
         Case Else
            Throw New NotImplementedException("Tipo '" & type.ToString() & "' non gestito per la memoriazzazione nel database")
      End Select
   End Function

   ''' <summary>
   ''' Same dispatch as SqlDatabaseFormat, but DateTime values go through fDateCmp and there is no
   ''' DBNull case. Update uses it for both the SET list and the WHERE list, while GetFromDatabase
   ''' and Delete use it for their WHERE lists.
   ''' </summary>
   Private Function SqlDatabaseFormatComp(val As Object, type As Type) As String
      Select Case type
         Case GetType(DateTime), GetType(Nullable(Of DateTime))
            Return Db.fDateCmp(If(val Is Nothing, Nothing, val.ToString()))
         Case GetType(String)
            Return Db.fStr(val)
         Case GetType(Integer), GetType(Nullable(Of Integer))
            Return Db.fNum(val)
         Case GetType(Long), GetType(Nullable(Of Long))
            Return Db.fNum(val)
         Case GetType(Double), GetType(Nullable(Of Double))
            Return Db.fNum(val)
         Case Else
            Throw New NotImplementedException("Tipo '" & type.ToString() & "' non gestito per la memoriazzazione nel database")
      End Select
   End Function

   ''' <summary>
   ''' Called by Insert only when a primary-key property is Nothing. The result of ProssimoID is
   ''' cast to the column's numeric type, so an Integer? key receives an Integer. The table name
   ''' falls back to the property's declaring type. Insert instead falls back to the runtime type,
   ''' and the two differ when the key is declared on a base class.
   ''' </summary>
   Public Overridable Function GetNextPrimaryKey(field As OrmColumnDefinitionAttribute, table As OrmTableDefinitionAttribute, p As PropertyInfo) As Object
      Dim colType As Type = GetDbColType(field, p)
      Dim tabName As String = If(String.IsNullOrWhiteSpace(table.Name), p.DeclaringType.Name, table.Name)
      Dim colName As String = GetDbColName(field, p)
      Select colType
         Case GetType(Integer), GetType(Nullable(Of Integer))
            Return CInt(Db.ProssimoID(colName, tabName, Connection, Transaction))
         Case GetType(Long), GetType(Nullable(Of Long))
            Return CLng(Db.ProssimoID(colName, tabName, Connection, Transaction))
         Case GetType(Double), GetType(Nullable(Of Double))
            Return CDbl(Db.ProssimoID(colName, tabName, Connection, Transaction))
         Case Else
            Throw New NotImplementedException("Get Primary Key non implementato per tipi di dato diversi dai numerici")
      End Select
   End Function

   ''' <summary>
   ''' Builds the column list and value list in the same property order, then drops the trailing
   ''' comma from each. The class needs OrmTableDefinitionAttribute and at least one column
   ''' property. Otherwise First or Substring(0, -1) throws.
   ''' </summary>
   Private Sub Insert()
      Dim cols As String = ""
      Dim vals As String = ""
      Dim tabl As OrmTableDefinitionAttribute = Me.GetType().GetCustomAttributes(GetType(OrmTableDefinitionAttribute), True).First()
      For Each p As PropertyInfo In Me.GetType().GetProperties.Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0)
         Dim clDef As Object = p.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
         Dim val As Object = p.GetValue(Me, Nothing)
         cols &= GetDbColName(clDef, p) & ","
         If clDef.PrimaryKey AndAlso val Is Nothing Then
            val = GetNextPrimaryKey(clDef, tabl, p)
            ' Writing the generated key back to the property lets the caller, and
            ' SaveChangesRelatedEntities, see the key that was stored.
            SetPropertyValue(Me, p, val)
         End If
         vals &= SqlDatabaseFormat(val, GetDbColType(clDef, p)) & ","
      Next
      cols = cols.Substring(0, cols.Length - 1)
      vals = vals.Substring(0, vals.Length - 1)
      Me.Db.ExecQry("INSERT INTO " & If(String.IsNullOrWhiteSpace(tabl.Name), Me.GetType().Name, tabl.Name) & "(" & cols & ") VALUES (" & vals & ")", Me.Connection, Me.Transaction)
   End Sub

   ''' <summary>
   ''' Every column, primary keys included, goes into SET. The primary keys are also joined into
   ''' WHERE with AND.
   ''' </summary>
   Private Sub Update()
      Dim updates As String = ""
      Dim whereCond As String = ""
      Dim tabl As OrmTableDefinitionAttribute = Me.GetType().GetCustomAttributes(GetType(OrmTableDefinitionAttribute), True).First()
      For Each p As PropertyInfo In Me.GetType().GetProperties.Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0)
         Dim clDef As Object = p.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
         Dim val As Object = p.GetValue(Me, Nothing)
         If clDef.PrimaryKey Then
            If val Is Nothing Then
               Throw New Exception("Chiave primaria per il campo " & clDef.Name & " del tipo " & Me.GetType().ToString() & " non specificata per l'aggiornamento")
            End If
            whereCond &= GetDbColName(clDef, p) & "=" & SqlDatabaseFormatComp(val, GetDbColType(clDef, p)) & " AND "
         End If
         updates &= GetDbColName(clDef, p) & "=" & SqlDatabaseFormatComp(val, GetDbColType(clDef, p)) & ","
      Next
      ' Checked before trimming, because Substring on an empty string with length minus 4 would
      ' throw instead of reporting the real problem.
      If whereCond = "" Then Throw New Exception("Nessuna chiave primaria specificata per l'aggiornamento del tipo " & Me.GetType().ToString())
      updates = updates.Substring(0, updates.Length - 1)
      ' Removing 4 characters drops "AND " and keeps a trailing space. For example, "Id=5 AND "
      ' becomes "Id=5 ".
      whereCond = whereCond.Substring(0, whereCond.Length - 4)
      Me.Db.ExecQry("UPDATE " & GetDbTablName(tabl, Me.GetType()) & " SET " & updates & " WHERE " & whereCond, Me.Connection, Me.Transaction)
   End Sub

   ''' <summary>
   ''' Returns T for the IList(Of T) passed in. For example, a List(Of Order) gives GetType(Order).
   ''' GetFromDatabaseRelatedEntities uses it to find which entity type a foreign-key collection
   ''' holds.
   ''' </summary>
   Public Function GetGenericListType(list As Object) As Type
      Return Me.GetGenericListTypeTemp(list)
   End Function


   Public Function GetGenericListTypeTemp(Of T)(list As System.Collections.Generic.IList(Of T)) As Type
      Return GetType(T)
   End Function

   ''' <summary>
   ''' Matches on the effective column name, meaning the attribute's Name or else the property name.
   ''' First throws when no column property matches.
   ''' </summary>
   Public Function GetPropertyByDatabaseName(dbName As String) As PropertyInfo
      Return Me.GetType().GetProperties.Where(Function(x As PropertyInfo)
                                                 Return (x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0) AndAlso (GetDbColName(x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First(), x) = dbName)
                                              End Function).First()
   End Function

   Public Function GetColumnDefinitionByDatabaseName(dbName As String) As OrmColumnDefinitionAttribute
      Return Me.GetPropertyByDatabaseName(dbName).GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
   End Function

   ''' <summary>
   ''' Reads the primary-key values from item but selects the columns of this object's type and
   ''' writes the first returned row into this object. Callers normally pass the object itself. No
   ''' transaction is opened here, and a Transaction is used only if one is already set.
   ''' </summary>
   Public Sub GetFromDatabase(item As OrmTable, Optional includeRelatedEntities As Boolean = False)
      Dim userConnection As Boolean = Connection IsNot Nothing
      If Connection Is Nothing Then
         Connection = Db.GetNewConnection()
      End If
      Try
         Dim sql As String = " SELECT "
         Dim whereCond As String = " WHERE "
         Dim el As IEnumerable(Of PropertyInfo) = item.GetType.GetProperties.Where(Function(x As PropertyInfo) (x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0) AndAlso (x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First().PrimaryKey))
         ' Without this check, the Substring below would cut into " WHERE " and produce broken
         ' SQL.
         If el.Count = 0 Then Throw New Exception("Non esistono chiavi primarie per estrarre l'oggetto dal database")
         For Each p As PropertyInfo In el
            Dim clDef As Object = p.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
            Dim val As Object = p.GetValue(item, Nothing)
            whereCond &= GetDbColName(clDef, p) & "=" & SqlDatabaseFormatComp(val, GetDbColType(clDef, p)) & " AND "
         Next
         whereCond = whereCond.Substring(0, whereCond.Length - 4)
         el = Me.GetType.GetProperties.Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0)
         For Each p As PropertyInfo In el
            Dim clDef As Object = p.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
            sql &= GetDbColName(clDef, p) & ","
         Next
         sql = sql.Substring(0, sql.Length - 1)
         Dim tabl As Object = Me.GetType().GetCustomAttributes(GetType(OrmTableDefinitionAttribute), True).First()
         Dim dt As DataTable = Nothing
         ' dt is read right after this call, so ExecQry has to fill it.
         Db.ExecQry(sql & " FROM " & GetDbTablName(tabl, Me.GetType) & " " & whereCond, dt, Connection, Transaction)
         ' Only the first row is used. An empty result throws, and EntityFromDatabase then stays
         ' unchanged.
         If dt.Rows.Count = 0 Then
            Throw New Exception("Entità non presente nel database")
         Else
            For Each p As PropertyInfo In el
               Dim clDef As Object = p.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
               sql &= clDef.Name & ","
               SetPropertyValue(Me, p, dt(0)(GetDbColName(clDef, p)))
            Next
         End If

         If includeRelatedEntities Then
            GetFromDatabaseRelatedEntities()
         End If
         Me.RelatedEntitiesLoaded = includeRelatedEntities
      Finally
         If Not userConnection Then  'Se la connessione al database è ambiente dell'utente non viene toccata
            Connection.Close()
            Connection = Nothing
         End If
      End Try
      ' Runs after the Finally block, so it is reached only when the load succeeded.
      Me.EntityFromDatabase = True

   End Sub

   ''' <summary>
   ''' For each foreign-key property, replaces its value with a new instance of the declared
   ''' property type, which therefore must be a concrete list type. It then queries the element
   ''' type's table with ForeignKey equal to this object's LocalKey value for each key pair.
   ''' </summary>
   Private Sub GetFromDatabaseRelatedEntities()

      Dim foreignKeyProps As List(Of PropertyInfo) =
         Me.GetType().GetProperties.Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmForeignKeyAttribute), True).Length > 0).ToList
      For Each p As PropertyInfo In foreignKeyProps
         Dim KeyConstraint() As OrmForeignKeyAttribute = p.GetCustomAttributes(GetType(OrmForeignKeyAttribute), True)

         SetPropertyValue(Me, p, Activator.CreateInstance(p.PropertyType))
         Dim genericType As Type = Me.GetGenericListType(p.GetValue(Me, Nothing))

         Dim table As OrmTableDefinitionAttribute = genericType.GetCustomAttributes(GetType(OrmTableDefinitionAttribute), True).First()

         Dim sql As String = " SELECT "
         Dim whereCond As String = " WHERE "
         For Each pr As PropertyInfo In genericType.GetProperties().Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0)
            Dim clDef As Object = pr.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
            sql &= GetDbColName(clDef, pr) & ","
         Next
         sql = sql.Substring(0, sql.Length - 1)

         For Each currKey As OrmForeignKeyAttribute In KeyConstraint
            Dim sourceP As PropertyInfo = Me.GetPropertyByDatabaseName(currKey.LocalKey)
            Dim sourceCol As OrmColumnDefinitionAttribute = Me.GetColumnDefinitionByDatabaseName(currKey.LocalKey)

            ' ForeignKey is used as the raw column name of the child table, while LocalKey is
            ' resolved through this object's column properties.
            whereCond &= currKey.ForeignKey & "=" & SqlDatabaseFormatComp(sourceP.GetValue(Me, Nothing), GetDbColType(sourceCol, sourceP)) & " AND "
         Next

         whereCond = whereCond.Substring(0, whereCond.Length - 4)
         Dim dt As DataTable = Nothing
         Me.Db.ExecQry(sql & " FROM " & GetDbTablName(table, genericType) & " " & whereCond, dt, Connection, Transaction)
         For Each row As DataRow In dt.Rows
            ' Children share this object's connection and transaction. Their own loads therefore
            ' see the connection as supplied by the caller and leave it open.
            Dim item As Object = Activator.CreateInstance(genericType, Me.Db, Me.Connection, Me.Transaction)

            p.GetValue(Me, Nothing).Add(item)

            ' Result columns are mapped back to child properties by their database names. DBNull
            ' values become Nothing in SetPropertyValue.
            For Each c As DataColumn In dt.Columns
               SetPropertyValue(item, item.GetPropertyByDatabaseName(c.ColumnName), row(c.ColumnName))
            Next
            ' Reloads the child by the key just filled in, and recurses into the child's own
            ' related entities.
            item.GetFromDatabase(item, True)
         Next

      Next
   End Sub

   ''' <summary>
   ''' With cascade, children in the foreign-key collections are deleted first and in the same
   ''' connection and transaction, before the parent's row. No transaction is started here, so
   ''' without a supplied Transaction each DELETE stands alone.
   ''' </summary>
   Public Sub Delete(Optional cascade As Boolean = False)
      Dim userConnection As Boolean = Connection IsNot Nothing
      If Connection Is Nothing Then
         Connection = Db.GetNewConnection()
      End If
      Try
         If cascade Then
            For Each p As PropertyInfo In Me.GetType().GetProperties().Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmForeignKeyAttribute), True).Length > 0)
               For Each e In p.GetValue(Me, Nothing)
                  e.Connection = Me.Connection
                  e.Transaction = Me.Transaction
                  e.Delete(cascade)
               Next
            Next
         End If
         Dim whereCond As String = ""
         Dim tabl As OrmTableDefinitionAttribute = Me.GetType().GetCustomAttributes(GetType(OrmTableDefinitionAttribute), True).First()
         For Each p As PropertyInfo In Me.GetType.GetProperties.Where(Function(x As PropertyInfo) x.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).Length > 0)
            Dim clDef As Object = p.GetCustomAttributes(GetType(OrmColumnDefinitionAttribute), True).First()
            Dim val As Object = p.GetValue(Me, Nothing)
            If clDef.PrimaryKey Then
               If val Is Nothing Then
                  Throw New Exception("Chiave primaria per il campo " & clDef.Name & " del tipo " & Me.GetType().ToString() & " non specificata per l'aggiornamento")
               End If
               whereCond &= GetDbColName(clDef, p) & "=" & SqlDatabaseFormatComp(val, GetDbColType(clDef, p)) & " AND "
            End If
         Next
         ' Checked before trimming. Every primary-key property must also be non-Nothing, or the
         ' exception above is thrown first.
         If whereCond = "" Then Throw New Exception("Nessuna chiave primaria specificata per l'eliminazione del tipo " & Me.GetType().ToString())
         whereCond = whereCond.Substring(0, whereCond.Length - 4)
         Me.Db.ExecQry("DELETE FROM " & GetDbTablName(tabl, Me.GetType()) & " WHERE " & whereCond, Me.Connection, Me.Transaction)
      Finally
         If Not userConnection Then  'Se la connessione al database è ambiente dell'utente non viene toccata
            Connection.Close()
            Connection = Nothing
         End If
      End Try
   End Sub

   ''' <summary>
   ''' An empty or blank Name in the attribute falls back to the type's own name.
   ''' </summary>
   Public Function GetDbTablName(tabl As OrmTableDefinitionAttribute, t As Type) As String
      Return If(String.IsNullOrWhiteSpace(tabl.Name), t.Name, tabl.Name)
   End Function
   Public Function GetDbColName(col As OrmColumnDefinitionAttribute, p As PropertyInfo) As String
      Return If(String.IsNullOrWhiteSpace(col.Name), p.Name, col.Name)
   End Function
   ''' <summary>
   ''' An explicit ColumnType in the attribute overrides the property's type. This is what the
   ''' formatters and GetNextPrimaryKey dispatch on.
   ''' </summary>
   Public Function GetDbColType(col As OrmColumnDefinitionAttribute, p As PropertyInfo) As Type
      Return If(col.ColumnType Is Nothing, p.PropertyType, col.ColumnType)
   End Function

   ''' <summary>
   ''' DBNull from a data row becomes Nothing. For a Nullable(Of T) property the value is converted
   ''' to T, so a Long 5 from the database fits an Integer? property as Integer 5. Non-nullable
   ''' properties receive the value unconverted, so its type must already match.
   ''' </summary>
   Public Sub SetPropertyValue(obj As Object, p As PropertyInfo, val As Object)
      If val IsNot Nothing Then
         If val.GetType() = GetType(DBNull) Then
            val = Nothing
         Else
            Dim underlyingtype As Type = System.Nullable.GetUnderlyingType(p.PropertyType)
            If underlyingtype IsNot Nothing Then
               val = Convert.ChangeType(val, underlyingtype)
            End If
         End If
      End If
      p.SetValue(obj, val, Nothing)
   End Sub
End Class
