' Stand-in for the Windows OLE DB providers (see OleDbConnection.vb): Jet's SQL dialect turned into
' what SQLite runs, and values stored and read back as Jet holds them (dates, Yes/No, text).
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Friend Module JetSql
        Private Const StoredDate As String = "yyyy-MM-dd HH:mm:ss"
        ''' <summary>
        ''' Only these numeric forms are read as dates. A Jet literal with a month name, such as
        ''' #1-Jan-2020#, matches none of them and reaches SQLite unchanged, where Jet would read it
        ''' as a date.
        ''' </summary>
        Private ReadOnly DateForms() As String = {"yyyy-M-d", "yyyy-M-d H:m", "yyyy-M-d H:m:s", "yyyy-M-d h:m:s tt", "yyyy-M-d h:m tt",
            "M/d/yyyy", "M/d/yyyy H:m", "M/d/yyyy H:m:s", "M/d/yyyy h:m:s tt", "M/d/yyyy h:m tt", "yyyy/M/d", "yyyy/M/d H:m:s"}
        Private ReadOnly StoredDatePattern As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
        Private ReadOnly TokenPattern As New Regex("'(?:[^']|'')*'|#[^#']*#|\[[^\]]*\]|[A-Za-z_@][A-Za-z0-9_@$]*|\d+(?:\.\d+)?|\s+|<>|<=|>=|\|\||!=|.", RegexOptions.Singleline)
        Private ReadOnly ConvertPattern As New Regex("Convert\s*\(\s*varchar\s*\(\s*(\d+)\s*\)\s*,\s*([^,()]+?)\s*,\s*120\s*\)", RegexOptions.IgnoreCase)

        ''' <summary>Reads a date in one of the forms Jet accepts in #...# or quoted text; Nothing when it is none.</summary>
        Private Function ParseDate(ByVal Text As String) As Date?
            Dim Result As Date
            If Date.TryParseExact(Regex.Replace(Text.Trim(), "\s+", " "), DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, Result) Then Return Result
            Return Nothing
        End Function

        ''' <summary>The value as the database holds it: dates as one text form, Yes/No as -1/0.</summary>
        Friend Function ToStored(ByVal Value As Object) As Object
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return DBNull.Value
            ' Jet keeps a date as a number, but here it is text in one fixed form. That text sorts
            ' and compares in date order only because the year comes first and every part is
            ' zero-padded.
            If TypeOf Value Is Date Then Return CDate(Value).ToString(StoredDate, CultureInfo.InvariantCulture)
            If TypeOf Value Is Boolean Then Return If(CBool(Value), -1, 0)
            If TypeOf Value Is String Then
                Dim DateValue As Date? = ParseDate(CStr(Value))
                ' Any string parameter that reads as a date is rewritten to the stored date form,
                ' even for a text column, so "2020-1-5" is stored as "2020-01-05 00:00:00", where
                ' Jet would keep the text as it was given.
                If DateValue.HasValue Then Return DateValue.Value.ToString(StoredDate, CultureInfo.InvariantCulture)
            End If
            Return Value
        End Function

        Private Function Quote(ByVal Text As String) As String
            Return "'" & Text.Replace("'", "''") & "'"
        End Function

        Private Function IsWordOrNumber(ByVal Token As String) As Boolean
            Return Token <> "" AndAlso (Char.IsLetterOrDigit(Token(0)) OrElse Token(0) = "_"c OrElse Token(0) = "@"c OrElse Token(0) = "'"c)
        End Function

        ''' <summary>Turns the Jet text that the library sends into SQLite's.</summary>
        Friend Function Translate(ByVal Sql As String, ByVal Provider As String) As String
            ' SQL Server's Convert(varchar(n), date, 120) on sqloledb (Jet has none): the first n characters,
            ' compared without trailing spaces, and held as a date when they are one, as a date parameter is.
            If String.Equals(Provider, "sqloledb", StringComparison.OrdinalIgnoreCase) Then Sql = ConvertPattern.Replace(Sql & "", "coalesce(datetime(rtrim(substr($2,1,$1))),rtrim(substr($2,1,$1)))")
            If Regex.IsMatch(Sql, "^\s*create\s+table", RegexOptions.IgnoreCase) Then Return TranslateCreateTable(Sql)
            Dim Tokens As New List(Of String)
            For Each objMatch As Match In TokenPattern.Matches(Sql)
                Tokens.Add(objMatch.Value)
            Next
            Dim ParameterCount As Integer = 0
            For i As Integer = 0 To Tokens.Count - 1
                Dim Token As String = Tokens(i)
                If Token.StartsWith("#") AndAlso Token.Length > 1 Then
                    Dim DateValue As Date? = ParseDate(Token.Trim("#"c))
                    If DateValue.HasValue Then Tokens(i) = Quote(DateValue.Value.ToString(StoredDate, CultureInfo.InvariantCulture))
                ElseIf Token.StartsWith("'") Then
                    Dim Text As String = Token.Substring(1, Token.Length - 2).Replace("''", "'")
                    Dim DateValue As Date? = ParseDate(Text)
                    If DateValue.HasValue Then
                        Tokens(i) = Quote(DateValue.Value.ToString(StoredDate, CultureInfo.InvariantCulture))
                    ElseIf String.Equals(Text, "True", StringComparison.OrdinalIgnoreCase) Then
                        Tokens(i) = "-1"
                    ElseIf String.Equals(Text, "False", StringComparison.OrdinalIgnoreCase) Then
                        Tokens(i) = "0"
                    End If
                ElseIf Token = "?" Then
                    Tokens(i) = "@p" & ParameterCount
                    ParameterCount += 1
                ElseIf String.Equals(Token, "True", StringComparison.OrdinalIgnoreCase) Then
                    Tokens(i) = "-1"
                ElseIf String.Equals(Token, "False", StringComparison.OrdinalIgnoreCase) Then
                    Tokens(i) = "0"
                End If
            Next
            For i As Integer = 0 To Tokens.Count - 1
                ' Only a + next to a quoted literal becomes ||. Jet's + also joins two text
                ' columns, but here that stays SQLite's numeric addition.
                If Tokens(i) = "+" AndAlso (Neighbour(Tokens, i, -1).StartsWith("'") OrElse Neighbour(Tokens, i, 1).StartsWith("'")) Then Tokens(i) = "||"
                If String.Equals(Tokens(i), "IsNull", StringComparison.OrdinalIgnoreCase) AndAlso Neighbour(Tokens, i, 1) = "(" Then RewriteIsNull(Tokens, i)
            Next
            MoveTopToLimit(Tokens)
            NameDerivedColumns(Tokens)
            Dim Result As New StringBuilder
            For Each Token As String In Tokens
                If Result.Length > 0 AndAlso IsWordOrNumber(Token) AndAlso IsWordOrNumber(Result(Result.Length - 1).ToString()) Then Result.Append(" "c)
                Result.Append(Token)
            Next
            Return Result.ToString()
        End Function

        Private Function NeighbourIndex(ByVal Tokens As List(Of String), ByVal i As Integer, ByVal Direction As Integer) As Integer
            i += Direction
            While i >= 0 AndAlso i < Tokens.Count AndAlso Tokens(i).Trim() = ""
                i += Direction
            End While
            Return i
        End Function

        Private Function Neighbour(ByVal Tokens As List(Of String), ByVal i As Integer, ByVal Direction As Integer) As String
            i = NeighbourIndex(Tokens, i, Direction)
            If i < 0 OrElse i >= Tokens.Count Then Return ""
            Return Tokens(i)
        End Function

        ''' <summary>The index of the parenthesis that closes the one at Open.</summary>
        Private Function Closing(ByVal Tokens As List(Of String), ByVal Open As Integer) As Integer
            Dim Depth As Integer = 0
            For i As Integer = Open To Tokens.Count - 1
                If Tokens(i) = "(" Then Depth += 1
                If Tokens(i) = ")" Then Depth -= 1
                If Depth = 0 Then Return i
            Next
            Return Tokens.Count
        End Function

        ''' <summary>
        ''' In a select from one derived table "( ... ) a", a name Q.C whose Q is not the alias a names the column
        ''' that Jet calls "Q.C" (a column two of the inner tables share), so it becomes [Q.C].
        ''' </summary>
        Private Sub NameDerivedColumns(ByVal Tokens As List(Of String))
            For i As Integer = 0 To Tokens.Count - 1
                If Not String.Equals(Tokens(i), "from", StringComparison.OrdinalIgnoreCase) OrElse Neighbour(Tokens, i, 1) <> "(" Then Continue For
                Dim AliasIndex As Integer = NeighbourIndex(Tokens, Closing(Tokens, NeighbourIndex(Tokens, i, 1)), 1)
                If AliasIndex < Tokens.Count AndAlso String.Equals(Tokens(AliasIndex), "as", StringComparison.OrdinalIgnoreCase) Then AliasIndex = NeighbourIndex(Tokens, AliasIndex, 1)
                If AliasIndex >= Tokens.Count OrElse Not Regex.IsMatch(Tokens(AliasIndex), "^[A-Za-z_]\w*$") OrElse Regex.IsMatch(Tokens(AliasIndex), "^(where|order|group|union)$", RegexOptions.IgnoreCase) Then Continue For
                If Regex.IsMatch(Neighbour(Tokens, AliasIndex, 1), "^(,|join|inner|left|right)$", RegexOptions.IgnoreCase) Then Continue For
                Dim Depth As Integer = 0
                Dim j As Integer = AliasIndex + 1
                While j < Tokens.Count AndAlso Depth >= 0
                    If Tokens(j) = "(" AndAlso String.Equals(Neighbour(Tokens, j, 1), "select", StringComparison.OrdinalIgnoreCase) Then
                        j = Closing(Tokens, j) + 1
                        Continue While
                    End If
                    If Tokens(j) = "(" Then Depth += 1
                    If Tokens(j) = ")" Then Depth -= 1
                    If j + 2 < Tokens.Count AndAlso Tokens(j + 1) = "." AndAlso Regex.IsMatch(Tokens(j) & Tokens(j + 2), "^[A-Za-z_]\w*$") AndAlso Not String.Equals(Tokens(j), Tokens(AliasIndex), StringComparison.OrdinalIgnoreCase) Then
                        Tokens(j) = "[" & Tokens(j) & "." & Tokens(j + 2) & "]"
                        Tokens(j + 1) = ""
                        Tokens(j + 2) = ""
                    End If
                    j += 1
                End While
            Next
        End Sub

        ''' <summary>Jet's IsNull(x) tests for Null; SQL Server's IsNull(x, y) replaces it.</summary>
        Private Sub RewriteIsNull(ByVal Tokens As List(Of String), ByVal i As Integer)
            Dim Open As Integer = NeighbourIndex(Tokens, i, 1)
            Dim Close As Integer = Closing(Tokens, Open)
            Dim Depth As Integer = 0
            For j As Integer = Open + 1 To Close - 1
                If Tokens(j) = "(" Then Depth += 1
                If Tokens(j) = ")" Then Depth -= 1
                If Depth = 0 AndAlso Tokens(j) = "," Then
                    Tokens(i) = "ifnull"
                    Exit Sub
                End If
            Next
            Tokens(i) = ""
            Tokens(Close) = ") IS NULL)"
            Tokens(Open) = "(("
        End Sub

        ''' <summary>SELECT [DISTINCT] TOP n ... becomes ... LIMIT n at the end of that select.</summary>
        Private Sub MoveTopToLimit(ByVal Tokens As List(Of String))
            For i As Integer = Tokens.Count - 1 To 0 Step -1
                If Not String.Equals(Tokens(i), "top", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim Before As String = Neighbour(Tokens, i, -1)
                Dim NumberIndex As Integer = NeighbourIndex(Tokens, i, 1)
                If NumberIndex >= Tokens.Count OrElse Not Regex.IsMatch(Tokens(NumberIndex), "^\d+$") Then Continue For
                If Not (String.Equals(Before, "select", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Before, "distinct", StringComparison.OrdinalIgnoreCase)) Then Continue For
                ' LIMIT n returns exactly n rows, while Jet's TOP n with an ORDER BY also returns
                ' every row tied with the last one.
                Dim Limit As String = " LIMIT " & Tokens(NumberIndex)
                Tokens(i) = ""
                Tokens(NumberIndex) = ""
                Dim Depth As Integer = 0
                Dim j As Integer = NumberIndex
                While j < Tokens.Count
                    If Tokens(j) = "(" Then Depth += 1
                    If Tokens(j) = ")" Then
                        If Depth = 0 Then Exit While
                        Depth -= 1
                    End If
                    If Tokens(j) = ";" AndAlso Depth = 0 Then Exit While
                    j += 1
                End While
                Tokens.Insert(j, Limit & " ")
            Next
        End Sub

        ''' <summary>
        ''' Jet's (and SQL Server's) CREATE TABLE with SQLite's types; an AUTOINCREMENT or IDENTITY
        ''' column beside another primary key is numbered by a trigger (so it drops NOT NULL).
        ''' </summary>
        Private Function TranslateCreateTable(ByVal Sql As String) As String
            Dim TableName As String = Regex.Match(Sql, "create\s+table\s+([\w\[\]\.]+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim AutoColumn As Match = Regex.Match(Sql, "[(,]\s*([\w\[\]]+)\s+(?:(?:int|integer|number|long)\s+)?(?:AUTOINCREMENT|COUNTER|IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\))", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\b(?:(?:int|integer|number|long)\s+)?(?:AUTOINCREMENT|COUNTER|IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\))(?:\s+NOT\s+NULL)?", "INTEGER", RegexOptions.IgnoreCase)
            ' SQLite's NOCASE folds only ASCII letters, so é and É still differ here, where Jet
            ' compares them as equal.
            Sql = Regex.Replace(Sql, "\b(?:n?varchar|text|memo|char)\b(\s*\(\s*\w+\s*\))?", "TEXT COLLATE NOCASE", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\b(?:number|long|byte|smallint)\b", "INT", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\b(?:yesno|bit)\b", "YESNO", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\b(?:NONCLUSTERED|CLUSTERED)\b|\bWITH\s*\([^)]*\)|\bON\s+\[PRIMARY\]", "", RegexOptions.IgnoreCase)
            If AutoColumn.Success AndAlso Not Regex.IsMatch(Sql, "INTEGER\s+PRIMARY\s+KEY", RegexOptions.IgnoreCase) Then
                Dim Column As String = AutoColumn.Groups(1).Value
                ' MAX+1 hands out the highest number again after that row is deleted, which Jet's
                ' AutoNumber does not do.
                Sql &= ";CREATE TRIGGER " & TableName & "_Number AFTER INSERT ON " & TableName & " WHEN NEW." & Column & " IS NULL BEGIN UPDATE " & TableName &
                    " SET " & Column & "=(SELECT IFNULL(MAX(" & Column & "),0)+1 FROM " & TableName & ") WHERE rowid=NEW.rowid; END"
            End If
            Return Sql
        End Function

        Private Function ColumnType(ByVal DeclaredType As String) As Type
            Select Case Regex.Replace(DeclaredType & "", "\W.*$", "").ToUpperInvariant()
                Case "DATETIME", "DATE" : Return GetType(Date)
                Case "YESNO", "BOOLEAN", "BIT" : Return GetType(Boolean)
                Case "INT" : Return GetType(Integer)
                Case "INTEGER" : Return GetType(Long)
                Case "DOUBLE", "REAL", "FLOAT" : Return GetType(Double)
                Case "TEXT" : Return GetType(String)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads a whole result. Columns take the declared type; a computed column whose values are all
        ''' stored dates reads back as dates, as Jet keeps a date through max() or a view.
        ''' </summary>
        Friend Function Load(ByVal objReader As SqliteDataReader, ByVal Names As List(Of String)) As DataTable
            Dim objTable As New DataTable
            Dim Types As New List(Of Type)
            For i As Integer = 0 To objReader.FieldCount - 1
                ' SQLite names a column repeated under a nested join "X:1"; Jet names it X.
                Names.Add(Regex.Replace(objReader.GetName(i), ":\d+$", ""))
                Types.Add(ColumnType(objReader.GetDataTypeName(i)))
            Next
            Dim Rows As New List(Of Object())
            While objReader.Read()
                Dim Values(Names.Count - 1) As Object
                For i As Integer = 0 To Names.Count - 1
                    Values(i) = ReadValue(objReader, i, Types(i))
                Next
                Rows.Add(Values)
            End While
            For i As Integer = 0 To Names.Count - 1
                Dim objType As Type = Types(i)
                If objType Is Nothing Then objType = CommonType(Rows, i)
                Dim Name As String = Names(i)
                Dim Suffix As Integer = 0
                While objTable.Columns.Contains(Name)
                    Suffix += 1
                    Name = Names(i) & Suffix
                End While
                objTable.Columns.Add(Name, objType)
            Next
            For Each Values As Object() In Rows
                objTable.Rows.Add(Values)
            Next
            objTable.AcceptChanges()
            Return objTable
        End Function

        Private Function ReadValue(ByVal objReader As SqliteDataReader, ByVal i As Integer, ByVal objType As Type) As Object
            If objReader.IsDBNull(i) Then Return DBNull.Value
            Dim Value As Object = objReader.GetValue(i)
            If objType Is GetType(Date) AndAlso TypeOf Value Is String Then
                Dim DateValue As Date? = ParseDate(CStr(Value))
                If DateValue.HasValue Then Return DateValue.Value
                Return DBNull.Value
            End If
            If objType Is GetType(Boolean) Then Return CDbl(Value) <> 0
            If objType Is Nothing AndAlso TypeOf Value Is String AndAlso StoredDatePattern.IsMatch(CStr(Value)) Then Return Date.ParseExact(CStr(Value), StoredDate, CultureInfo.InvariantCulture)
            If objType IsNot Nothing AndAlso Value.GetType() IsNot objType Then
                Try
                    Return Convert.ChangeType(Value, objType, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    Return Value
                End Try
            End If
            Return Value
        End Function

        Private Function CommonType(ByVal Rows As List(Of Object()), ByVal i As Integer) As Type
            Dim Result As Type = Nothing
            For Each Values As Object() In Rows
                If TypeOf Values(i) Is DBNull Then Continue For
                If Result Is Nothing Then
                    Result = Values(i).GetType()
                ElseIf Result IsNot Values(i).GetType() Then
                    Return GetType(Object)
                End If
            Next
            Return If(Result, GetType(String))
        End Function

        Friend Function ToOleDbException(ByVal ex As SqliteException) As OleDbException
            If ex.Message.IndexOf("UNIQUE constraint", StringComparison.OrdinalIgnoreCase) >= 0 OrElse ex.Message.IndexOf("PRIMARY KEY", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return New OleDbException("The changes you requested to the table were not successful because they would create duplicate values in the index, primary key, or relationship.", ex)
            End If
            ' Only a key violation gets Jet's wording; any other failure carries SQLite's own
            ' message, not the one Jet would give.
            Return New OleDbException(ex.Message, ex)
        End Function
    End Module
End Namespace
