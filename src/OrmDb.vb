''' <summary>
''' Builds SQL text fragments for Access (reached through ODBC) and SQL Server, and runs finished
''' statements against them. Most methods switch on SelctedSQLDialect, so the dialect must be set
''' before any call; the Mysql and Oracle branches mostly throw. Helpers compose one another: Concat
''' wraps its pieces with ValueIfNull or IsNULL, which both emit through the class's own IIf. Inside
''' the class, the calls IIf, IsNumeric, Mid, Trim, Len and Year reach these SQL-emitting members
''' instead of the Visual Basic runtime functions. Statements run either on a connection opened and
''' closed per call from ConnectionString, or on a caller's connection and transaction obtained from
''' GetNewConnection, and the shared log callback fires after they succeed.
''' </summary>
Public Class OrmDb

    Implements ICloneable

    ''' <summary>
    ''' Receives the SQL text of each executed statement when logging is on.
    ''' </summary>
    Public Delegate Sub LogMethodDelegate(ByVal strQuery As String)
    ''' <summary>
    ''' Shared by every instance; when EnableLog is True this must be set, because it is invoked
    ''' without a null check and an unset value raises NullReferenceException.
    ''' </summary>
    Public Shared Property LogMethod As LogMethodDelegate
    Public Shared Property EnableLog As Boolean = False
    ''' <summary>
    ''' Timeout in seconds given to CommandTimeout; set in the SQL Server paths and in the Access
    ''' path of ExecQry(sql), while the other Access paths keep the provider default.
    ''' </summary>
    Public Const MAX_TIMEOUT_SQL As Integer = 320


    ''' <summary>
    ''' Only Access and SQLServer have working branches in most methods; Mysql and Oracle mostly
    ''' throw or do nothing.
    ''' </summary>
    Public Enum SqlDialect
        Mysql
        Oracle
        SQLServer
        Access
    End Enum

    ''' <summary>
    ''' An unset instance holds the first enum value, Mysql, so nearly every call throws until this
    ''' is assigned.
    ''' </summary>
    Public Property SelctedSQLDialect As SqlDialect

    Public Property Username As String
    Public Property Password As String
    Public Property IP As String
    Public Property DatabaseName As String
    Public Property Port As String

    ''' <summary>
    ''' Has no As clause, so it is typed Object; the string is rebuilt on every read from the
    ''' current property values.
    ''' </summary>
    ReadOnly Property ConnectionString
        Get

            Select Case SelctedSQLDialect
                Case SqlDialect.Access
                    ' A blank password leaves the Pwd key out entirely rather than sending an
                    ' empty one.
                    If Not String.IsNullOrWhiteSpace(Me.Password) Then
                        Return "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + Me.DatabaseName + ";Uid=Admin;Pwd=" + Me.Password
                    Else
                        Return "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + Me.DatabaseName + ";Uid=Admin"
                    End If
                Case SqlDialect.Mysql
                    Throw New NotImplementedException
                Case SqlDialect.Oracle
                    Throw New NotImplementedException
                Case SqlDialect.SQLServer
                    ' Property values are inserted as they are, with IP used as the Data Source.
                    Return "Data Source=" + Me.IP + ";Initial Catalog=" + Me.DatabaseName + ";User Id=" + Me.Username + ";Password=" + Me.Password + ";"
                Case Else
                    Throw New NotImplementedException
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Opens a short-lived connection, reads one schema collection named by tipoOggetto and
    ''' optionally narrows it with a DataView filter; the connection is released when the Using
    ''' block ends, after the table is produced.
    ''' </summary>
    Function GetSchema(ByVal tipoOggetto As String, ByVal nomeCampoFiltrare As String, ByVal valoreCampoFiltrare As String) As DataTable
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Using conn As New System.Data.Odbc.OdbcConnection(Me.ConnectionString)
                    conn.Open()
                    Dim schema As DataTable = conn.GetSchema(tipoOggetto)
                    ' An empty or Nothing field name compares equal to "" in Visual Basic, so
                    ' either returns the unfiltered collection.
                    If nomeCampoFiltrare = "" Then Return schema
                    ' The filter uses DataView expression syntax with the value inserted as given,
                    ' so text values need their own quotes: "TABLE_NAME" and "'Orders'" give
                    ' TABLE_NAME='Orders'.
                    Dim dv = New DataView(schema) With {
                        .RowFilter = (nomeCampoFiltrare + "=" + valoreCampoFiltrare)
                    }
                    Return dv.ToTable
                End Using
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Using conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
                    conn.Open()
                    Dim schema As DataTable = conn.GetSchema(tipoOggetto)
                    If nomeCampoFiltrare = "" Then Return schema
                    Dim dv = New DataView(schema) With {
                        .RowFilter = (nomeCampoFiltrare + "=" + valoreCampoFiltrare)
                    }
                    Return dv.ToTable
                End Using
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Turns a .NET string into a quoted SQL literal for the current dialect; other code here uses
    ''' it to quote every text value it embeds.
    ''' </summary>
    Public Function fStr(ByVal stringa As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                ' Nothing becomes an empty literal, not NULL.
                If stringa Is Nothing Then Return "''"
                ' Doubling each quote keeps the literal closed: it's becomes 'it''s'.
                Return "'" & stringa.Replace("'", "''") & "'"

            Case SqlDialect.Access
                If stringa Is Nothing Then Return "''"
                ' Besides doubling quotes, each ? is split out of the literal and rebuilt with
                ' chr(63), keeping a bare ? out of the text sent through ODBC, where it marks a
                ' parameter; a?b becomes 'a'& chr(63) &'b'.
                Return "'" & stringa.Replace("'", "''").Replace("?", "'& chr(63) &'") & "'"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Produces one LIKE test per space-separated word, joined with AND, so every word must occur
    ''' somewhere in the field: "red car" on Name gives Name LIKE '%red%' AND Name LIKE '%car%'.
    ''' </summary>
    Public Function fTutteLeParoleInLike(ByVal stringaDaCercare As String, ByVal campo As String) As String
        Dim filtro As String = ""
        ' Splitting on single spaces keeps empty entries, so doubled spaces add a LIKE '%%' test
        ' that any non-null value passes.
        Dim arrParoleDaCercare() As String = stringaDaCercare.Split(" ")
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                For Each p In arrParoleDaCercare
                    If filtro <> "" Then filtro += " AND "
                    filtro += campo + " LIKE " + fStr("%" + p + "%")
                Next
                Return filtro
            Case SqlDialect.Access
                For Each p In arrParoleDaCercare
                    If filtro <> "" Then filtro += " AND "
                    filtro += campo + " LIKE " + fStr("%" + p + "%")
                Next
                Return filtro
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' For SQL Server, builds an ORDER BY fragment with two keys: the value cast to bigint when
    ''' numeric, or a bigint-limit sentinel otherwise, followed by the raw value; Access gets the
    ''' raw value only.
    ''' </summary>
    Public Function fOrdinamentoNumerico(ByVal valore As String, Optional ByVal desc As Boolean = False) As String

        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                ' The class IIf and IsNumeric emit SQL, while Interaction.IIf picks the sentinel
                ' in .NET. For valore col and desc False the result is CASE  WHEN IsNumeric(col)=1
                ' THEN CAST(col AS bigint) ELSE 9223372036854775807 END ,col; with desc True the
                ' sentinel is negative and DESC is appended after col only.
                Return (IIf(IsNumeric(valore), fCnLng(valore), Interaction.IIf(desc, "-9223372036854775807", "9223372036854775807")) + "," + valore) & Interaction.IIf(desc, " DESC", "")

            Case SqlDialect.Access
                Return valore
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Renders a number as text with two decimals and a comma separator, e.g. 3.456 gives 3,46 on
    ''' SQL Server.
    ''' </summary>
    Public Function fImpR(ByVal campo As String) As String

        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                Return " REPLACE(CAST(" & campo & " AS DECIMAL(12,2)),'.',',') "
            Case SqlDialect.Access
                Return " FORMAT (" & campo & ", '##0.00')"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Treats the field as an integer scaled by 10^numDecimali: field 1234 with 2 decimals becomes
    ''' CAST(1234 AS DECIMAL(12,2))/100, i.e. 12.34, shown as 12,34.
    ''' </summary>
    Public Function fImpR(ByVal campo As String, ByVal numDecimali As Integer) As String

        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                Return " REPLACE(CAST(CAST(" & campo & " AS DECIMAL(12," & numDecimali & "))/" & Math.Pow(10, numDecimali) & " AS DECIMAL(12," & numDecimali & ")),'.',',')"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Appends a percent sign to the value rounded to two decimals, so 12.5 shows as 12.50%.
    ''' </summary>
    Public Function fPercR(ByVal campo As String) As String

        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                Return " CAST(CAST(" & campo & " AS numeric(10,2)) AS varchar(15)) + '%' "
            Case SqlDialect.Access
                ' The value is divided by 100 first because Access's Percent format multiplies by
                ' 100.
                Return " FORMAT (Cdbl(" & campo & ")/100,'Percent')"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Zero-pads a field to lunghezza characters by concatenating a literal of zeros and cutting
    ''' back: on the left with RIGHT, or on the right with LEFT when right is True.
    ''' </summary>
    Public Function fPad(ByVal campo As String, ByVal lunghezza As Integer, Optional ByVal right As Boolean = False) As String
        If right = True Then
            ' The zeros literal is quoted, so the SQL Server Concat passes it through unchanged
            ' while the field is null-guarded and cast.
            campo = Concat(campo, "'" & "".PadRight(lunghezza, "0") & "'")
        Else
            campo = Concat("'" & "".PadRight(lunghezza, "0") & "'", campo)
        End If

        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                ' With lunghezza 5 and a value 42 the text is '00000' + 42 cut by RIGHT to 00042.
                Return If(right, " LEFT(", " RIGHT(") & campo & "," & lunghezza.ToString() & ")"
            Case SqlDialect.Access
                Return If(right, " LEFT(", " RIGHT(") & campo & "," & lunghezza.ToString() & ")"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Pads with any character: the pad literal is built to len characters from the first character
    ''' of charPad, the field is converted with fCnStr, and LEFT or RIGHT trims the joined text to
    ''' len; no As clause, so it returns Object.
    ''' </summary>
    Public Function fPad(ByVal campo As String, ByVal charPad As String, ByVal left As Boolean, ByVal len As Integer)
        Dim var As String
        If left Then
            ' PadLeft only lengthens, so a charPad already longer than len is kept whole; "*" with
            ' len 4 gives ****.
            var = charPad.PadLeft(len, charPad)
            var = Concat("'" & var & "'", fCnStr(campo))
            var = "RIGHT(" & var & "," & len.ToString() & ")"
        Else
            var = charPad.PadRight(len, charPad)
            var = Concat(fCnStr(campo), "'" & var & "'")
            var = "LEFT(" & var & "," & len.ToString() & ")"
        End If

        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                Return var
            Case SqlDialect.Access
                Return var
            Case Else
                Throw New NotImplementedException
        End Select

    End Function


    ''' <summary>
    ''' Formats a number for embedding: Nothing or blank text gives NULL, otherwise its text with
    ''' commas swapped for dots, so 3,5 becomes 3.5.
    ''' </summary>
    Public Function fNum(ByVal numero As Object) As String
        If numero Is Nothing Then
            Return "NULL"
        Else
            If numero.ToString.Trim() = "" Then
                Return "NULL"
            Else
                Return numero.ToString().Replace(",", ".")
            End If
        End If
    End Function

    ''' <summary>
    ''' Emits a null-replacement expression through the class IIf; returns Object because no As
    ''' clause is given.
    ''' </summary>
    Public Function IsNULL(ByVal campo As String, ByVal senullo As String)
        Return IIf(campo & " IS NULL", senullo, campo)
    End Function

    ''' <summary>
    ''' Emits an inline conditional: Access's IIf function, or a searched CASE for SQL Server; all
    ''' three arguments are SQL text.
    ''' </summary>
    Function IIf(ByVal condizione As String, ByVal seVero As String, ByVal seFalso As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "IIf(" & condizione & "," & seVero & "," & seFalso & ")"
            Case SqlDialect.Mysql
                Throw New Exception("Mysql IIf non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle IIf non implementato")
            Case SqlDialect.SQLServer
                Return "CASE  WHEN " & condizione & " THEN " & seVero & " ELSE " & seFalso & " END "
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Emits a numeric test usable as a condition for IIf above.
    ''' </summary>
    Public Function IsNumeric(ByVal valore As String) As String
        Select Case SelctedSQLDialect
            Case SqlDialect.Access
                Return "IsNumeric(" + valore + ")"
            Case SqlDialect.Mysql
                Throw New Exception("Mysql IIf non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle IIf non implementato")
            Case SqlDialect.SQLServer
                ' SQL Server's ISNUMERIC returns an integer, so =1 turns it into the predicate a
                ' CASE WHEN needs.
                Return "IsNumeric(" + valore + ")=1"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Joins SQL expressions into one string expression with nulls turned into empty text, since a
    ''' null operand would otherwise make the whole SQL Server + chain null. An empty argument list
    ''' gives an empty string.
    ''' </summary>
    Function Concat(ByVal ParamArray str() As String) As String
        Dim outStr As String = ""
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                For i = 0 To str.Length - 1
                    ' Access: each piece becomes Cstr(IIf(x IS NULL,'',x)), joined with &.
                    outStr &= "Cstr(" & IsNULL(str(i), "''") & ")"
                    If i < str.Length - 1 Then outStr += " & "
                Next
            Case SqlDialect.Mysql
                Throw New Exception("Mysql Concat non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle Concat non implementato")
            Case SqlDialect.SQLServer
                For i = 0 To str.Length - 1
                    ' SQL Server: a piece that is already a quoted literal after trimming is kept
                    ' as is; pieces must not be Nothing, since Trim is called on them.
                    If str(i).Trim.StartsWith("'") And str(i).Trim.EndsWith("'") Then
                        outStr += str(i)
                    Else
                        ' Non-literal pieces are cast to VARCHAR(1000) and passed through
                        ' ValueIfNull, which replaces both NULL and empty text with ''.
                        outStr += ValueIfNull("CAST(" + str(i) + " AS VARCHAR(1000))", "''")
                    End If

                    If i < str.Length - 1 Then outStr += " + "
                Next
        End Select
        ' A dialect with no branch here falls through and returns whatever was accumulated, which
        ' is an empty string.
        Return outStr
    End Function

    ''' <summary>
    ''' Emits a cast to floating point: CDbl for Access, float for SQL Server.
    ''' </summary>
    Function fCnDbl(ByVal Valore As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "CDbl(" & Valore & ")"
            Case SqlDialect.Mysql
                Throw New Exception("Mysql Concat non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle Concat non implementato")
            Case SqlDialect.SQLServer
                Return "CAST(" & Valore & " AS float)"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Emits a date conversion; for SQL Server, dots in the value are turned into colons at query
    ''' time before the cast, so a time written 12.30 is read as 12:30.
    ''' </summary>
    Function fCnDate(ByVal Valore As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "CDate(" & Valore & ")"
            Case SqlDialect.Mysql
                Throw New Exception("Mysql Concat non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle Concat non implementato")
            Case SqlDialect.SQLServer
                Return "CAST(REPLACE(" & Valore & ",'.',':') AS datetime)"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Strips leading zeros from numeric text at query time by converting to an integer and back,
    ''' so 00123 yields 123 while non-numeric values pass through unchanged; returns Object.
    ''' </summary>
    Public Function fStrRimuoviZeroIniziali(ByVal campo As String)
        Return IIf(IsNumeric(campo), fCnStr(fCnLng(campo)), campo)
    End Function

    ''' <summary>
    ''' Emits a conversion to text; on Access, a null value is turned into '' before CStr is
    ''' applied.
    ''' </summary>
    Function fCnStr(ByVal Valore As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return IIf(Valore & " IS NULL", "''", "CStr(" & Valore & ")")

            Case SqlDialect.Mysql
                Throw New Exception("Mysql Concat non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle Concat non implementato")
            Case SqlDialect.SQLServer
                Return "CAST(" & Valore & " AS varchar(8000))"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Emits an integer cast: CLng for Access, bigint for SQL Server.
    ''' </summary>
    Function fCnLng(ByVal Valore As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "CLng(" & Valore & ")"
            Case SqlDialect.Mysql
                Throw New Exception("Mysql Concat non implementato")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle Concat non implementato")
            Case SqlDialect.SQLServer
                Return "CAST(" & Valore & " AS bigint)"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Rounds to two decimals: a DECIMAL(17,2) value on SQL Server, formatted text on Access.
    ''' </summary>
    Function fDblR(ByVal campo As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                Return " CAST(" & campo & " AS DECIMAL(17,2)) "
            Case SqlDialect.Access
                Return " FORMAT (" & campo & ", '##0.00')"
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

    ''' <summary>
    ''' Like fNum but takes text: blank gives NULL, otherwise commas become dots; Trim is called
    ''' directly, so Nothing is not accepted.
    ''' </summary>
    Public Function fDbl(ByVal numero As String) As String
        If numero.Trim() = "" Then
            Return "NULL"
        Else
            Return numero.ToString().Replace(",", ".")
        End If
    End Function

    ''' <summary>
    ''' Maps True and False to the literals 1 and 0.
    ''' </summary>
    Public Function fBool(ByVal valore As Boolean) As String
        If valore Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Access only: empty text gives NULL, otherwise CBool decides between 'S' and 'N'; text CBool
    ''' cannot read raises InvalidCastException.
    ''' </summary>
    Public Function fBool(ByVal valore As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                If valore = "" Then
                    Return "NULL"
                Else
                    If CBool(valore) Then Return "'S'" Else Return "'N'"
                End If
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Reads "1" as True; "0" and any other text, which reaches the end of the function without a
    ''' Return, give False.
    ''' </summary>
    Public Function Bool(ByVal val As String) As Boolean
        If val = "1" Then Return True
        If val = "0" Then Return False
    End Function


    ''' <summary>
    ''' Turns date text into a literal; the parameter is untyped, so Trim and ToString are resolved
    ''' late and Nothing and blank both give NULL.
    ''' </summary>
    Public Function fDate(ByVal data) As String
        If data Is Nothing Then
            Return "NULL"
        Else
            If data.Trim = "" Then
                Return "NULL"
            Else
                Select Case Me.SelctedSQLDialect
                    Case SqlDialect.Access
                        Return "'" & data.ToString() & "'"
                    Case SqlDialect.Mysql
                        ' MySQL reads fixed positions, year at 6-9, month at 3-4 and day at 0-1,
                        ' so text laid out as dd/mm/yyyy becomes 'yyyymmdd'; shorter input throws
                        ' in Substring.
                        Return "'" & data.ToString().Substring(6, 4) & data.ToString().Substring(3, 2) & data.ToString().Substring(0, 2) & "'"
                    Case SqlDialect.Oracle
                        Throw New Exception("Oracle formattazione data non è gestito")
                    Case SqlDialect.SQLServer
                        ' Dots become colons so times written with dots parse on SQL Server.
                        Return "'" & data.ToString().Replace(".", ":") & "'"
                    Case Else
                        Throw New NotImplementedException
                End Select
            End If
        End If
    End Function

    ''' <summary>
    ''' Formats a date field as dd/mm/yyyy text; CONVERT style 103 gives that layout on SQL Server.
    ''' </summary>
    Public Function fDateR(ByVal campo) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "Format(" & campo & ",'dd/mm/yyyy')"
            Case SqlDialect.Mysql
                Return campo
            Case SqlDialect.Oracle
                Throw New Exception("Oracle formattazione data non è gestito")
            Case SqlDialect.SQLServer
                Return "CONVERT(char(10)," & campo & " , 103)"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Builds a date literal for comparisons, returning Object; Access takes #yyyy/mm/dd# read from
    ''' the same dd/mm/yyyy positions as fDate's MySQL case.
    ''' </summary>
    Public Function fDateCmp(ByVal data)
        If data Is Nothing Then
            Return "NULL"
        Else
            If data.Trim = "" Then
                Return "NULL"
            Else
                Select Case Me.SelctedSQLDialect
                    Case SqlDialect.Access
                        Return "#" & data.ToString().Substring(6, 4) & "/" & data.ToString().Substring(3, 2) & "/" & data.ToString().Substring(0, 2) & "#"
                    Case SqlDialect.Mysql
                        Return "'" & data.ToString().Substring(6, 4) & data.ToString().Substring(3, 2) & data.ToString().Substring(0, 2) & "'"
                    Case SqlDialect.Oracle
                        Throw New Exception("Oracle formattazione data non è gestito")
                    Case SqlDialect.SQLServer
                        Return "'" & data.Replace(".", ":") & "'"
                    Case Else
                        Throw New NotImplementedException
                End Select
            End If
        End If
    End Function


    ''' <summary>
    ''' Runs a non-query on its own connection, opened and disposed within the call, so it cannot
    ''' join a transaction.
    ''' </summary>
    Public Sub ExecQry(ByVal sql As String)
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Using conn As New System.Data.Odbc.OdbcConnection(Me.ConnectionString)
                    conn.Open()
                    Dim command As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(sql, conn)
                    command.CommandTimeout = MAX_TIMEOUT_SQL
                    command.ExecuteNonQuery()
                    conn.Close()
                End Using

            Case SqlDialect.SQLServer
                Using conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
                    conn.Open()
                    Dim command As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sql, conn)
                    command.CommandTimeout = MAX_TIMEOUT_SQL
                    command.ExecuteNonQuery()
                    conn.Close()
                End Using
            ' Mysql and Oracle run nothing here, yet the text below is still logged.
            Case SqlDialect.Mysql

            Case SqlDialect.Oracle

        End Select
        ' Logging happens only after a successful run; an exception from the command skips it.
        If EnableLog Then LogMethod.Invoke(sql)
    End Sub

    ''' <summary>
    ''' Opens a reader on a connection the caller owns and must already have opened; the connection
    ''' is cast to the provider's type, so a mismatched connection type raises InvalidCastException.
    ''' The reader keeps that connection busy until closed, and no timeout is set.
    ''' </summary>
    Function ExecDataReader(ByVal sql As String, ByRef connessioneUtilizzare As Common.DbConnection, Optional ByRef transazioneUtilizzare As Common.DbTransaction = Nothing) As Common.DbDataReader
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Dim command As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(sql, connessioneUtilizzare)
                command.Transaction = transazioneUtilizzare
                Return command.ExecuteReader()
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Dim command As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sql, connessioneUtilizzare)
                command.Transaction = transazioneUtilizzare
                Return command.ExecuteReader()
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Fills a DataTable from a query, either on a per-call connection or on the caller's
    ''' connection and transaction.
    ''' </summary>
    Public Sub ExecQry(ByVal sql As String, ByRef tbl As DataTable, Optional ByVal connessioneUtilizzare As Common.DbConnection = Nothing, Optional ByVal transazioneUtilizzare As Common.DbTransaction = Nothing)
        ' tbl is ByRef and always replaced, so any table passed in is discarded even when no
        ' branch runs.
        tbl = New DataTable
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                If connessioneUtilizzare Is Nothing Then 'esegue una query senza transazione
                    Using conn As New System.Data.Odbc.OdbcConnection(Me.ConnectionString)
                        conn.Open()
                        Dim da As New System.Data.Odbc.OdbcDataAdapter(sql, conn)
                        da.Fill(tbl)
                        conn.Close()

                    End Using
                Else 'eseguo una query in modalità transazione
                    ' The caller's connection must be open and stays open; Fill does not close it.
                    Dim da As New System.Data.Odbc.OdbcDataAdapter(sql, connessioneUtilizzare)
                    da.SelectCommand.Transaction = transazioneUtilizzare
                    da.Fill(tbl)
                End If
            Case SqlDialect.SQLServer
                If connessioneUtilizzare Is Nothing Then 'esegue una query senza transazione
                    Using conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
                        conn.Open()
                        Dim da As New System.Data.SqlClient.SqlDataAdapter(sql, conn)
                        da.SelectCommand.CommandTimeout = MAX_TIMEOUT_SQL
                        da.Fill(tbl)
                        conn.Close()
                    End Using
                Else 'eseguo una query in modalità transazione
                    Dim da As New System.Data.SqlClient.SqlDataAdapter(sql, connessioneUtilizzare)
                    da.SelectCommand.Transaction = transazioneUtilizzare
                    da.SelectCommand.CommandTimeout = MAX_TIMEOUT_SQL
                    da.Fill(tbl)
                End If
        End Select
        If EnableLog Then LogMethod.Invoke(sql)
    End Sub

    ''' <summary>
    ''' Derives the next id as MAX(campo)+1, reading within the caller's transaction when one is
    ''' given: a maximum of 41 returns 42.
    ''' </summary>
    Function ProssimoID(ByVal campo As String, ByVal tabella As String, Optional ByRef connessioneUtilizzare As Common.DbConnection = Nothing, Optional ByRef transazioneUtilizzare As Common.DbTransaction = Nothing) As String
        Dim tbl As New DataTable
        ExecQry("SELECT MAX(" & campo & ") FROM " & tabella, tbl, connessioneUtilizzare, transazioneUtilizzare)
        ' MAX over an empty table yields NULL, which gives "1".
        If IsDBNull(tbl.Rows(0)(0)) Or tbl.Rows(0)(0) Is Nothing Then Return "1"
        ' The maximum must parse as Int32, otherwise Integer.Parse throws.
        Return (Integer.Parse(tbl.Rows(0)(0).ToString()) + 1).ToString
    End Function

    ''' <summary>
    ''' Returns True when at least one row of tabella has campo equal to valore.
    ''' </summary>
    Function IntegrityByField(ByVal campo As String, ByVal tabella As String, ByVal valore As String) As Boolean
        Dim tbl As New DataTable
        ' valore is inserted unquoted, so text must already be a literal from fStr or fNum.
        ExecQry("SELECT COUNT(*) FROM " & tabella & " WHERE " & campo & " = " + valore, tbl, Nothing, Nothing)
        If tbl.Rows(0)(0).ToString() = "0" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Turns the first column of a table into a parenthesised list for an IN clause, quoting
    ''' through fStr when flstr is True: rows 1 and 2 give (1,2).
    ''' </summary>
    Function JoinResults(ByVal tbl As DataTable, ByVal flstr As Boolean) As String
        Dim out As String = ""
        For Each row As System.Data.DataRow In tbl.Rows
            If flstr Then
                out += fStr(row(0).ToString()) + ","
            Else
                out += row(0).ToString() + ","
            End If

        Next
        If out.Length > 0 Then
            out = out.Remove(out.Length - 1, 1)
            Return "(" & out & ")"
        Else
            If flstr = True Then
                ' An empty table still yields a one-item list, because IN () is not valid SQL.
                Return "('ççç')"
            Else
                Return "(-1)"
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs SELECT DISTINCT on one column and joins the values like JoinResults; whereCond is
    ''' appended after the table name, so it must carry its own WHERE keyword or be empty.
    ''' </summary>
    Function JoinCode(ByVal nometabella As String, ByVal campocercato As String, ByVal whereCond As String, ByVal flStr As Boolean) As String
        Dim tbl As New DataTable
        Dim out As String = ""
        Dim qry As String
        qry = "SELECT DISTINCT " & campocercato & " FROM  " & nometabella & " " & whereCond
        ExecQry(qry, tbl, Nothing, Nothing)


        For Each row As System.Data.DataRow In tbl.Rows
            If flStr Then
                out += fStr(row(0)) + ","
            Else
                out &= row(0) & ","
            End If
        Next
        If out.Length > 0 Then
            out = out.Remove(out.Length - 1, 1)
            Return "(" & out & ")"
        Else
            If flStr = True Then
                Return "('ççç')"
            Else
                Return "(-1)"
            End If

        End If

    End Function

    ''' <summary>
    ''' Given a field holding ddmmyyyy text, builds an SQL expression for mm/yyyy from positions 3-4
    ''' and 5-8 using the class's Mid and Concat.
    ''' </summary>
    Public Function FormatDateMMYYYY(ByVal data As String) As String
        Return Concat(Mid(data, 3, 2), "'/'", Mid(data, 5, 4))
    End Function

    Function FormatDateDDMMYYYY(ByVal data As String) As String
        Return Concat(Mid(data, 1, 2), "'/'", Mid(data, 3, 2), "'/'", Mid(data, 5, 4))
    End Function

    ''' <summary>
    ''' From yyyymmdd text builds dd/mm/yyyy: positions 7-8, 5-6, then 1-4.
    ''' </summary>
    Function FormatFromDateYYYYMMDD(ByVal data As String) As String
        Return Concat(Mid(data, 7, 2), "'/'", Mid(data, 5, 2), "'/'", Mid(data, 1, 4))
    End Function

    ''' <summary>
    ''' Substring with 1-based start; the integer overload prints numbers.
    ''' </summary>
    Function Mid(ByVal val As String, ByVal iPartenza As Integer, ByVal nCaratt As Integer) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "Mid(" + val + "," + iPartenza.ToString + "," + nCaratt.ToString + ")"
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Return "SUBSTRING(" + val + "," + iPartenza.ToString + "," + nCaratt.ToString + ")"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' This overload takes the start and length as SQL text, so they can themselves be expressions.
    ''' </summary>
    Function Mid(ByVal val As String, ByVal iPartenza As String, ByVal nCaratt As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "Mid(" + val + "," + iPartenza + "," + nCaratt + ")"
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Return "SUBSTRING(" + val + "," + iPartenza + "," + nCaratt + ")"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    Function Trim(ByVal val As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "LTRIM(RTRIM(" + val + "))"
            Case SqlDialect.Mysql
                Throw New Exception("MySql Mid non implementata")
            Case SqlDialect.Oracle
                Throw New Exception("Oracle Mid non implementata")
            Case SqlDialect.SQLServer
                Return "LTRIM(RTRIM(" + val + "))"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Position of valoreCercare within stringa, 1-based with 0 when absent; SQL Server's CHARINDEX
    ''' takes its arguments in the reverse order.
    ''' </summary>
    Function Instr(ByVal stringa As String, ByVal valoreCercare As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return " INSTR(" + stringa + "," + valoreCercare + ")"
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Return "CHARINDEX(" + valoreCercare + "," + stringa + ")"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Emits a length call; on SQL Server, LEN does not count trailing spaces.
    ''' </summary>
    Function Len(ByVal stringa As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return " Len(" + stringa + ")"
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Return "Len(" + stringa + ")"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    Function Year(ByVal stringa As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return " YEAR(" + stringa + ")"
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Return "YEAR(" + stringa + ")"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Builds (campo='a' OR campo='b' ) from the non-empty entries, quoted with fStr; a Nothing
    ''' entry equals "" in Visual Basic and is skipped.
    ''' </summary>
    Function OrFilter(ByVal lstCF As List(Of String), ByVal campo As String) As String
        Dim out As String = "("
        Dim datafound As Boolean = False
        For i As Int32 = 0 To lstCF.Count - 1
            If Not lstCF(i) = "" Then
                out += campo + "=" + fStr(lstCF(i)) + " OR "
                datafound = True
            End If
        Next
        If datafound = False Then
            out += "1=0 "
        Else
            ' Cutting three characters removes the trailing "OR " and leaves a space before the
            ' closing bracket.
            out = out.Substring(0, out.Length - 3)
        End If
        out += ")"
        Return out
    End Function

    ''' <summary>
    ''' Same shape as OrFilter with a choice of test per entry; numeric wins over filtroLike, giving
    ''' campo=3.5 via fNum instead of a quoted or LIKE test.
    ''' </summary>
    Public Function InFilter(ByVal elencoValori As List(Of String), ByVal campo As String, Optional ByVal filtroLike As Boolean = False, Optional ByVal numeric As Boolean = False) As String
        Dim out As String = "("
        Dim datafound As Boolean = False
        For i As Int32 = 0 To elencoValori.Count - 1
            If Not elencoValori(i) = "" Then
                If numeric Then
                    out += campo + "=" + fNum(elencoValori(i)) + " OR "
                Else
                    If filtroLike Then
                        out += campo + " LIKE " + fStr("%" & elencoValori(i) & "%") + " OR "
                    Else
                        out += campo + "=" + fStr(elencoValori(i)) + " OR "
                    End If
                End If
                datafound = True
            End If
        Next
        If datafound = False Then
            ' No usable entry gives (1=0 ), which matches no rows while keeping the SQL valid.
            out += "1=0 "
        Else
            out = out.Substring(0, out.Length - 3)
        End If
        out += ")"
        Return out
    End Function

    ''' <summary>
    ''' Replaces a null field with valore, and with stringa True an empty one as well: Name with
    ''' 'n/a' gives CASE  WHEN Name = '' OR Name IS NULL THEN 'n/a' ELSE Name END.
    ''' </summary>
    Public Function ValueIfNull(ByVal nomeCampo As String, ByVal valore As String, Optional ByVal stringa As Boolean = True) As String

        If stringa Then
            Return IIf(nomeCampo + " = '' OR " + nomeCampo + " IS NULL", valore, nomeCampo)
        Else
            Return IIf(nomeCampo + " IS NULL", valore, nomeCampo)
        End If
    End Function

    ''' <summary>
    ''' Returns an open connection that the caller owns and must dispose; it is the one to pass,
    ''' with any transaction begun on it, to the overloads that take a connection.
    ''' </summary>
    Public Function GetNewConnection() As System.Data.Common.DbConnection
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Dim conn As New System.Data.Odbc.OdbcConnection(Me.ConnectionString)
                conn.Open()
                Return conn
            Case SqlDialect.Mysql
                Throw New NotImplementedException
            Case SqlDialect.Oracle
                Throw New NotImplementedException
            Case SqlDialect.SQLServer
                Dim conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
                conn.Open()
                Return conn
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    Public Sub ExecQry(ByVal sql As String, ByVal conn As Common.DbConnection, Optional ByVal trans As Common.DbTransaction = Nothing)
        ' Both arguments Nothing fall back to the self-managed overload, which does its own
        ' logging, so the text is not logged twice.
        If conn Is Nothing And trans Is Nothing Then
            ExecQry(sql)
        Else
            Select Case Me.SelctedSQLDialect
                Case SqlDialect.Access
                    Dim command As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(sql, conn, trans)
                    command.ExecuteNonQuery()
                    command.Dispose()
                Case SqlDialect.SQLServer
                    Dim command As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sql, conn, trans)
                    command.CommandTimeout = MAX_TIMEOUT_SQL
                    command.ExecuteNonQuery()
                    command.Dispose()
                Case Else
                    Throw New NotImplementedException("ExecQry")
            End Select
            If EnableLog Then LogMethod.Invoke(sql)
        End If
    End Sub

    ''' <summary>
    ''' Lists user tables sorted by name; the type filter differs because the Access ODBC driver
    ''' reports TABLE and SQL Server reports BASE TABLE.
    ''' </summary>
    Public Function SchemaDB() As DataTable
        Dim schema As DataTable
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Dim conn As New System.Data.Odbc.OdbcConnection(Me.ConnectionString)
                conn.Open()
                schema = conn.GetSchema("Tables")
                ' Closing the connection before sorting is fine because the view works on the
                ' in-memory schema table.
                Dim dv As New DataView(schema, "TABLE_TYPE = 'TABLE'", "", DataViewRowState.CurrentRows)
                conn.Close()
                dv.Sort = "TABLE_NAME"
                Return dv.ToTable()
            Case SqlDialect.SQLServer
                Dim conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
                conn.Open()
                schema = conn.GetSchema("tables")
                Dim dv As New DataView(schema, "TABLE_TYPE = 'BASE TABLE'", "", DataViewRowState.CurrentRows)
                conn.Close()
                dv.Sort = "TABLE_NAME"
                Return dv.ToTable()
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Loads only column and key definitions of the query's result into tbl, with no rows, via
    ''' FillSchema with SchemaType.Source.
    ''' </summary>
    Sub ExecQrySchema(ByVal sql As String, ByRef tbl As DataTable, Optional ByVal connessioneUtilizzare As System.Data.Odbc.OdbcConnection = Nothing, Optional ByVal transazioneUtilizzare As Common.DbTransaction = Nothing)
        tbl = New DataTable()
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                If connessioneUtilizzare Is Nothing Then
                    ' esegue una query senza transazione
                    Using conn As New System.Data.Odbc.OdbcConnection(Me.ConnectionString)
                        conn.Open()
                        Dim da As New System.Data.Odbc.OdbcDataAdapter(sql, conn)
                        da.FillSchema(tbl, SchemaType.Source)
                        conn.Close()
                    End Using
                Else
                    ' eseguo una query in modalità transazione
                    Dim da As New System.Data.Odbc.OdbcDataAdapter(sql, connessioneUtilizzare)
                    da.SelectCommand.Transaction = transazioneUtilizzare
                    da.FillSchema(tbl, SchemaType.Source)

                End If
            Case SqlDialect.SQLServer
                ' The SQL Server path always opens its own connection and does not use the
                ' connection or transaction arguments.
                Using conn As New System.Data.SqlClient.SqlConnection(Me.ConnectionString)
                    conn.Open()
                    Dim da As New System.Data.SqlClient.SqlDataAdapter(sql, conn)
                    da.FillSchema(tbl, SchemaType.Source)
                    conn.Close()
                End Using
            Case Else
                Throw New NotImplementedException("ExecQeySchema non implementato")
        End Select
    End Sub

    ''' <summary>
    ''' Inserts stringIns at position start after removing delete characters; Access rebuilds this
    ''' from LEFT, &amp; and MID: 'abcdef', 3, 2, 'XY' gives 'abXYef' in both.
    ''' </summary>
    Public Function Stuff(ByVal stringOrig As String, ByVal start As String, ByVal delete As String, ByVal stringIns As String)
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.SQLServer
                Return "STUFF(" + stringOrig + "," + start + "," + delete + "," + stringIns + ")"
            Case SqlDialect.Access
                Return "LEFT(" + stringOrig + ", " + start + "-1) & " + stringIns + "  &  MID(" + stringOrig + ", " + start + " + " + delete + ")"
            Case Else
                Throw New NotImplementedException("Funzione Stuff non implementata")
        End Select
    End Function

    ''' <summary>
    ''' Access only: rebuilds ddmmyyyy text as yyyy/mm/dd from positions 5-8, 3-4 and 1-2.
    ''' </summary>
    Public Function FormatDateYYYYMMDD(ByVal data As String) As String
        Select Case Me.SelctedSQLDialect
            Case SqlDialect.Access
                Return "Mid(" + data + ",5,4) & '/' & Mid(" + data + ",3,2) & '/' & Mid(" + data + ",1,2)"
            Case Else
                Throw New NotImplementedException("Funzione Stuff non implementata")
        End Select
    End Function

    ''' <summary>
    ''' Registry key under HKEY_LOCAL_MACHINE holding the Jet 4.0 engine setting that the two
    ''' methods below write.
    ''' </summary>
    Public Const ACCESS_PATH_MAX_LOCKS_PER_FILE As String = "SOFTWARE\Microsoft\Jet\4.0\Engines\Jet 4.0\"
    Public Const ACCESS_OPTION_MaxLocksPerFile As String = "MaxLocksPerFile"
    Public Const ACCESS_OPTION_MaxLocksPerFileDefaultValue As String = "251c"
    ''' <summary>
    ''' The changed and default values are written as strings, exactly as given.
    ''' </summary>
    Public Const ACCESS_OPTION_MaxLocksPerFileCheangedValue As String = "4c4b40"


    ''' <summary>
    ''' For Access, writes the changed value under the key, creating the key if missing; writing
    ''' under LocalMachine usually needs elevated rights, and any exception is discarded without
    ''' notice. Other dialects do nothing.
    ''' </summary>
    Sub LockPerFileIncrease()
        Select Case SelctedSQLDialect
            Case SqlDialect.Access
                Try
                    'cambia il valore del registro
                    Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ACCESS_PATH_MAX_LOCKS_PER_FILE)
                        key.SetValue(ACCESS_OPTION_MaxLocksPerFile, ACCESS_OPTION_MaxLocksPerFileCheangedValue)
                    End Using
                Catch ex As Exception

                End Try
        End Select
    End Sub


    ''' <summary>
    ''' Counterpart of LockPerFileIncrease: writes the value named as default back, with the same
    ''' silent handling of failures.
    ''' </summary>
    Sub LockPerFileReset()
        Select Case SelctedSQLDialect
            Case SqlDialect.Access
                Try
                    Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ACCESS_PATH_MAX_LOCKS_PER_FILE)
                        key.SetValue(ACCESS_OPTION_MaxLocksPerFile, ACCESS_OPTION_MaxLocksPerFileDefaultValue)
                    End Using
                Catch ex As Exception

                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Replaces one specific value of a field: f, 0, 'none' gives CASE  WHEN f=0 THEN 'none' ELSE f
    ''' END.
    ''' </summary>
    Function ValueIfValue(ByVal nomeCampo As String, ByVal valoreiniziale As String, ByVal valoreFinale As String)
        Return IIf(nomeCampo + "=" + valoreiniziale, valoreFinale, nomeCampo)
    End Function

    ''' <summary>
    ''' Tests two intervals for overlap with four cases: the first contains the second, the second
    ''' contains the first, the first straddles the second's start, or it straddles the second's
    ''' end. The strict comparisons in the last two mean [1,5] and [5,9] count as not overlapping,
    ''' while equal intervals match the first case.
    ''' </summary>
    Function OverlappedInterval(ByVal int1Start As String, ByVal int1End As String, ByVal int2Start As String, ByVal int2End As String)
        Return "(     (" & int1Start & " <= " & int2Start & " AND " & int1End & " >= " & int2End & ")  OR (" & int1Start & " >= " & int2Start & " AND " & int1End & " <= " & int2End & ")  OR (" & int1Start & " <  " & int2Start & " AND " & int1End & " >  " & int2Start & ")  OR (" & int1Start & " <  " & int2End & "   AND " & int1End & " >  " & int2End & ")  )"
    End Function

    ''' <summary>
    ''' Shallow copy; the instance state is strings and an enum, so changing the clone's properties
    ''' leaves the original alone, while the shared logging settings stay common to both.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
