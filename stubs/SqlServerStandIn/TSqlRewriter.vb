' Stands in for Microsoft SQL Server's T-SQL dialect: splits a batch into statements and rewrites
' the T-SQL forms the project's SQL uses into PostgreSQL ([names], dbo., TOP, ISNULL, @@IDENTITY,
' OUTPUT INSERTED, MERGE, #temp tables, table variables, CONVERT, N'...', DELETE/UPDATE with joins).
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions

Public Class TSqlRewriter

    Public Class Statement
        Public Sql As String
        ''' <summary>The rows are only counted (a MERGE without OUTPUT).</summary>
        Public CountOnly As Boolean
    End Class

    Private Class Tok
        Public Text As String
        Public Kind As Char ' w word, i identifier, s string, n number, v variable, p punctuation
        Public ReadOnly Property Up As String
            Get
                Return Text.ToUpperInvariant()
            End Get
        End Property
        Public Sub New(strText As String, chrKind As Char)
            Text = strText : Kind = chrKind
        End Sub
    End Class

    ''' <summary>Column and table names as the T-SQL spelled them, by PostgreSQL's lower-case name.</summary>
    Private Shared ReadOnly dicNames As New ConcurrentDictionary(Of String, String)
    Private Shared ReadOnly hsReserved As New HashSet(Of String)(("all analyse analyze and any array as asc both case cast check collate column constraint create " &
        "current_date current_time current_timestamp current_user default desc distinct do else end except false fetch for foreign from grant group " &
        "having in initially intersect into lateral leading limit localtime localtimestamp not null offset on only or order placing primary " &
        "references returning select session_user some symmetric table then to trailing true union unique user using variadic when where window with").Split(" "c))
    Private Shared ReadOnly hsStarters As New HashSet(Of String)("SELECT INSERT UPDATE DELETE MERGE DECLARE SET CREATE DROP ALTER TRUNCATE EXEC EXECUTE PRINT WITH BEGIN COMMIT ROLLBACK".Split(" "c))
    Private Shared ReadOnly hsHints As New HashSet(Of String)("NOLOCK HOLDLOCK ROWLOCK UPDLOCK READPAST TABLOCK TABLOCKX PAGLOCK READUNCOMMITTED READCOMMITTED SERIALIZABLE XLOCK NOWAIT".Split(" "c))

    Public Shared Function OriginalName(strName As String) As String
        Dim strOriginal As String = Nothing
        Return If(dicNames.TryGetValue(strName.ToLowerInvariant(), strOriginal), strOriginal, strName)
    End Function

    Private Shared Function PgName(strName As String) As String
        strName = strName.TrimEnd() ' SQL Server ignores trailing spaces in a name
        dicNames(strName.ToLowerInvariant()) = strName
        If Regex.IsMatch(strName, "^[A-Za-z_][A-Za-z0-9_]*$") AndAlso Not hsReserved.Contains(strName.ToLowerInvariant()) Then Return strName
        Return """" & strName.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Private Shared Function Tokenize(strSql As String) As List(Of Tok)
        Dim lstTokens As New List(Of Tok)
        Dim intPos As Integer = 0
        While intPos < strSql.Length
            Dim chrC As Char = strSql(intPos)
            Dim chrNext As Char = If(intPos + 1 < strSql.Length, strSql(intPos + 1), ControlChars.NullChar)
            Dim intStart As Integer = intPos
            If Char.IsWhiteSpace(chrC) Then
                intPos += 1
            ElseIf chrC = "-"c AndAlso chrNext = "-"c Then
                intPos = strSql.IndexOf(vbLf, intPos) : If intPos < 0 Then intPos = strSql.Length
            ElseIf chrC = "/"c AndAlso chrNext = "*"c Then
                intPos = strSql.IndexOf("*/", intPos + 2) : intPos = If(intPos < 0, strSql.Length, intPos + 2)
            ElseIf chrC = "'"c OrElse ((chrC = "N"c OrElse chrC = "n"c) AndAlso chrNext = "'"c) Then
                If chrC <> "'"c Then intPos += 1 : intStart += 1
                intPos += 1
                While intPos < strSql.Length AndAlso Not (strSql(intPos) = "'"c AndAlso Not (intPos + 1 < strSql.Length AndAlso strSql(intPos + 1) = "'"c))
                    intPos += If(strSql(intPos) = "'"c, 2, 1)
                End While
                intPos += 1
                lstTokens.Add(New Tok(strSql.Substring(intStart, Math.Min(intPos, strSql.Length) - intStart), "s"c))
            ElseIf chrC = "["c OrElse chrC = """"c Then
                Dim chrClose As Char = If(chrC = "["c, "]"c, """"c)
                intPos = strSql.IndexOf(chrClose, intPos + 1) : If intPos < 0 Then intPos = strSql.Length - 1
                intPos += 1
                lstTokens.Add(New Tok(PgName(strSql.Substring(intStart + 1, intPos - intStart - 2)), "i"c))
            ElseIf Char.IsLetter(chrC) OrElse chrC = "_"c OrElse chrC = "$"c OrElse chrC = "#"c OrElse chrC = "@"c Then
                intPos += 1
                While intPos < strSql.Length AndAlso (Char.IsLetterOrDigit(strSql(intPos)) OrElse "_$#@".IndexOf(strSql(intPos)) >= 0)
                    intPos += 1
                End While
                Dim strWord As String = strSql.Substring(intStart, intPos - intStart)
                If chrC = "#"c Then
                    lstTokens.Add(New Tok(PgName(strWord), "i"c))
                ElseIf chrC = "@"c Then
                    lstTokens.Add(New Tok(strWord, "v"c))
                Else
                    dicNames(strWord.ToLowerInvariant()) = strWord
                    lstTokens.Add(New Tok(strWord, "w"c))
                End If
            ElseIf Char.IsDigit(chrC) OrElse (chrC = "."c AndAlso Char.IsDigit(chrNext)) Then
                While intPos < strSql.Length AndAlso (Char.IsDigit(strSql(intPos)) OrElse strSql(intPos) = "."c)
                    intPos += 1
                End While
                lstTokens.Add(New Tok(strSql.Substring(intStart, intPos - intStart), "n"c))
            Else
                Dim strTwo As String = strSql.Substring(intPos, Math.Min(2, strSql.Length - intPos))
                Dim intLength As Integer = If({"<>", "<=", ">=", "!=", "::", "||"}.Contains(strTwo), 2, 1)
                lstTokens.Add(New Tok(strSql.Substring(intPos, intLength), "p"c))
                intPos += intLength
            End If
        End While
        Return lstTokens
    End Function

    Private Shared Function Join(lstTokens As IEnumerable(Of Tok)) As String
        Dim sbSql As New StringBuilder()
        Dim strPrevious As String = "."
        For Each tkToken As Tok In lstTokens
            If strPrevious <> "." AndAlso tkToken.Text <> "." Then sbSql.Append(" "c)
            sbSql.Append(tkToken.Text)
            strPrevious = tkToken.Text
        Next
        Return sbSql.ToString()
    End Function

    Private Shared Function FindClose(lstTokens As List(Of Tok), intOpen As Integer) As Integer
        Dim intDepth As Integer = 0
        For intIndex As Integer = intOpen To lstTokens.Count - 1
            If lstTokens(intIndex).Text = "(" Then intDepth += 1
            If lstTokens(intIndex).Text = ")" Then intDepth -= 1 : If intDepth = 0 Then Return intIndex
        Next
        Return lstTokens.Count - 1
    End Function

    ''' <summary>Index of the first of the words at paren depth 0 at or after intFrom, or the count.</summary>
    Private Shared Function FindTop(lstTokens As List(Of Tok), intFrom As Integer, ParamArray astrWords As String()) As Integer
        Dim intDepth As Integer = 0
        For intIndex As Integer = intFrom To lstTokens.Count - 1
            If lstTokens(intIndex).Text = "(" Then intDepth += 1
            If lstTokens(intIndex).Text = ")" Then intDepth -= 1
            If intDepth = 0 AndAlso lstTokens(intIndex).Kind = "w"c AndAlso astrWords.Contains(lstTokens(intIndex).Up) Then Return intIndex
        Next
        Return lstTokens.Count
    End Function

    Private Shared Function Part(lstTokens As List(Of Tok), intFrom As Integer, intTo As Integer) As List(Of Tok)
        Return lstTokens.GetRange(intFrom, Math.Max(0, intTo - intFrom))
    End Function

    ''' <summary>Splits the tokens between parentheses on the commas at their own depth.</summary>
    Private Shared Function SplitArgs(lstTokens As List(Of Tok)) As List(Of List(Of Tok))
        Dim lstArgs As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim intDepth As Integer = 0
        For Each tkToken As Tok In lstTokens
            If tkToken.Text = "(" Then intDepth += 1
            If tkToken.Text = ")" Then intDepth -= 1
            If intDepth = 0 AndAlso tkToken.Text = "," Then lstArgs.Add(New List(Of Tok)) Else lstArgs.Last().Add(tkToken)
        Next
        Return lstArgs
    End Function

    ''' <summary>The PostgreSQL type for a T-SQL type name and its arguments.</summary>
    Private Shared Function MapType(strType As String, strArgs As String) As String
        Dim blnMax As Boolean = strArgs.ToUpperInvariant().Contains("MAX") OrElse strArgs = ""
        Select Case strType.ToUpperInvariant()
            ' An nvarchar or varchar with no length becomes text in this stub, whereas SQL Server
            ' gives it a length of one in a declaration and thirty in CAST or CONVERT, and cuts
            ' longer values to fit.
            Case "NVARCHAR", "VARCHAR" : Return If(blnMax, "text", "varchar" & strArgs)
            Case "NCHAR", "CHAR" : Return If(strArgs = "", "char", "char" & strArgs)
            Case "NTEXT", "TEXT", "XML" : Return "text"
            Case "SYSNAME" : Return "varchar(128)"
            Case "DATETIME" : Return "timestamp(3)"
            Case "SMALLDATETIME" : Return "timestamp(0)"
            ' DATETIME2 and TIME drop their precision argument here, so datetime2(0) keeps
            ' fractions of a second that SQL Server would round away, and datetime2's default of
            ' seven fractional digits is cut to PostgreSQL's six.
            Case "DATETIME2" : Return "timestamp"
            ' A timestamptz keeps the instant but not the offset it was written with, unlike SQL
            ' Server's datetimeoffset, which gives that offset back when read.
            Case "DATETIMEOFFSET" : Return "timestamptz"
            Case "BIT" : Return "boolean"
            ' A tinyint becomes smallint with no range check, so negative values and values above
            ' 255 are stored, where SQL Server rejects them.
            Case "TINYINT" : Return "smallint"
            Case "MONEY" : Return "numeric(19,4)"
            Case "SMALLMONEY" : Return "numeric(10,4)"
            ' FLOAT ignores its argument in this stub and is always double precision, whereas in
            ' SQL Server float(n) with n up to 24 is a four-byte real.
            Case "FLOAT" : Return "double precision"
            Case "UNIQUEIDENTIFIER" : Return "uuid"
            Case "VARBINARY", "BINARY", "IMAGE", "TIMESTAMP", "ROWVERSION" : Return "bytea"
            Case "TIME" : Return "time"
            Case Else : Return strType & strArgs
        End Select
    End Function

    ''' <summary>Rewrites the type that starts at intIndex (a word and an optional argument list) in place.</summary>
    Private Shared Sub MapTypeAt(lstTokens As List(Of Tok), intIndex As Integer, Optional blnColumn As Boolean = False)
        If intIndex >= lstTokens.Count OrElse lstTokens(intIndex).Kind <> "w"c Then Return
        ' A rowversion column gets a new 8-byte value when a row is inserted, as SQL Server gives it.
        Dim strDefault As String = If(blnColumn AndAlso {"ROWVERSION", "TIMESTAMP"}.Contains(lstTokens(intIndex).Up), " DEFAULT int8send((extract(epoch FROM clock_timestamp()) * 1000000)::bigint)", "")
        Dim intEnd As Integer = intIndex + 1
        Dim strArgs As String = ""
        If intEnd < lstTokens.Count AndAlso lstTokens(intEnd).Text = "(" Then
            Dim intClose As Integer = FindClose(lstTokens, intEnd)
            strArgs = "(" & Join(Part(lstTokens, intEnd + 1, intClose)).Replace(" ", "") & ")"
            intEnd = intClose + 1
        End If
        Dim strType As String = MapType(lstTokens(intIndex).Text, strArgs)
        lstTokens.RemoveRange(intIndex, intEnd - intIndex)
        lstTokens.Insert(intIndex, New Tok(strType & strDefault, "t"c))
    End Sub

    ''' <summary>IDENTITY [(seed, step)] becomes an identity column that starts at the seed.</summary>
    Private Shared Sub ReplaceIdentity(lstTokens As List(Of Tok), intIndex As Integer)
        Dim strSeed As String = "1", strStep As String = "1"
        lstTokens.RemoveAt(intIndex)
        If intIndex < lstTokens.Count AndAlso lstTokens(intIndex).Text = "(" Then
            Dim intClose As Integer = FindClose(lstTokens, intIndex)
            Dim lstArgs = SplitArgs(Part(lstTokens, intIndex + 1, intClose))
            strSeed = Join(lstArgs(0)).Replace(" ", "") : strStep = Join(lstArgs(1)).Replace(" ", "")
            lstTokens.RemoveRange(intIndex, intClose - intIndex + 1)
        End If
        ' GENERATED BY DEFAULT accepts an explicit value in any INSERT, so no IDENTITY_INSERT ON
        ' is needed here, unlike SQL Server, which rejects explicit values for an identity column
        ' unless IDENTITY_INSERT is ON for that table.
        lstTokens.Insert(intIndex, New Tok("GENERATED BY DEFAULT AS IDENTITY (START WITH " & strSeed & " INCREMENT BY " & strStep & " MINVALUE " & strSeed & ")", "t"c))
    End Sub

    ''' <summary>Rewrites the column definitions of CREATE TABLE or DECLARE ... TABLE, from the opening parenthesis.</summary>
    Private Shared Sub MapColumnDefinitions(lstTokens As List(Of Tok), intOpen As Integer)
        Dim intIndex As Integer = intOpen
        Dim intDepth As Integer = 0
        While intIndex < lstTokens.Count
            Dim tkToken As Tok = lstTokens(intIndex)
            If tkToken.Text = "(" Then intDepth += 1
            If tkToken.Text = ")" Then intDepth -= 1 : If intDepth = 0 Then Exit While
            If intDepth = 1 AndAlso (tkToken.Text = "(" OrElse tkToken.Text = ",") AndAlso intIndex + 2 < lstTokens.Count _
                AndAlso Not {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(lstTokens(intIndex + 1).Up) Then
                MapTypeAt(lstTokens, intIndex + 2, True)
            End If
            If tkToken.Up = "IDENTITY" Then
                ReplaceIdentity(lstTokens, intIndex)
            ElseIf tkToken.Up = "CLUSTERED" OrElse tkToken.Up = "NONCLUSTERED" Then
                lstTokens.RemoveAt(intIndex) : Continue While
            ElseIf tkToken.Up = "WITH" AndAlso intIndex + 1 < lstTokens.Count AndAlso lstTokens(intIndex + 1).Text = "(" Then
                lstTokens.RemoveRange(intIndex, FindClose(lstTokens, intIndex + 1) - intIndex + 1) : Continue While
            End If
            intIndex += 1
        End While
        ' Drops "ON [PRIMARY]" and "TEXTIMAGE_ON [PRIMARY]" after the definitions.
        If intIndex + 1 < lstTokens.Count Then lstTokens.RemoveRange(intIndex + 1, lstTokens.Count - intIndex - 1)
    End Sub

    ''' <summary>Splits a T-SQL batch into statements and rewrites each for PostgreSQL.</summary>
    Public Shared Function Rewrite(strSql As String) As List(Of Statement)
        Dim lstTokens As List(Of Tok) = Tokenize(strSql)
        ' Table variables become temp tables named after the variable.
        Dim hsTableVariables As New HashSet(Of String)
        For intIndex As Integer = 0 To lstTokens.Count - 3
            If lstTokens(intIndex).Up = "DECLARE" AndAlso lstTokens(intIndex + 1).Kind = "v"c AndAlso lstTokens(intIndex + 2).Up = "TABLE" Then hsTableVariables.Add(lstTokens(intIndex + 1).Up)
        Next
        ' The dbo. prefix goes first, so that no rewrite below keeps it inside the text it builds (CONVERT).
        For intIndex As Integer = lstTokens.Count - 2 To 0 Step -1
            If lstTokens(intIndex).Up = "DBO" AndAlso lstTokens(intIndex + 1).Text = "." Then lstTokens.RemoveRange(intIndex, 2)
        Next
        Dim intPos As Integer = 0
        While intPos < lstTokens.Count
            Dim tkToken As Tok = lstTokens(intPos)
            Dim tkNext As Tok = If(intPos + 1 < lstTokens.Count, lstTokens(intPos + 1), New Tok("", "p"c))
            If tkToken.Kind = "v"c AndAlso hsTableVariables.Contains(tkToken.Up) Then
                lstTokens(intPos) = New Tok(PgName(tkToken.Text), "i"c)
            ElseIf tkToken.Up = "COLLATE" AndAlso tkNext.Kind = "w"c Then
                ' A case-insensitive collation becomes the stand-in's "ci"; any other is dropped.
                If tkNext.Up.Contains("_CI_") Then lstTokens(intPos + 1) = New Tok("ci", "w"c) : intPos += 2 : Continue While
                lstTokens.RemoveRange(intPos, 2) : Continue While
            ElseIf tkToken.Up = "INFORMATION_SCHEMA" AndAlso tkNext.Text = "." AndAlso intPos + 2 < lstTokens.Count AndAlso lstTokens(intPos + 2).Up = "COLUMNS" Then
                lstTokens(intPos) = New Tok("sys", "w"c) : lstTokens(intPos + 2) = New Tok("information_schema_columns", "w"c)
            ElseIf tkToken.Up = "AS" AndAlso tkNext.Kind = "s"c Then
                ' A column alias written as a string: AS 'TotalQTY'.
                lstTokens(intPos + 1) = New Tok(PgName(tkNext.Text.Trim("'"c)), "i"c)
            ElseIf tkToken.Up = "@@IDENTITY" Then
                lstTokens(intPos) = New Tok("scope_identity()", "w"c)
            ElseIf tkToken.Kind = "v"c AndAlso tkNext.Up = "IS" Then
                ' PostgreSQL can't type a parameter first met in IS [NOT] NULL; COALESCE types it as text, as an nvarchar parameter is.
                lstTokens(intPos) = New Tok("COALESCE(" & tkToken.Text & ", NULL)", "t"c)
            ElseIf tkToken.Up = "COUNT" AndAlso tkNext.Text = "(" AndAlso Not (intPos > 0 AndAlso lstTokens(intPos - 1).Text = "CAST(") Then
                ' T-SQL's COUNT is an int, PostgreSQL's a bigint.
                Dim intEnd As Integer = FindClose(lstTokens, intPos + 1) + 1
                If intEnd + 1 < lstTokens.Count AndAlso lstTokens(intEnd).Up = "OVER" Then intEnd = FindClose(lstTokens, intEnd + 1) + 1
                lstTokens.Insert(intEnd, New Tok("AS int)", "t"c))
                lstTokens.Insert(intPos, New Tok("CAST(", "t"c))
                intPos += 1
            ElseIf tkToken.Up = "ISNULL" AndAlso tkToken.Kind = "w"c Then
                lstTokens(intPos) = New Tok("COALESCE", "w"c)
                ' A number as the default takes the first argument's type, as in T-SQL (ISNULL(bit, 0)).
                Dim intClose As Integer = FindClose(lstTokens, intPos + 1)
                If lstTokens(intClose - 1).Kind = "n"c AndAlso lstTokens(intClose - 2).Text = "," Then lstTokens(intClose - 1) = New Tok("'" & lstTokens(intClose - 1).Text & "'", "s"c)
            ElseIf tkToken.Up = "WITH" AndAlso tkNext.Text = "(" AndAlso intPos + 2 < lstTokens.Count AndAlso hsHints.Contains(lstTokens(intPos + 2).Up) Then
                lstTokens.RemoveRange(intPos, FindClose(lstTokens, intPos + 1) - intPos + 1) : Continue While
            ElseIf tkToken.Up = "CAST" AndAlso tkNext.Text = "(" Then
                Dim intClose As Integer = FindClose(lstTokens, intPos + 1)
                Dim intAs As Integer = FindTop(Part(lstTokens, intPos + 2, intClose), 0, "AS")
                MapTypeAt(lstTokens, intPos + 2 + intAs + 1)
            ElseIf tkToken.Up = "CONVERT" AndAlso tkNext.Text = "(" Then
                Dim intClose As Integer = FindClose(lstTokens, intPos + 1)
                Dim lstArgs = SplitArgs(Part(lstTokens, intPos + 2, intClose))
                MapTypeAt(lstArgs(0), 0)
                Dim strStyle As String = If(lstArgs.Count > 2, Join(lstArgs(2)), "")
                Dim strExpr As String = Join(lstArgs(1))
                Dim strNew As String = "CAST(" & strExpr & " AS " & Join(lstArgs(0)) & ")"
                ' Only styles 103 and 120 are honoured. Any other style is ignored and gives a
                ' plain CAST, unlike SQL Server, which formats the value by each style it defines.
                If strStyle = "103" Then strNew = "to_char(" & strExpr & ", 'DD/MM/YYYY')"
                If strStyle = "120" Then strNew = "to_char(" & strExpr & ", 'YYYY-MM-DD HH24:MI:SS')"
                lstTokens.RemoveRange(intPos, intClose - intPos + 1)
                lstTokens.Insert(intPos, New Tok(strNew, "t"c))
            End If
            intPos += 1
        End While
        Dim lstResult As New List(Of Statement)
        For Each lstStatement As List(Of Tok) In SplitStatements(lstTokens)
            RewriteStatement(lstStatement, lstResult)
        Next
        Return lstResult
    End Function

    Private Shared Function SplitStatements(lstTokens As List(Of Tok)) As List(Of List(Of Tok))
        Dim lstStatements As New List(Of List(Of Tok))
        Dim lstCurrent As New List(Of Tok)
        Dim intDepth As Integer = 0
        Dim strKind As String = ""
        Dim blnMain As Boolean = False
        For intIndex As Integer = 0 To lstTokens.Count - 1
            Dim tkToken As Tok = lstTokens(intIndex)
            If tkToken.Text = "(" Then intDepth += 1
            If tkToken.Text = ")" Then intDepth -= 1
            If intDepth = 0 AndAlso (tkToken.Text = ";" OrElse (tkToken.Up = "GO" AndAlso tkToken.Kind = "w"c)) Then
                If lstCurrent.Count > 0 Then lstStatements.Add(lstCurrent)
                lstCurrent = New List(Of Tok) : Continue For
            End If
            If intDepth = 0 AndAlso tkToken.Kind = "w"c AndAlso hsStarters.Contains(tkToken.Up) AndAlso lstCurrent.Count > 0 Then
                Dim blnNew As Boolean = Not {"UNION", "ALL", "EXCEPT", "INTERSECT", "THEN", "ON", "(", "ELSE"}.Contains(lstCurrent.Last().Up)
                Select Case tkToken.Up
                    Case "SELECT"
                        If (strKind = "INSERT" OrElse strKind = "WITH") AndAlso Not blnMain Then blnNew = False : blnMain = True
                    Case "SET"
                        If strKind = "MERGE" OrElse (strKind = "UPDATE" AndAlso Not blnMain) Then blnNew = False : blnMain = True
                    Case "INSERT", "UPDATE", "DELETE"
                        If strKind = "MERGE" OrElse (strKind = "WITH" AndAlso Not blnMain) Then blnNew = False : blnMain = True
                    Case "WITH"
                        If intIndex + 1 < lstTokens.Count AndAlso {"(", "TIES"}.Contains(lstTokens(intIndex + 1).Up) Then blnNew = False
                End Select
                If blnNew Then lstStatements.Add(lstCurrent) : lstCurrent = New List(Of Tok)
            End If
            If lstCurrent.Count = 0 Then strKind = tkToken.Up : blnMain = False
            If strKind = "INSERT" AndAlso tkToken.Up = "VALUES" Then blnMain = True
            lstCurrent.Add(tkToken)
        Next
        If lstCurrent.Count > 0 Then lstStatements.Add(lstCurrent)
        Return lstStatements
    End Function

    Private Shared Sub RewriteStatement(t As List(Of Tok), lstResult As List(Of Statement))
        Select Case t(0).Up
            Case "SET"
                ' SQL Server's identity goes on from the highest value that IDENTITY_INSERT let in: OFF moves it there.
                If t.Count = 4 AndAlso t(1).Up = "IDENTITY_INSERT" AndAlso t(3).Up = "OFF" Then
                    Dim strTable As String = t(2).Text.Replace("'", "''")
                    lstResult.Add(New Statement With {.Sql = "DO $$DECLARE c name; BEGIN SELECT attname INTO c FROM pg_attribute WHERE attrelid = '" & strTable & "'::regclass AND attidentity <> ''; " &
                        "IF c IS NOT NULL THEN EXECUTE format('SELECT setval(pg_get_serial_sequence(%L, %L), max(%I)) FROM %s HAVING max(%I) IS NOT NULL', '" & strTable & "', c, c, '" & strTable & "', c); END IF; END$$"})
                    Return
                End If
                ' Any SET whose second token is a word, such as SET NOCOUNT ON or SET
                ' IDENTITY_INSERT ON, yields no statement here, so the option has no effect,
                ' unlike SQL Server, which applies it to the session.
                If t.Count > 1 AndAlso t(1).Kind = "w"c Then Return
            Case "DECLARE"
                If t.Count > 3 AndAlso t(2).Up = "TABLE" Then
                    MapColumnDefinitions(t, 3)
                    lstResult.Add(New Statement With {.Sql = "DROP TABLE IF EXISTS " & t(1).Text})
                    lstResult.Add(New Statement With {.Sql = "CREATE TEMP TABLE " & t(1).Text & " " & Join(Part(t, 3, t.Count))})
                    Return
                End If
            Case "CREATE"
                If t.Count > 3 AndAlso t(1).Up = "TABLE" Then
                    If t(2).Text.StartsWith("""#") Then t.Insert(1, New Tok("TEMP", "w"c))
                    MapColumnDefinitions(t, t.FindIndex(Function(k) k.Text = "("))
                End If
            Case "ALTER"
                Dim intAdd As Integer = FindTop(t, 0, "ADD")
                If intAdd + 2 < t.Count Then MapTypeAt(t, intAdd + 2, True)
                Dim intIdentity As Integer = t.FindIndex(Function(k) k.Up = "IDENTITY")
                If intIdentity > 0 Then ReplaceIdentity(t, intIdentity)
            Case "MERGE"
                lstResult.Add(RewriteMerge(t))
                Return
        End Select
        RewriteTop(t)
        If t(0).Up = "SELECT" Then
            Dim intInto As Integer = FindTop(t, 0, "INTO")
            If intInto < t.Count - 1 AndAlso t(intInto + 1).Text.StartsWith("""#") Then t.Insert(intInto + 1, New Tok("TEMP", "w"c))
        End If
        If t(0).Up = "DELETE" AndAlso t.Count > 2 AndAlso t(1).Up <> "FROM" AndAlso t(2).Up = "FROM" Then t = RewriteJoined(t, 2, "DELETE FROM {0} AS ""__u"" USING")
        If t(0).Up = "DELETE" AndAlso t.Count > 1 AndAlso t(1).Up <> "FROM" Then t.Insert(1, New Tok("FROM", "w"c))
        If t(0).Up = "UPDATE" Then t = RewriteUpdate(t)
        ' OUTPUT [INTO @t] becomes RETURNING, and an INSERT into the table variable around it.
        Dim intOutput As Integer = FindTop(t, 0, "OUTPUT")
        If intOutput < t.Count Then
            Dim intEnd As Integer = FindTop(t, intOutput + 1, "INTO", "VALUES", "SELECT", "FROM", "WHERE", "DEFAULT")
            Dim lstOutput = Part(t, intOutput + 1, intEnd)
            Dim strInto As String = Nothing
            Dim intRemoveEnd As Integer = intEnd
            If intEnd < t.Count AndAlso t(intEnd).Up = "INTO" Then strInto = t(intEnd + 1).Text : intRemoveEnd = intEnd + 2
            For intIndex As Integer = lstOutput.Count - 2 To 0 Step -1
                If (lstOutput(intIndex).Up = "INSERTED" OrElse lstOutput(intIndex).Up = "DELETED") AndAlso lstOutput(intIndex + 1).Text = "." Then lstOutput.RemoveRange(intIndex, 2)
            Next
            Dim strReturning As String = Join(lstOutput)
            t.RemoveRange(intOutput, intRemoveEnd - intOutput)
            Dim strStatement As String = Join(t) & " RETURNING " & strReturning
            If strInto IsNot Nothing Then strStatement = "WITH ""__r"" AS (" & strStatement & ") INSERT INTO " & strInto & " SELECT * FROM ""__r"""
            lstResult.Add(New Statement With {.Sql = strStatement})
            Return
        End If
        lstResult.Add(New Statement With {.Sql = Join(t)})
    End Sub

    ''' <summary>SELECT [DISTINCT] TOP (n) [PERCENT] [WITH TIES] ... becomes SELECT ... LIMIT n (FETCH FIRST n ROWS WITH TIES) at the end of that SELECT.</summary>
    Private Shared Sub RewriteTop(t As List(Of Tok))
        Dim intIndex As Integer = -1
        While intIndex < t.Count - 2
            intIndex += 1
            If t(intIndex).Up <> "SELECT" Then Continue While
            Dim intTop As Integer = intIndex + 1
            If t(intTop).Up = "DISTINCT" Then intTop += 1
            If intTop >= t.Count - 1 OrElse t(intTop).Up <> "TOP" Then Continue While
            Dim intAfter As Integer = intTop + 2
            Dim lstLimit As List(Of Tok) = Part(t, intTop + 1, intTop + 2)
            If t(intTop + 1).Text = "(" Then
                intAfter = FindClose(t, intTop + 1) + 1
                lstLimit = Part(t, intTop + 2, intAfter - 1)
            End If
            ' TOP with PERCENT adds no limit at all, so every row comes back, unlike SQL Server,
            ' which returns only that percentage of the rows.
            Dim blnPercent As Boolean = intAfter < t.Count AndAlso t(intAfter).Up = "PERCENT"
            If blnPercent Then intAfter += 1
            Dim blnTies As Boolean = intAfter + 1 < t.Count AndAlso t(intAfter).Up = "WITH" AndAlso t(intAfter + 1).Up = "TIES"
            If blnTies Then intAfter += 2
            t.RemoveRange(intTop, intAfter - intTop)
            Dim intEnd As Integer = intTop, intDepth As Integer = 0
            While intEnd < t.Count
                If t(intEnd).Text = "(" Then intDepth += 1
                If t(intEnd).Text = ")" Then
                    If intDepth = 0 Then Exit While
                    intDepth -= 1
                End If
                intEnd += 1
            End While
            If blnTies Then
                ' WITH TIES also keeps the rows that tie with the last one on the ORDER BY.
                t.InsertRange(intEnd, {New Tok("FETCH FIRST (", "t"c)}.Concat(lstLimit).Concat({New Tok(") ROWS WITH TIES", "t"c)}))
            ElseIf Not blnPercent Then
                t.InsertRange(intEnd, lstLimit)
                t.Insert(intEnd, New Tok("LIMIT", "w"c))
            End If
        End While
    End Sub

    ''' <summary>Reads "name [AS] alias" from intFrom; returns the index after it.</summary>
    Private Shared Function ReadTable(t As List(Of Tok), intFrom As Integer, ByRef strTable As String, ByRef strAlias As String) As Integer
        Dim intEnd As Integer = intFrom + 1
        If t(intFrom).Text = "(" Then intEnd = FindClose(t, intFrom) + 1
        strTable = Join(Part(t, intFrom, intEnd))
        strAlias = strTable
        If intEnd < t.Count AndAlso t(intEnd).Up = "AS" Then intEnd += 1
        If intEnd < t.Count AndAlso (t(intEnd).Kind = "i"c OrElse (t(intEnd).Kind = "w"c AndAlso Not {"USING", "ON", "INNER", "LEFT", "JOIN", "WHERE", "SET", "WHEN", "OUTPUT"}.Contains(t(intEnd).Up))) Then
            strAlias = t(intEnd).Text : intEnd += 1
        End If
        Return intEnd
    End Function

    ''' <summary>
    ''' UPDATE alias SET ... FROM table alias JOIN ... and DELETE alias FROM table alias JOIN ...
    ''' become UPDATE table AS "__u" SET ... FROM (the same FROM clause) WHERE "__u".ctid = alias.ctid
    ''' (DELETE with USING), so that the joins, the SET expressions and the WHERE keep their aliases.
    ''' </summary>
    Private Shared Function RewriteJoined(t As List(Of Tok), intFrom As Integer, strHead As String) As List(Of Tok)
        Dim strTarget As String = t(1).Up
        Dim intWhere As Integer = FindTop(t, intFrom, "WHERE")
        Dim intPos As Integer = intFrom + 1
        While intPos < intWhere
            Dim strTable As String = Nothing, strAlias As String = Nothing
            Dim intAfter As Integer = ReadTable(t, intPos, strTable, strAlias)
            If strAlias.ToUpperInvariant() = strTarget OrElse strTable.ToUpperInvariant() = strTarget Then
                Dim strSql As String = String.Format(strHead, strTable) & " " & Join(Part(t, intFrom + 1, intWhere)) & " WHERE ""__u"".ctid = " & strAlias & ".ctid"
                If intWhere < t.Count Then strSql &= " AND (" & Join(Part(t, intWhere + 1, t.Count)) & ")"
                Return New List(Of Tok) From {New Tok(strSql, "t"c)}
            End If
            intPos = Math.Min(FindTop(t, intAfter, "JOIN"), FindTop(t, intAfter, ",")) + 1
        End While
        Return t
    End Function

    ''' <summary>Drops the alias from SET targets, and rewrites an UPDATE whose FROM clause holds its target.</summary>
    Private Shared Function RewriteUpdate(t As List(Of Tok)) As List(Of Tok)
        Dim intSet As Integer = FindTop(t, 0, "SET")
        StripSetAliases(t, intSet)
        Dim intFrom As Integer = FindTop(t, intSet, "FROM")
        If intFrom >= t.Count Then Return t
        Return RewriteJoined(t, intFrom, "UPDATE {0} AS ""__u"" " & Join(Part(t, intSet, intFrom)).Replace("{", "{{").Replace("}", "}}") & " FROM")
    End Function

    ''' <summary>SET a.x = ..., a.y = ... becomes SET x = ..., y = ...: PostgreSQL takes no alias on a SET target.</summary>
    Private Shared Sub StripSetAliases(t As List(Of Tok), intSet As Integer)
        For intIndex As Integer = FindTop(t, intSet, "FROM", "WHERE") - 1 To intSet + 2 Step -1
            If t(intIndex).Text = "." AndAlso intIndex + 2 < t.Count AndAlso t(intIndex + 2).Text = "=" AndAlso (t(intIndex - 2).Text = "," OrElse intIndex - 2 = intSet) Then t.RemoveRange(intIndex - 1, 2)
        Next
    End Sub

    ''' <summary>MERGE becomes one statement of data-modifying CTEs (DELETE, UPDATE, INSERT against the same snapshot), with OUTPUT rows built from each.</summary>
    Private Shared Function RewriteMerge(t As List(Of Tok)) As Statement
        Dim intStart As Integer = If(t(1).Up = "INTO", 2, 1)
        Dim strTarget As String = Nothing, strT As String = Nothing, strSource As String = Nothing, strS As String = Nothing
        Dim intUsing As Integer = ReadTable(t, intStart, strTarget, strT)
        ReadTable(t, intUsing + 1, strSource, strS)
        Dim intOn As Integer = FindTop(t, intUsing, "ON")
        Dim intOutput As Integer = FindTop(t, intOn, "OUTPUT")
        Dim intWhen As Integer = FindTop(t, intOn, "WHEN")
        Dim strOn As String = Join(Part(t, intOn + 1, Math.Min(intWhen, intOutput)))
        Dim lstOutput As List(Of Tok) = Nothing
        Dim strInto As String = Nothing
        If intOutput < t.Count Then
            Dim intInto As Integer = FindTop(t, intOutput, "INTO")
            lstOutput = Part(t, intOutput + 1, intInto)
            If intInto < t.Count Then strInto = t(intInto + 1).Text
        End If
        Dim lstCtes As New List(Of String), lstSelects As New List(Of String)
        Dim strNoSource As String = "NOT EXISTS (SELECT 1 FROM " & strSource & " " & strS & " WHERE " & strOn & ")"
        While intWhen < intOutput
            Dim intNextWhen As Integer = Math.Min(FindTop(t, intWhen + 1, "WHEN"), intOutput)
            Dim intThen As Integer = FindTop(t, intWhen, "THEN")
            Dim strHead As String = Join(Part(t, intWhen + 1, intThen)).ToUpperInvariant()
            Dim intAnd As Integer = FindTop(t, intWhen, "AND")
            Dim strCondition As String = If(intAnd < intThen, " AND (" & Join(Part(t, intAnd + 1, intThen)) & ")", "")
            Dim strAction As String = t(intThen + 1).Up
            Dim strName As String = """__m" & lstCtes.Count & """"
            Dim blnNoSource As Boolean = strHead.StartsWith("NOT MATCHED BY SOURCE")
            Dim strSet As String = Nothing
            If strAction = "UPDATE" Then
                Dim lstSet As List(Of Tok) = Part(t, intThen + 1, intNextWhen)
                StripSetAliases(lstSet, 1)
                strSet = Join(Part(lstSet, 1, lstSet.Count))
            End If
            If blnNoSource OrElse Not strHead.StartsWith("NOT MATCHED") Then
                Dim strReturning As String = MergeOutput(lstOutput, strAction, blnNoSource, strT, strS, strSource)
                ' Each WHEN clause filters on its own condition alone, so a target row that fits
                ' two MATCHED clauses is acted on by both CTEs, and a target row matched by
                ' several source rows raises no error. SQL Server applies only the first clause
                ' that fits, and it fails the MERGE when a target row matches more than one source
                ' row.
                Dim strMatch As String = If(blnNoSource, strNoSource, "(" & strOn & ")") & strCondition
                If strAction = "DELETE" Then
                    lstCtes.Add(strName & " AS (DELETE FROM " & strTarget & " " & strT & If(blnNoSource, "", " USING " & strSource & " " & strS) & " WHERE " & strMatch & " RETURNING " & strReturning & ")")
                Else
                    lstCtes.Add(strName & " AS (UPDATE " & strTarget & " " & strT & " " & strSet & If(blnNoSource, "", " FROM " & strSource & " " & strS) & " WHERE " & strMatch & " RETURNING " & strReturning & ")")
                End If
                lstSelects.Add("SELECT * FROM " & strName)
            Else
                ' New rows keep the order of their source rows, so numbering both pairs each with its source.
                Dim strRows As String = """__s" & lstCtes.Count & """"
                Dim intValues As Integer = FindTop(t, intThen, "VALUES")
                Dim strValues As String = Join(Part(t, intValues + 2, FindClose(t, intValues + 1)))
                lstCtes.Add(strRows & " AS (SELECT " & strS & ".*, row_number() OVER () AS ""__n"" FROM " & strSource & " " & strS & " WHERE NOT EXISTS (SELECT 1 FROM " & strTarget & " " & strT & " WHERE " & strOn & ")" & strCondition & ")")
                lstCtes.Add(strName & " AS (INSERT INTO " & strTarget & " AS " & strT & " " & Join(Part(t, intThen + 2, intValues)) & " SELECT " & strValues & " FROM " & strRows & " " & strS & " ORDER BY " & strS & ".""__n"" RETURNING " & strT & ".*)")
                lstSelects.Add("SELECT " & MergeOutput(lstOutput, "INSERT", False, strT, strS, strSource) & " FROM (SELECT *, row_number() OVER () AS ""__n"" FROM " & strName & ") " & strT & " JOIN " & strRows & " " & strS & " ON " & strT & ".""__n"" = " & strS & ".""__n""")
            End If
            intWhen = intNextWhen
        End While
        Dim strSelect As String = String.Join(" UNION ALL ", lstSelects)
        Dim strSql As String = "WITH " & String.Join(", ", lstCtes) & " "
        If strInto IsNot Nothing Then Return New Statement With {.Sql = strSql & "INSERT INTO " & strInto & " " & strSelect}
        Return New Statement With {.Sql = strSql & strSelect, .CountOnly = lstOutput Is Nothing}
    End Function

    ''' <summary>The OUTPUT list of a MERGE for one action: INSERTED and DELETED name the target row, $action the action.</summary>
    Private Shared Function MergeOutput(lstOutput As List(Of Tok), strAction As String, blnNoSource As Boolean, strT As String, strS As String, strSource As String) As String
        If lstOutput Is Nothing Then Return "1"
        Dim sbSelect As New StringBuilder()
        For intIndex As Integer = 0 To lstOutput.Count - 1
            Dim tkToken As Tok = lstOutput(intIndex)
            Dim blnColumn As Boolean = intIndex + 2 < lstOutput.Count AndAlso lstOutput(intIndex + 1).Text = "."
            If tkToken.Up = "$ACTION" Then
                sbSelect.Append("'" & strAction & "'::varchar(10)")
            ElseIf blnColumn AndAlso (tkToken.Up = "INSERTED" OrElse tkToken.Up = "DELETED") Then
                Dim strColumn As String = strT & "." & lstOutput(intIndex + 2).Text
                ' A deleted row has no INSERTED values and a new row no DELETED ones: typed NULLs.
                Dim blnNull As Boolean = If(tkToken.Up = "INSERTED", strAction = "DELETE", strAction = "INSERT")
                sbSelect.Append(If(blnNull, "(CASE WHEN false THEN " & strColumn & " END)", strColumn))
                intIndex += 2
            ElseIf blnColumn AndAlso tkToken.Up = strS.ToUpperInvariant() AndAlso blnNoSource Then
                sbSelect.Append("(SELECT " & strS & "." & lstOutput(intIndex + 2).Text & " FROM " & strSource & " " & strS & " LIMIT 0)")
                intIndex += 2
            Else
                sbSelect.Append(tkToken.Text)
            End If
            sbSelect.Append(" "c)
        Next
        Return sbSelect.ToString()
    End Function

End Class
