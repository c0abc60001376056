' Part of the stand-in for the Access OLE DB provider (Jet/ACE): reads Access (Jet) SQL as SQLite
' SQL, gives SQLite Jet's functions val, Format and first, and types a result as Jet would.
Imports System.Globalization
Imports System.Text

Friend Module JetSql
    Private Class Tok
        ''' <summary>w word, b [name], s 'string', n number, p punctuation, space, ( group (Items).</summary>
        Public Kind As String
        Public Text As String
        Public Items As List(Of Tok)
        ''' <summary>Text written after the token (an alias, a LIMIT).</summary>
        Public Suffix As String = ""

        Public Sub New(kind As String, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub

        Public ReadOnly Property IsName As Boolean
            Get
                Return Kind = "w" OrElse Kind = "b"
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(Kind = "b", Text.Substring(1, Text.Length - 2), Text)
            End Get
        End Property

        Public Function Is_(word As String) As Boolean
            Return Kind = "w" AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function

        Public ReadOnly Property IsQuery As Boolean
            Get
                Dim first As Tok = Items?.FirstOrDefault(Function(t) t.Kind <> " ")
                Return first IsNot Nothing AndAlso first.Is_("select")
            End Get
        End Property
    End Class

    ''' <summary>The tables and aliases a query's FROM makes visible, and the qualified names
    ''' (q.c) its derived tables give out as such because c comes twice there.</summary>
    Private Class Scope
        Public ReadOnly Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Dups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public HasDerived As Boolean
    End Class

    Private ReadOnly NotAlias As New HashSet(Of String)({"on", "left", "right", "inner", "outer", "join", "cross", "full", "natural",
        "where", "group", "order", "having", "union", "limit", "as", "set", "values", "using"}, StringComparer.OrdinalIgnoreCase)
    Private ReadOnly FromEnd As New HashSet(Of String)({"where", "group", "having", "order", "union", "limit"}, StringComparer.OrdinalIgnoreCase)

    ''' <summary>Jet SQL to SQLite: #date# literals (month first) become 'yyyy-MM-dd', &amp; becomes ||,
    ''' "text" becomes 'text', ? becomes @p0, @p1…, top N becomes LIMIT N; a name q.c whose q is no
    ''' table of the query (Jet reads it from a derived table) names the derived table's column.</summary>
    Public Function Translate(sql As String) As String
        Dim flat As List(Of Tok) = Tokenize(sql)
        Dim param As Integer = 0
        For Each t As Tok In flat
            If t.Kind = "d" Then
                t.Kind = "s" : t.Text = "'" & JetDate(t.Text.Trim("#"c)) & "'"
            ElseIf t.Kind = "q" Then
                t.Kind = "s" : t.Text = "'" & t.Text.Substring(1, t.Text.Length - 2).Replace("""""", """").Replace("'", "''") & "'"
            ElseIf t.Kind = "p" AndAlso t.Text = "&" Then
                t.Text = "||"
            ElseIf t.Kind = "p" AndAlso t.Text = "?" Then
                t.Text = "@p" & param : param += 1
            End If
        Next
        Dim pos As Integer = 0
        Dim top As List(Of Tok) = Nest(flat, pos)
        While top.Count > 0 AndAlso (top.Last().Kind = " " OrElse top.Last().Text = ";")
            top.RemoveAt(top.Count - 1)
        End While
        ProcessLevel(top, New List(Of Scope))
        Return Render(top)
    End Function

    Private Function Tokenize(sql As String) As List(Of Tok)
        Dim list As New List(Of Tok)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim j As Integer = i + 1
            Dim kind As String
            If Char.IsWhiteSpace(c) Then
                kind = " "
                While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
            ElseIf c = "'"c OrElse c = """"c Then
                kind = If(c = "'"c, "s", "q")
                While j < sql.Length
                    If sql(j) = c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = c Then j += 2 Else Exit While
                    Else
                        j += 1
                    End If
                End While
                j = Math.Min(j + 1, sql.Length)
            ElseIf c = "["c OrElse c = "#"c Then
                kind = If(c = "["c, "b", "d")
                j = sql.IndexOf(If(c = "["c, "]"c, "#"c), i + 1) + 1
                If j = 0 Then j = sql.Length
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                kind = "w"
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c) : j += 1 : End While
            ElseIf Char.IsDigit(c) Then
                kind = "n"
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
            Else
                kind = "p"
                If j < sql.Length AndAlso "<>=|".Contains(sql(j)) AndAlso "<>!|".Contains(c) Then j += 1
            End If
            list.Add(New Tok(kind, sql.Substring(i, j - i)))
            i = j
        End While
        Return list
    End Function

    ''' <summary>Groups the tokens by parentheses: a group is one Tok of kind "(".</summary>
    Private Function Nest(flat As List(Of Tok), ByRef pos As Integer) As List(Of Tok)
        Dim items As New List(Of Tok)
        While pos < flat.Count
            Dim t As Tok = flat(pos)
            pos += 1
            If t.Kind = "p" AndAlso t.Text = "(" Then
                items.Add(New Tok("(", "") With {.Items = Nest(flat, pos)})
            ElseIf t.Kind = "p" AndAlso t.Text = ")" Then
                Return items
            Else
                items.Add(t)
            End If
        End While
        Return items
    End Function

    Private Function Render(items As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each t As Tok In items
            If t.Kind = "(" Then sb.Append("(").Append(Render(t.Items)).Append(")") Else sb.Append(t.Text)
            sb.Append(t.Suffix)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>A statement or a parenthesised part of one: its queries (split at UNION) are read
    ''' with their own scope; elsewhere its groups are looked into. Returns the qualified names
    ''' its queries give out (see ProcessQuery).</summary>
    Private Function ProcessLevel(items As List(Of Tok), scopes As List(Of Scope)) As HashSet(Of String)
        Dim dups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim first As Tok = items.FirstOrDefault(Function(t) t.Kind <> " ")
        If first IsNot Nothing AndAlso first.Is_("select") Then
            Dim start As Integer = 0
            For i As Integer = 0 To items.Count
                If (i = items.Count OrElse items(i).Is_("union")) AndAlso i > start Then
                    dups.UnionWith(ProcessQuery(items, start, i, scopes))
                    start = i + 1
                End If
            Next
        Else
            For Each t As Tok In items
                If t.Kind = "(" Then ProcessLevel(t.Items, scopes)
            Next
        End If
        Return dups
    End Function

    ''' <summary>One SELECT (items(start) to items(stop - 1)); returns the qualified names its
    ''' result gives out because their column name comes twice in it.</summary>
    Private Function ProcessQuery(items As List(Of Tok), start As Integer, stop_ As Integer, outer As List(Of Scope)) As HashSet(Of String)
        Dim sel As Integer = start
        While sel < stop_ - 1 AndAlso Not items(sel).Is_("select") : sel += 1 : End While
        Dim from As Integer = -1, fromStop As Integer = stop_
        For k As Integer = sel To stop_ - 1
            If from < 0 AndAlso items(k).Is_("from") Then
                from = k
            ElseIf from >= 0 AndAlso items(k).Kind = "w" AndAlso FromEnd.Contains(items(k).Text) Then
                fromStop = k : Exit For
            End If
        Next
        ' top N → LIMIT N at the end of this query
        Dim listStart As Integer = NextWord(items, sel + 1)
        If listStart < stop_ AndAlso (items(listStart).Is_("distinct") OrElse items(listStart).Is_("all")) Then listStart = NextWord(items, listStart + 1)
        If listStart < stop_ AndAlso items(listStart).Is_("top") Then
            Dim n As Integer = NextWord(items, listStart + 1)
            items(stop_ - 1).Suffix &= " LIMIT " & items(n).Text
            For Each t As Tok In {items(listStart), items(n)}
                t.Kind = " " : t.Text = ""
            Next
        End If

        Dim scope As New Scope
        Dim derived As New HashSet(Of Tok)
        If from >= 0 Then ReadSources(items.GetRange(from + 1, fromStop - from - 1), scope, derived, outer)
        Dim scopes As New List(Of Scope) From {scope}
        scopes.AddRange(outer)
        Dim dups As HashSet(Of String) = NameColumns(items, listStart, If(from >= 0, from, stop_))
        For k As Integer = sel To stop_ - 1
            Rewrite(items, k, scopes, derived)
        Next
        Return dups
    End Function

    Private Function NextWord(items As List(Of Tok), k As Integer) As Integer
        While k < items.Count AndAlso items(k).Kind = " " : k += 1 : End While
        Return k
    End Function

    ''' <summary>The tables, aliases and derived tables of a FROM clause (join parentheses included).</summary>
    Private Sub ReadSources(items As List(Of Tok), scope As Scope, derived As HashSet(Of Tok), outer As List(Of Scope))
        Dim expect As Boolean = True
        Dim k As Integer = 0
        While k < items.Count
            Dim t As Tok = items(k)
            If t.Kind = " " Then
                k += 1 : Continue While
            End If
            If expect AndAlso (t.IsName OrElse t.Kind = "(") Then
                If t.Kind = "(" AndAlso t.IsQuery Then
                    scope.Dups.UnionWith(ProcessLevel(t.Items, outer))
                    derived.Add(t)
                    scope.HasDerived = True
                ElseIf t.Kind = "(" Then
                    ReadSources(t.Items, scope, derived, outer)
                Else
                    scope.Names.Add(t.Name)
                End If
                expect = False
                Dim a As Integer = NextWord(items, k + 1)
                If a < items.Count AndAlso items(a).Is_("as") Then a = NextWord(items, a + 1)
                If a < items.Count AndAlso items(a).IsName AndAlso Not NotAlias.Contains(items(a).Text) Then
                    scope.Names.Add(items(a).Name)
                    k = a
                End If
            ElseIf t.Is_("join") OrElse t.Text = "," Then
                expect = True
            ElseIf t.Is_("on") Then
                expect = False
            End If
            k += 1
        End While
    End Sub

    ''' <summary>Names the plain q.c items of a select list as Jet does: c, or q.c when c comes twice
    ''' in the list. Returns the names given as q.c.</summary>
    Private Function NameColumns(items As List(Of Tok), start As Integer, stop_ As Integer) As HashSet(Of String)
        Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
        For k As Integer = start To stop_ - 1
            If items(k).Text = "," AndAlso items(k).Kind = "p" Then parts.Add(New List(Of Tok)) Else If items(k).Kind <> " " Then parts.Last().Add(items(k))
        Next
        Dim names As New List(Of String)
        For Each p As List(Of Tok) In parts
            If p.Count >= 2 AndAlso p(p.Count - 2).Is_("as") AndAlso p.Last().IsName Then
                names.Add(p.Last().Name)
            ElseIf p.Count = 3 AndAlso p(0).IsName AndAlso p(1).Text = "." AndAlso p(2).IsName Then
                names.Add(p(2).Name)
            ElseIf p.Count = 1 AndAlso p(0).IsName Then
                names.Add(p(0).Name)
            Else
                names.Add(Nothing)
            End If
        Next
        Dim dups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To parts.Count - 1
            Dim p As List(Of Tok) = parts(i)
            If p.Count = 3 AndAlso p(0).IsName AndAlso p(1).Text = "." AndAlso p(2).IsName Then
                Dim c As String = p(2).Name
                Dim alias_ As String = c
                If names.Where(Function(n) String.Equals(n, c, StringComparison.OrdinalIgnoreCase)).Count() > 1 Then
                    alias_ = p(0).Name & "." & c
                    dups.Add(alias_)
                End If
                p(2).Suffix = " AS [" & alias_ & "]"
            End If
        Next
        Return dups
    End Function

    ''' <summary>Rewrites q.c at items(k) when q is no table of the query's scopes but the query
    ''' reads a derived table: c, or [q.c] when the derived table gives it out so. Looks into
    ''' parentheses; a subquery in an expression gets its own scope.</summary>
    Private Sub Rewrite(items As List(Of Tok), k As Integer, scopes As List(Of Scope), derived As HashSet(Of Tok))
        Dim t As Tok = items(k)
        If t.Kind = "(" Then
            If derived.Contains(t) Then Return
            If t.IsQuery Then
                ProcessLevel(t.Items, scopes)
            Else
                For i As Integer = 0 To t.Items.Count - 1
                    Rewrite(t.Items, i, scopes, derived)
                Next
            End If
        ElseIf t.IsName AndAlso k + 2 < items.Count AndAlso items(k + 1).Text = "." AndAlso items(k + 2).IsName Then
            If (k > 0 AndAlso items(k - 1).Text = ".") OrElse Not scopes(0).HasDerived Then Return
            If scopes.Any(Function(s) s.Names.Contains(t.Name)) Then Return
            Dim qualified As String = t.Name & "." & items(k + 2).Name
            If scopes(0).Dups.Contains(qualified) Then items(k + 2).Text = "[" & qualified & "]"
            t.Text = "" : items(k + 1).Text = ""
        End If
    End Sub

    ''' <summary>A Jet date literal, month first whatever the separator (yyyy first when it has
    ''' four digits), as 'yyyy-MM-dd' (with the time when there is one).</summary>
    Private Function JetDate(text As String) As String
        Dim n As String() = System.Text.RegularExpressions.Regex.Split(text.Trim(), "[^0-9]+").Where(Function(s) s <> "").ToArray()
        Dim y As Integer, m As Integer, d As Integer
        If n(0).Length = 4 Then
            y = CInt(n(0)) : m = CInt(n(1)) : d = CInt(n(2))
        Else
            m = CInt(n(0)) : d = CInt(n(1)) : y = CInt(n(2))
            If y < 100 Then y += If(y < 30, 2000, 1900)
        End If
        Dim result As String = y.ToString("0000") & "-" & m.ToString("00") & "-" & d.ToString("00")
        If n.Length >= 5 Then
            Dim h As Integer = CInt(n(3))
            If text.ToUpperInvariant().Contains("PM") AndAlso h < 12 Then h += 12
            result &= " " & h.ToString("00") & ":" & CInt(n(4)).ToString("00") & ":" & If(n.Length > 5, CInt(n(5)), 0).ToString("00")
        End If
        Return result
    End Function

    ''' <summary>A parameter value as SQLite keeps it: dates as 'yyyy-MM-dd' text.</summary>
    Public Function SqliteValue(value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is Date Then
            Dim d As Date = CDate(value)
            Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End If
        Return value
    End Function

    Private Function TryDate(text As String, ByRef d As Date) As Boolean
        Return Date.TryParseExact(text, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"},
                                  CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

    ''' <summary>The result of a query as a table typed as Jet types it: DATETIME columns as Date,
    ''' whole numbers as Integer (Long past its range), other numbers as Double, text as String;
    ''' a column of an expression by the values it holds: text, else numbers as Double.</summary>
    Public Function ReadTable(reader As SqliteDataReader) As DataTable
        Dim n As Integer = reader.FieldCount
        Dim rows As New List(Of Object())
        Dim decl(n - 1) As String
        For i As Integer = 0 To n - 1
            decl(i) = If(reader.GetDataTypeName(i), "").ToUpperInvariant()
        Next
        While reader.Read()
            Dim row(n - 1) As Object
            For i As Integer = 0 To n - 1
                If reader.IsDBNull(i) Then
                    row(i) = DBNull.Value
                ElseIf decl(i).Contains("DATE") OrElse decl(i).Contains("TIME") Then
                    Dim d As Date
                    Try
                        row(i) = reader.GetDateTime(i)
                    Catch
                        row(i) = If(TryDate(reader.GetValue(i).ToString(), d), CObj(d), DBNull.Value)
                    End Try
                ElseIf ColumnType(decl(i), {}) Is GetType(Double) Then
                    ' Mono.Data.Sqlite reads a REAL column as Single
                    Try
                        row(i) = reader.GetDouble(i)
                    Catch
                        row(i) = reader.GetValue(i)
                    End Try
                Else
                    row(i) = reader.GetValue(i)
                End If
            Next
            rows.Add(row)
        End While
        Dim table As New DataTable
        For i As Integer = 0 To n - 1
            Dim name As String = reader.GetName(i), unique As String = name, suffix As Integer = 0
            While table.Columns.Contains(unique)
                suffix += 1 : unique = name & suffix
            End While
            Dim col As Integer = i
            Dim values As List(Of Object) = rows.Select(Function(r) r(col)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
            table.Columns.Add(unique, ColumnType(decl(i), values))
        Next
        For Each row As Object() In rows
            For i As Integer = 0 To n - 1
                Dim type As Type = table.Columns(i).DataType
                If TypeOf row(i) Is DBNull OrElse row(i).GetType() Is type Then Continue For
                If type Is GetType(String) Then
                    row(i) = Convert.ToString(row(i), CultureInfo.InvariantCulture)
                Else
                    Try
                        row(i) = Convert.ChangeType(row(i), type, CultureInfo.InvariantCulture)
                    Catch
                        row(i) = DBNull.Value
                    End Try
                End If
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

    Private Function ColumnType(decl As String, values As IEnumerable(Of Object)) As Type
        Dim whole As Func(Of Type) = Function() If(values.All(Function(v) TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), GetType(Integer), GetType(Long))
        If decl.Contains("DATE") OrElse decl.Contains("TIME") Then Return GetType(Date)
        If {"CHAR", "TEXT", "MEMO", "CLOB"}.Any(Function(w) decl.Contains(w)) Then Return GetType(String)
        If {"BIT", "BOOL", "YESNO"}.Any(Function(w) decl.Contains(w)) Then Return GetType(Boolean)
        If decl.Contains("INT") OrElse decl.Contains("COUNTER") OrElse decl.Contains("BYTE") Then Return whole()
        If {"REAL", "DOUB", "FLOA", "NUM", "DEC", "CURR", "MONEY", "SINGLE"}.Any(Function(w) decl.Contains(w)) Then Return GetType(Double)
        If decl <> "" Then Return GetType(Object)
        If Not values.Any() OrElse values.Any(Function(v) TypeOf v Is String) Then Return GetType(String)
        If values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return GetType(Double)
        Return GetType(Object)
    End Function

    Private registered As Boolean

    Public Sub RegisterFunctions()
        If registered Then Return
        registered = True
        SqliteFunction.RegisterFunction(GetType(JetVal))
        SqliteFunction.RegisterFunction(GetType(JetFormat))
        SqliteFunction.RegisterFunction(GetType(JetFirst))
    End Sub

    ''' <summary>Jet's Val: the number a text begins with, else 0.</summary>
    <SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetVal
        Inherits SqliteFunction

        Public Overrides Function Invoke(args As Object()) As Object
            If TypeOf args(0) Is Long OrElse TypeOf args(0) Is Double Then Return args(0)
            If TypeOf args(0) Is DBNull Then Return 0.0
            Return Conversion.Val(args(0).ToString())
        End Function
    End Class

    ''' <summary>Jet's Format(value, format) for dates (a DATETIME text or a date in the machine's
    ''' way of writing it) and numbers; m is the month and n the minute, as in Jet.</summary>
    <SqliteFunction(Name:="format", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetFormat
        Inherits SqliteFunction

        Public Overrides Function Invoke(args As Object()) As Object
            Dim value As Object = args(0)
            Dim fmt As String = If(TypeOf args(1) Is DBNull, "", args(1).ToString())
            If TypeOf value Is DBNull Then Return value
            If TypeOf value Is String Then
                Dim d As Date, x As Double
                If TryDate(value.ToString(), d) OrElse Date.TryParse(value.ToString(), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                    Return If(fmt = "", d.ToString(), d.ToString(DateFormat(fmt), CultureInfo.CurrentCulture))
                End If
                If Not Double.TryParse(value.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, x) Then Return value
                value = x
            End If
            Return Strings.Format(Convert.ToDouble(value), fmt)
        End Function

        Private Shared Function DateFormat(jet As String) As String
            Dim sb As New StringBuilder
            Dim afterHour As Boolean = False
            For Each c As Char In jet
                Select Case Char.ToLowerInvariant(c)
                    Case "m"c : sb.Append(If(afterHour, "m"c, "M"c))
                    Case "n"c : sb.Append("m"c)
                    Case "h"c : sb.Append("H"c) : afterHour = True
                    Case "d"c, "y"c : sb.Append(Char.ToLowerInvariant(c)) : afterHour = False
                    Case Else : sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>Jet's aggregate First: the group's value from its first row.</summary>
    <SqliteFunction(Name:="first", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Friend Class JetFirst
        Inherits SqliteFunction

        Public Overrides Sub [Step](args As Object(), stepNumber As Integer, ByRef contextData As Object)
            If contextData Is Nothing Then contextData = New Object() {args(0)}
        End Sub

        Public Overrides Function Final(contextData As Object) As Object
            Return If(contextData Is Nothing, DBNull.Value, DirectCast(contextData, Object())(0))
        End Function
    End Class
End Module
