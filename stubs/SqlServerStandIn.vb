' STAND-IN for Microsoft SQL Server, which cannot be had on this machine.
' A DbProviderFactory whose connections hand every statement on to a SQLite file through
' Mono.Data.Sqlite, after rewriting the parts of SQL Server's dialect that the library sends:
' TOP, string "+", LEFT/RIGHT/ISNULL/LEN/STR/GETDATE, CAST(... AS [N]CHAR(n)) padding, LIKE with
' [sets], exact division of decimal values, UPDATE ... FROM ... JOIN, DELETE without FROM,
' IDENTITY keys, keywords glued to numbers or quotes. Text compares as SQL Server's default
' collation does (case-insensitive, trailing blanks ignored); dates are ISO 8601 text.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

Public Class SqlServerStandInFactory
  Inherits DbProviderFactory

  Public Shared ReadOnly Instance As New SqlServerStandInFactory

  Public Overrides Function CreateConnection() As DbConnection
    Return New StandInConnection
  End Function

  ''' <summary>A new database file holding the statements of a schema script (separated by ";").</summary>
  Public Shared Sub CreateDatabase(ByVal strFile As String, ByVal strSchemaSql As String)
    If IO.File.Exists(strFile) Then IO.File.Delete(strFile)
    Using conn As New StandInConnection
      conn.ConnectionString = "Data Source=" & strFile
      conn.Open()
      Using cmd As DbCommand = conn.CreateCommand
        For Each strStmt As String In strSchemaSql.Split(";"c)
          If strStmt.Trim = "" Then Continue For
          cmd.CommandText = strStmt
          cmd.ExecuteNonQuery()
        Next
      End Using
    End Using
  End Sub
End Class

Public Class StandInConnection
  Inherits DbConnection

  Private Shared bRegistered As Boolean
  Friend ReadOnly Inner As New SqliteConnection

  Public Overrides Property ConnectionString As String
    Get
      Return Inner.ConnectionString
    End Get
    Set(value As String)
      Inner.ConnectionString = value
    End Set
  End Property

  Public Overrides ReadOnly Property Database As String
    Get
      Return Inner.Database
    End Get
  End Property

  Public Overrides ReadOnly Property DataSource As String
    Get
      Return Inner.DataSource
    End Get
  End Property

  Public Overrides ReadOnly Property ServerVersion As String
    Get
      Return Inner.ServerVersion
    End Get
  End Property

  Public Overrides ReadOnly Property State As ConnectionState
    Get
      Return Inner.State
    End Get
  End Property

  Public Overrides Sub ChangeDatabase(databaseName As String)
    Inner.ChangeDatabase(databaseName)
  End Sub

  Public Overrides Sub Close()
    Inner.Close()
  End Sub

  Public Overrides Sub Open()
    SyncLock GetType(StandInConnection)
      If Not bRegistered Then
        For Each t As Type In GetType(StandInConnection).Assembly.GetTypes
          If t.IsSubclassOf(GetType(SqliteFunction)) Then SqliteFunction.RegisterFunction(t)
        Next
        bRegistered = True
      End If
    End SyncLock
    ' Mono's provider sets the journal mode at every open: WAL lets a reader outside a
    ' transaction see the committed rows while another connection writes.
    If Inner.ConnectionString.IndexOf("Journal Mode", StringComparison.OrdinalIgnoreCase) < 0 Then Inner.ConnectionString &= ";Journal Mode=WAL"
    Inner.Open()
    Using cmd As SqliteCommand = Inner.CreateCommand
      cmd.CommandText = "PRAGMA busy_timeout = 30000"
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
    Return New StandInTransaction(Me, Inner.BeginTransaction())
  End Function

  Protected Overrides Function CreateDbCommand() As DbCommand
    Return New StandInCommand(Me)
  End Function

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then Inner.Dispose()
    MyBase.Dispose(disposing)
  End Sub
End Class

Public Class StandInTransaction
  Inherits DbTransaction

  Private ReadOnly oConn As StandInConnection
  Friend ReadOnly Inner As SqliteTransaction

  Public Sub New(ByVal conn As StandInConnection, ByVal trans As SqliteTransaction)
    oConn = conn
    Inner = trans
  End Sub

  Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
    Get
      Return Inner.IsolationLevel
    End Get
  End Property

  Protected Overrides ReadOnly Property DbConnection As DbConnection
    Get
      Return oConn
    End Get
  End Property

  Public Overrides Sub Commit()
    Inner.Commit()
  End Sub

  Public Overrides Sub Rollback()
    Inner.Rollback()
  End Sub
End Class

Public Class StandInCommand
  Inherits DbCommand

  Private oConn As StandInConnection
  Private oTrans As StandInTransaction
  Private ReadOnly Inner As New SqliteCommand

  Public Sub New(ByVal conn As StandInConnection)
    oConn = conn
  End Sub

  Public Overrides Property CommandText As String
  Public Overrides Property CommandTimeout As Integer
  Public Overrides Property CommandType As CommandType
  Public Overrides Property DesignTimeVisible As Boolean
  Public Overrides Property UpdatedRowSource As UpdateRowSource

  Protected Overrides Property DbConnection As DbConnection
    Get
      Return oConn
    End Get
    Set(value As DbConnection)
      oConn = DirectCast(value, StandInConnection)
    End Set
  End Property

  Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
    Get
      Return Inner.Parameters
    End Get
  End Property

  Protected Overrides Property DbTransaction As DbTransaction
    Get
      Return oTrans
    End Get
    Set(value As DbTransaction)
      oTrans = DirectCast(value, StandInTransaction)
    End Set
  End Property

  Public Overrides Sub Cancel()
    Inner.Cancel()
  End Sub

  Public Overrides Sub Prepare()
  End Sub

  Protected Overrides Function CreateDbParameter() As DbParameter
    Return Inner.CreateParameter()
  End Function

  Private Sub Bind()
    Inner.Connection = oConn.Inner
    Inner.Transaction = If(oTrans Is Nothing, Nothing, oTrans.Inner)
    Inner.CommandText = SqlServerDialect.Translate(CommandText)
    ' date parameters are stored as the date literals are: 'yyyy-MM-ddTHH:mm:ss'
    For Each p As SqliteParameter In Inner.Parameters
      If TypeOf p.Value Is Date Then
        p.DbType = DbType.String
        p.Value = IsoDate(CDate(p.Value))
      End If
    Next
  End Sub

  Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
    Bind()
    Return Inner.ExecuteReader(behavior)
  End Function

  Public Overrides Function ExecuteNonQuery() As Integer
    Bind()
    Return Inner.ExecuteNonQuery()
  End Function

  Public Overrides Function ExecuteScalar() As Object
    Bind()
    Return Inner.ExecuteScalar()
  End Function
End Class

''' <summary>Rewrites SQL Server's dialect, as the library sends it, into SQLite's.</summary>
Public Module SqlServerDialect

  Private Enum TK
    Word
    Number
    Text
    Symbol
  End Enum

  Private Class Token
    Public Kind As TK
    Public Value As String
    Public Sub New(ByVal k As TK, ByVal v As String)
      Kind = k
      Value = v
    End Sub
    Public Function IsWord(ByVal ParamArray words() As String) As Boolean
      If Kind <> TK.Word Then Return False
      For Each w As String In words
        If String.Equals(Value, w, StringComparison.OrdinalIgnoreCase) Then Return True
      Next
      Return False
    End Function
    Public Function IsSym(ByVal s As String) As Boolean
      Return Kind = TK.Symbol AndAlso Value = s
    End Function
  End Class

  Private Function Tokenize(ByVal sql As String) As List(Of Token)
    Dim l As New List(Of Token)
    Dim i As Integer = 0
    While i < sql.Length
      Dim c As Char = sql(i)
      Dim j As Integer = i + 1
      If Char.IsWhiteSpace(c) Then
        i = j
        Continue While
      ElseIf c = "-"c AndAlso j < sql.Length AndAlso sql(j) = "-"c Then
        While j < sql.Length AndAlso sql(j) <> vbLf : j += 1 : End While
        i = j
        Continue While
      ElseIf c = "/"c AndAlso j < sql.Length AndAlso sql(j) = "*"c Then
        j = sql.IndexOf("*/", j + 1)
        i = If(j < 0, sql.Length, j + 2)
        Continue While
      ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < sql.Length AndAlso sql(j) = "'"c) Then
        If c <> "'"c Then j += 1
        Dim sb As New StringBuilder("'")
        While j < sql.Length
          If sql(j) = "'"c Then
            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
              sb.Append("''")
              j += 2
              Continue While
            End If
            Exit While
          End If
          sb.Append(sql(j))
          j += 1
        End While
        l.Add(New Token(TK.Text, sb.Append("'").ToString))
        i = j + 1
        Continue While
      ElseIf Char.IsDigit(c) Then
        While j < sql.Length AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
        l.Add(New Token(TK.Number, sql.Substring(i, j - i)))
      ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c Then
        While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0) : j += 1 : End While
        l.Add(New Token(TK.Word, sql.Substring(i, j - i)))
      ElseIf c = "["c OrElse c = """"c Then
        j = sql.IndexOf(If(c = "["c, "]"c, """"c), j)
        If j < 0 Then j = sql.Length - 1
        j += 1
        l.Add(New Token(TK.Word, """" & sql.Substring(i + 1, j - i - 2) & """"))
      ElseIf j < sql.Length AndAlso {"<>", "<=", ">=", "!=", "||", "!<", "!>"}.Contains(sql.Substring(i, 2)) Then
        j += 1
        l.Add(New Token(TK.Symbol, sql.Substring(i, 2)))
      Else
        l.Add(New Token(TK.Symbol, c.ToString))
      End If
      i = j
    End While
    Return l
  End Function

  Private Function Join(ByVal l As List(Of Token)) As String
    Dim sb As New StringBuilder
    For Each t As Token In l
      If sb.Length > 0 Then sb.Append(" ")
      sb.Append(t.Value)
    Next
    Return sb.ToString
  End Function

  Public Function Translate(ByVal sql As String) As String
    If sql Is Nothing Then Return sql
    Dim l As List(Of Token) = Tokenize(sql)
    If l.Count = 0 Then Return sql
    If l(0).IsWord("CREATE") AndAlso l.Count > 1 AndAlso l(1).IsWord("TABLE") Then Return CreateTable(l)
    ' Function names SQLite reads otherwise, and hints it lacks
    For i As Integer = l.Count - 2 To 0 Step -1
      If l(i + 1).IsSym("(") AndAlso l(i).IsWord("LEFT", "RIGHT", "ISNULL", "LEN", "STR", "GETDATE") Then
        l(i) = New Token(TK.Word, "SQLSRV_" & l(i).Value.ToUpperInvariant)
      ElseIf l(i).IsWord("WITH") AndAlso l(i + 1).IsSym("(") AndAlso i + 2 < l.Count AndAlso l(i + 2).IsWord("NOLOCK") Then
        l.RemoveRange(i, 4)
      ElseIf l(i).IsWord("CAST") AndAlso l(i + 1).IsSym("(") Then
        CastChar(l, i)
      End If
    Next
    UnicodeLike(l)
    ' DELETE t WHERE ...
    If l(0).IsWord("DELETE") AndAlso l.Count > 1 AndAlso Not l(1).IsWord("FROM") Then l.Insert(1, New Token(TK.Word, "FROM"))
    If l(0).IsWord("UPDATE") Then UpdateFrom(l)
    Top(l)
    ' A text literal compares as the columns do, also where SQLite would take its own collation
    ' (a literal on the left of IN, a literal against a computed value).
    For i As Integer = l.Count - 1 To 0 Step -1
      If l(i).Kind = TK.Text Then l.Insert(i + 1, New Token(TK.Word, "COLLATE SQLSRV"))
    Next
    ' a / b: SQL Server divides decimal columns exactly, but SQLite keeps their whole values as
    ' integers and would divide those as integers; "a * 1.0 / b" divides as SQL Server does
    For i As Integer = l.Count - 1 To 1 Step -1
      If l(i).IsSym("/") Then l.InsertRange(i, {New Token(TK.Symbol, "*"), New Token(TK.Number, "1.0")})
    Next
    Dim pos As Integer = 0
    Dim res As New List(Of Token)
    While pos < l.Count
      res.AddRange(Additive(l, pos))
      If pos < l.Count Then res.Add(l(pos))
      pos += 1
    End While
    Return Join(res)
  End Function

  ''' <summary>Text columns take the collation of SQL Server: case-insensitive, trailing blanks ignored.
  ''' An int IDENTITY column (declared PRIMARY KEY) becomes SQLite's self-numbering INTEGER PRIMARY KEY.</summary>
  Private Function CreateTable(ByVal l As List(Of Token)) As String
    For i As Integer = l.Count - 1 To 0 Step -1
      If l(i).IsWord("varchar", "nvarchar", "char", "nchar", "text", "ntext") Then
        Dim k As Integer = i + 1
        If k < l.Count AndAlso l(k).IsSym("(") Then k += 3
        l.Insert(k, New Token(TK.Word, "COLLATE SQLSRV"))
      ElseIf l(i).IsWord("IDENTITY") Then
        ' int IDENTITY(1,1), the table's key: SQLite numbers an INTEGER PRIMARY KEY itself
        If i + 1 < l.Count AndAlso l(i + 1).IsSym("(") Then l.RemoveRange(i + 1, Close(l, i + 1) - i)
        l.RemoveAt(i)
        l(i - 1) = New Token(TK.Word, "INTEGER")
      End If
    Next
    Return Join(l)
  End Function

  ''' <summary>CAST(x AS [N]CHAR[(n)]) becomes SQLSRV_CHAR(x, n): SQL Server pads the text to n
  ''' characters, 30 when no length is given.</summary>
  Private Sub CastChar(ByVal l As List(Of Token), ByVal i As Integer)
    Dim e As Integer = Close(l, i + 1)
    Dim k As Integer = e - 1
    Dim strLen As String = "30"
    If l(k).IsSym(")") AndAlso k > i + 3 AndAlso l(k - 2).IsSym("(") Then
      strLen = l(k - 1).Value
      k -= 3
    End If
    If Not l(k).IsWord("CHAR", "NCHAR") OrElse Not l(k - 1).IsWord("AS") Then Return
    l(i) = New Token(TK.Word, "SQLSRV_CHAR")
    l.RemoveRange(k - 1, e - k + 1)
    l.InsertRange(k - 1, {New Token(TK.Symbol, ","), New Token(TK.Number, strLen)})
  End Sub

  ''' <summary>UPDATE t SET ... FROM t INNER JOIN u ON c WHERE w (or FROM u INNER JOIN t ...) becomes
  ''' UPDATE t SET ... FROM u WHERE (c) AND (w); "t." before the SET columns is dropped.</summary>
  Private Sub UpdateFrom(ByVal l As List(Of Token))
    Dim nDepth As Integer = 0
    Dim iFrom As Integer = -1, iJoin As Integer = -1, iOn As Integer = -1, iWhere As Integer = -1
    For i As Integer = 0 To l.Count - 1
      If l(i).IsSym("(") Then nDepth += 1
      If l(i).IsSym(")") Then nDepth -= 1
      If nDepth <> 0 Then Continue For
      If iFrom < 0 AndAlso l(i).IsWord("FROM") Then iFrom = i
      If iFrom >= 0 AndAlso iJoin < 0 AndAlso l(i).IsWord("JOIN") Then iJoin = i
      If iJoin >= 0 AndAlso iOn < 0 AndAlso l(i).IsWord("ON") Then iOn = i
      If iFrom >= 0 AndAlso iWhere < 0 AndAlso l(i).IsWord("WHERE") Then iWhere = i
    Next
    If iFrom < 0 OrElse iJoin < 0 OrElse iOn < 0 Then Return
    Dim strTarget As String = l(1).Value
    Dim iEnd As Integer = If(iWhere < 0, l.Count, iWhere)
    Dim lJoined As List(Of Token) = l.GetRange(iJoin + 1, iOn - iJoin - 1)
    Dim iFirstEnd As Integer = iJoin
    While l(iFirstEnd - 1).IsWord("INNER", "LEFT", "OUTER") : iFirstEnd -= 1 : End While
    ' the target table leaves FROM: the other one stays
    If lJoined(0).IsWord(strTarget) Then lJoined = l.GetRange(iFrom + 1, iFirstEnd - iFrom - 1)
    Dim lCond As List(Of Token) = l.GetRange(iOn + 1, iEnd - iOn - 1)
    Dim lWhere As List(Of Token) = If(iWhere < 0, New List(Of Token), l.GetRange(iWhere + 1, l.Count - iWhere - 1))
    Dim lNew As New List(Of Token)
    For i As Integer = 0 To iFrom - 1
      ' SET t.col = ...: SQLite takes the bare column
      If i + 2 < iFrom AndAlso l(i + 1).IsSym(".") AndAlso l(i).IsWord(strTarget) AndAlso (l(i - 1).IsWord("SET") OrElse l(i - 1).IsSym(",")) Then
        i += 1
        Continue For
      End If
      lNew.Add(l(i))
    Next
    lNew.Add(New Token(TK.Word, "FROM"))
    lNew.AddRange(lJoined)
    lNew.Add(New Token(TK.Word, "WHERE"))
    lNew.Add(New Token(TK.Symbol, "("))
    lNew.AddRange(lCond)
    lNew.Add(New Token(TK.Symbol, ")"))
    If lWhere.Count > 0 Then
      lNew.Add(New Token(TK.Word, "AND"))
      lNew.Add(New Token(TK.Symbol, "("))
      lNew.AddRange(lWhere)
      lNew.Add(New Token(TK.Symbol, ")"))
    End If
    l.Clear()
    l.AddRange(lNew)
  End Sub

  ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n at the end of that select; a select
  ''' with TOP that is a part of a UNION is wrapped as SELECT * FROM (...).</summary>
  Private Sub Top(ByVal l As List(Of Token))
    For i As Integer = l.Count - 1 To 0 Step -1
      If Not l(i).IsWord("SELECT") Then Continue For
      Dim k As Integer = i + 1
      If k < l.Count AndAlso l(k).IsWord("DISTINCT", "ALL") Then k += 1
      If k + 1 >= l.Count OrElse Not l(k).IsWord("TOP") Then Continue For
      Dim lLimit As List(Of Token)
      If l(k + 1).IsSym("(") Then
        Dim e As Integer = Close(l, k + 1)
        lLimit = l.GetRange(k + 1, e - k)
        l.RemoveRange(k, e - k + 1)
      Else
        lLimit = New List(Of Token) From {l(k + 1)}
        l.RemoveRange(k, 2)
      End If
      ' end of this select: a closing parenthesis of an outer level, a UNION, ";" or the end
      Dim nDepth As Integer = 0, j As Integer = i
      While j < l.Count
        If l(j).IsSym("(") Then nDepth += 1
        If l(j).IsSym(")") Then
          If nDepth = 0 Then Exit While
          nDepth -= 1
        End If
        If nDepth = 0 AndAlso (l(j).IsWord("UNION", "EXCEPT", "INTERSECT") OrElse l(j).IsSym(";")) Then Exit While
        j += 1
      End While
      l.Insert(j, New Token(TK.Word, "LIMIT"))
      l.InsertRange(j + 1, lLimit)
      Dim bUnionAfter As Boolean = j + 1 + lLimit.Count < l.Count AndAlso l(j + 1 + lLimit.Count).IsWord("UNION", "EXCEPT", "INTERSECT")
      Dim bParen As Boolean = i > 0 AndAlso l(i - 1).IsSym("(")
      Dim bUnionBefore As Boolean = (i > 0 AndAlso l(i - 1).IsWord("ALL", "UNION")) OrElse (bParen AndAlso i > 1 AndAlso l(i - 2).IsWord("ALL", "UNION"))
      If bParen AndAlso bUnionBefore Then
        ' UNION ALL (SELECT ... LIMIT n)  ->  UNION ALL SELECT * FROM (SELECT ... LIMIT n)
        l.InsertRange(i - 1, {New Token(TK.Word, "SELECT"), New Token(TK.Symbol, "*"), New Token(TK.Word, "FROM")})
      ElseIf Not bParen AndAlso (bUnionAfter OrElse bUnionBefore) Then
        l.Insert(j + 1 + lLimit.Count, New Token(TK.Symbol, ")"))
        l.InsertRange(i, {New Token(TK.Word, "SELECT"), New Token(TK.Symbol, "*"), New Token(TK.Word, "FROM"), New Token(TK.Symbol, "(")})
      End If
    Next
  End Sub

  ''' <summary>CAST(x AS NVARCHAR(n)) LIKE p  becomes  SQLSRV_NLIKE(CAST(x AS NVARCHAR(n)), p): SQL
  ''' Server matches Unicode text with its trailing blanks, varchar text (LIKE below) without.</summary>
  Private Sub UnicodeLike(ByVal l As List(Of Token))
    For i As Integer = l.Count - 1 To 1 Step -1
      If Not l(i).IsWord("LIKE") OrElse Not l(i - 1).IsSym(")") Then Continue For
      Dim iOpen As Integer = i - 1, nDepth As Integer = 0
      Do
        If l(iOpen).IsSym(")") Then nDepth += 1
        If l(iOpen).IsSym("(") Then nDepth -= 1
        If nDepth = 0 Then Exit Do
        iOpen -= 1
      Loop While iOpen > 0
      If iOpen < 1 OrElse Not l(iOpen - 1).IsWord("CAST") Then Continue For
      Dim k As Integer = iOpen + 1
      While k < i - 1 AndAlso Not (l(k).IsWord("AS") AndAlso l(k + 1).IsWord("NVARCHAR", "NCHAR"))
        If l(k).IsSym("(") Then k = Close(l, k)
        k += 1
      End While
      If k >= i - 1 Then Continue For
      ' the pattern: up to a looser operator at this level
      Dim e As Integer = i + 1
      While e < l.Count
        If l(e).IsSym("(") Then
          e = Close(l, e) + 1
          Continue While
        End If
        If IsBoundary(l(e)) OrElse l(e).IsSym(")") OrElse l(e).IsWord("END", "ESCAPE") Then Exit While
        e += 1
      End While
      Dim lNew As New List(Of Token) From {New Token(TK.Word, "SQLSRV_NLIKE"), New Token(TK.Symbol, "(")}
      lNew.AddRange(l.GetRange(iOpen - 1, i - iOpen + 1))
      lNew.Add(New Token(TK.Symbol, ","))
      lNew.AddRange(l.GetRange(i + 1, e - i - 1))
      lNew.Add(New Token(TK.Symbol, ")"))
      l.RemoveRange(iOpen - 1, e - iOpen + 1)
      l.InsertRange(iOpen - 1, lNew)
    Next
  End Sub

  Private Function Close(ByVal l As List(Of Token), ByVal iOpen As Integer) As Integer
    Dim nDepth As Integer = 0
    For j As Integer = iOpen To l.Count - 1
      If l(j).IsSym("(") Then nDepth += 1
      If l(j).IsSym(")") Then nDepth -= 1
      If nDepth = 0 Then Return j
    Next
    Return l.Count - 1
  End Function

  ''' <summary>Whether a "+" joins strings is known only from the values: every binary "+"
  ''' becomes SQLSRV_PLUS(left, right), which joins two strings and adds numbers, as SQL Server
  ''' does with its types. Reads an expression list up to a closing parenthesis or the end.</summary>
  Private Function Additive(ByVal l As List(Of Token), ByRef pos As Integer) As List(Of Token)
    Dim res As New List(Of Token)
    Dim nStart As Integer = 0   ' where the current additive operand list starts in res
    While pos < l.Count
      Dim t As Token = l(pos)
      If t.IsSym(")") OrElse t.IsWord("END") Then Exit While
      pos += 1
      If t.IsSym("(") OrElse t.IsWord("CASE") Then
        res.Add(t)
        res.AddRange(Additive(l, pos))
        If pos < l.Count Then res.Add(l(pos))
        pos += 1
        Continue While
      End If
      If t.IsSym("+") AndAlso res.Count > nStart AndAlso Not IsOperator(res(res.Count - 1)) Then
        ' the right operand: up to the next + or - or a looser operator at this level
        Dim lRight As New List(Of Token)
        While pos < l.Count
          Dim u As Token = l(pos)
          If u.IsSym(")") OrElse u.IsWord("END") Then Exit While
          If lRight.Count > 0 AndAlso (u.IsSym("+") OrElse u.IsSym("-")) AndAlso Not IsOperator(lRight(lRight.Count - 1)) Then Exit While
          ' a parenthesis or CASE opens a part of the operand (a call, a group) read below
          If IsBoundary(u) AndAlso Not ((u.IsSym("-") OrElse u.IsSym("+")) AndAlso lRight.Count = 0) AndAlso Not u.IsSym("(") AndAlso Not u.IsWord("CASE") Then Exit While
          ' an alias without AS after the operand
          If u.Kind <> TK.Symbol AndAlso lRight.Count > 0 AndAlso Not IsOperator(lRight(lRight.Count - 1)) AndAlso Not lRight(lRight.Count - 1).IsSym(".") Then Exit While
          pos += 1
          If u.IsSym("(") OrElse u.IsWord("CASE") Then
            lRight.Add(u)
            lRight.AddRange(Additive(l, pos))
            If pos < l.Count Then lRight.Add(l(pos))
            pos += 1
          Else
            lRight.Add(u)
          End If
        End While
        Dim lLeft As List(Of Token) = res.GetRange(nStart, res.Count - nStart)
        res.RemoveRange(nStart, res.Count - nStart)
        res.Add(New Token(TK.Word, "SQLSRV_PLUS("))
        res.AddRange(lLeft)
        res.Add(New Token(TK.Symbol, ","))
        res.AddRange(lRight)
        res.Add(New Token(TK.Symbol, ")"))
        Continue While
      End If
      If IsBoundary(t) AndAlso Not t.IsSym("-") Then
        res.Add(t)
        nStart = res.Count
        Continue While
      End If
      res.Add(t)
    End While
    Return res
  End Function

  Private Function IsOperator(ByVal t As Token) As Boolean
    Return IsBoundary(t) OrElse t.IsSym("*") OrElse t.IsSym("/") OrElse t.IsSym("%") OrElse t.IsSym("(") OrElse t.IsWord("CASE", "SELECT", "DISTINCT")
  End Function

  ''' <summary>Tokens that bind looser than "+" (they end an operand).</summary>
  Private Function IsBoundary(ByVal t As Token) As Boolean
    If t.Kind = TK.Symbol Then Return {",", "=", "<", ">", "<>", "<=", ">=", "!=", "!<", "!>", ";", "-", "+", "(", "||"}.Contains(t.Value)
    Return t.IsWord("SELECT", "DISTINCT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "WHEN", "THEN", "ELSE", "CASE", "LIKE", "IN", "IS", "BETWEEN",
                    "ORDER", "GROUP", "BY", "HAVING", "UNION", "ALL", "SET", "VALUES", "JOIN", "INNER", "LEFT", "OUTER", "LIMIT", "ASC", "DESC", "INTO", "EXISTS")
  End Function

  ' ---- functions and collation SQLite lacks ----

  Friend Function IsoDate(ByVal d As Date) As String
    Return d.ToString("yyyy-MM-dd\THH:mm:ss", CultureInfo.InvariantCulture)
  End Function

  ''' <summary>SQL Server's LIKE: % _ [set] [^set], case-insensitive; strTail follows the pattern
  ''' (" *": trailing blanks of the value need no match, as with varchar).</summary>
  Friend Function SqlLike(ByVal oValue As Object, ByVal oPattern As Object, ByVal strTail As String) As Object
    If oValue Is Nothing OrElse oPattern Is Nothing OrElse IsDBNull(oValue) OrElse IsDBNull(oPattern) Then Return DBNull.Value
    Dim p As String = Text(oPattern)
    Dim sb As New StringBuilder("^")
    Dim i As Integer = 0
    While i < p.Length
      Dim e As Integer = If(p(i) = "["c, p.IndexOf("]"c, i + 1), -1)
      If p(i) = "%"c Then
        sb.Append(".*")
      ElseIf p(i) = "_"c Then
        sb.Append(".")
      ElseIf e > i + 1 Then
        Dim strSet As String = p.Substring(i + 1, e - i - 1)
        sb.Append("[").Append(If(strSet.StartsWith("^"), "^", "")).Append(strSet.TrimStart("^"c).Replace("\", "\\").Replace("[", "\[").Replace("^", "\^")).Append("]")
        i = e
      Else
        sb.Append(RegularExpressions.Regex.Escape(p(i)))
      End If
      i += 1
    End While
    Dim opt As RegularExpressions.RegexOptions = RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline Or RegularExpressions.RegexOptions.CultureInvariant
    Return If(RegularExpressions.Regex.IsMatch(Text(oValue), sb.Append(strTail).Append("\z").ToString, opt), 1L, 0L)
  End Function

  Friend Function Text(ByVal o As Object) As String
    If TypeOf o Is Double Then Return DirectCast(o, Double).ToString(CultureInfo.InvariantCulture)
    Return Convert.ToString(o, CultureInfo.InvariantCulture)
  End Function
End Module

<SqliteFunction(Name:="SQLSRV", FuncType:=FunctionType.Collation)>
Public Class SqlSrvCollation
  Inherits SqliteFunction
  Public Overrides Function Compare(param1 As String, param2 As String) As Integer
    Return String.Compare(param1.TrimEnd(" "c), param2.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_PLUS", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvPlus
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    Dim a As Object = args(0), b As Object = args(1)
    If a Is Nothing OrElse b Is Nothing OrElse a Is DBNull.Value OrElse b Is DBNull.Value Then Return DBNull.Value
    Dim d As Double
    If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
    If TypeOf a Is String AndAlso Not Double.TryParse(CStr(a), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CStr(a) & Text(b)
    If TypeOf b Is String AndAlso Not Double.TryParse(CStr(b), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return Text(a) & CStr(b)
    If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
    Return Convert.ToDouble(a, CultureInfo.InvariantCulture) + Convert.ToDouble(b, CultureInfo.InvariantCulture)
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_LEFT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvLeft
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    If args(0) Is DBNull.Value OrElse args(0) Is Nothing Then Return DBNull.Value
    Dim s As String = Text(args(0))
    Return s.Substring(0, Math.Max(0, Math.Min(s.Length, CInt(args(1)))))
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvRight
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    If args(0) Is DBNull.Value OrElse args(0) Is Nothing Then Return DBNull.Value
    Dim s As String = Text(args(0))
    Dim n As Integer = Math.Max(0, Math.Min(s.Length, CInt(args(1))))
    Return s.Substring(s.Length - n)
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_ISNULL", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvIsNull
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    If args(0) Is DBNull.Value OrElse args(0) Is Nothing Then Return args(1)
    Return args(0)
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvLen
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    If args(0) Is DBNull.Value OrElse args(0) Is Nothing Then Return DBNull.Value
    Return CLng(Text(args(0)).TrimEnd(" "c).Length)
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvGetDate
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    Return IsoDate(Date.Now)
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_STR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvStr
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    If args(0) Is DBNull.Value OrElse args(0) Is Nothing Then Return DBNull.Value
    Dim nLen As Integer = If(args.Length > 1, CInt(args(1)), 10)
    Dim nDec As Integer = If(args.Length > 2, CInt(args(2)), 0)
    Dim s As String = Math.Round(Convert.ToDecimal(args(0), CultureInfo.InvariantCulture), nDec, MidpointRounding.AwayFromZero).ToString("F" & nDec, CultureInfo.InvariantCulture)
    If s.Length > nLen Then Return New String("*"c, nLen)
    Return s.PadLeft(nLen)
  End Function
End Class

''' <summary>x LIKE p on varchar, as SQL Server runs it (SqlLike); SQLite passes the pattern first.</summary>
<SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvLike
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    Return SqlLike(args(1), args(0), " *")
  End Function
End Class

''' <summary>x LIKE p on nvarchar: trailing blanks of x count.</summary>
<SqliteFunction(Name:="SQLSRV_NLIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvNLike
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    Return SqlLike(args(0), args(1), "")
  End Function
End Class

<SqliteFunction(Name:="SQLSRV_CHAR", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvChar
  Inherits SqliteFunction
  Public Overrides Function Invoke(args() As Object) As Object
    If args(0) Is DBNull.Value OrElse args(0) Is Nothing Then Return DBNull.Value
    Dim s As String = Text(args(0))
    Dim n As Integer = CInt(args(1))
    ' a whole number too long for its width shows as "*", a text is cut
    If s.Length > n Then Return If(TypeOf args(0) Is Long, "*", s.Substring(0, n))
    Return s.PadRight(n)
  End Function
End Class
