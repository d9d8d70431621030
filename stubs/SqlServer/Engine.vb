' Stand-in for the ERP's SQL Server: the database IXRERA in SQLite. The T-SQL forms SQLite lacks are
' rewritten (Translate), and the ERP's procedures that the terminals call are written here on its
' tables (Procedures).
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Engine
    Public Enum ColumnType
        NVarChar
        Int
        BigInt
        Bit
        [Decimal]
        DateTime
        Guid
    End Enum

    Public Class Column
        Public Name As String
        Public Type As ColumnType
        Public Scale As Byte = 3
        Public Writable As Boolean
    End Class

    Public Class Result
        Public Columns As List(Of Column)
        Public Rows As New List(Of Object())
        Public RecordsAffected As Integer
    End Class

    Public Class StatementException
        Inherits Exception
        Public ReadOnly Number As Integer

        Public Sub New(ByVal Number As Integer, ByVal Message As String)
            MyBase.New(Message)
            Me.Number = Number
        End Sub
    End Class

    ''' <summary>The ERP's procedures: name, then statements on @p1, @p2 ... (the call's arguments).</summary>
    Private Shared ReadOnly Procedures As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"SPPISTOLPRD", {"SELECT E.TYPE ET_TYPE, E.PIECE, L.ARTICLE, L.QTE_UN_STOCK, " &
            "(SELECT S.LOC FROM SPLocStock S WHERE S.ARTICLE=L.ARTICLE AND S.QTE_UN_STOCK>0 GROUP BY S.LOC ORDER BY SUM(S.QTE_UN_STOCK) DESC, S.LOC LIMIT 1) LOC, " &
            "(SELECT SUM(S.QTE_UN_STOCK) FROM SPLocStock S WHERE S.ARTICLE=L.ARTICLE AND S.QTE_UN_STOCK>0 GROUP BY S.LOC ORDER BY SUM(S.QTE_UN_STOCK) DESC, S.LOC LIMIT 1) QTELOC, " &
            "A.DESIGNATION LIBELLE FROM ET_GLOBAL E INNER JOIN ET_BESOIN L ON L.ET_GLOBAL=E.ET_GLOBAL LEFT JOIN ARTICLE A ON A.ARTICLE=L.ARTICLE WHERE L.QTE_UN_STOCK>0"}},
        {"SPPREPAREDI", {"UPDATE ET_BESOIN SET QTE_UN_STOCK=QTE_UN_STOCK-1 WHERE ET_GLOBAL IN (SELECT ET_GLOBAL FROM ET_GLOBAL WHERE PIECE=@p2) AND ARTICLE IN (SELECT ARTICLE FROM SPCOLISLIVR WHERE CB=@p1 AND IFNULL(PREPAR,0)=0)",
            "UPDATE SPCOLISLIVR SET PREPAR=1 WHERE CB=@p1"}},
        {"SPCBPALETTESPrintETIQUMAG", {"INSERT INTO SPETIQUMAG(PALETTE,LOT,DTDEMANDE) VALUES(@p1,@p2,datetime('now','localtime'))"}}}

    Private ReadOnly _Con As SqliteConnection

    Public Sub New(ByVal File As String, ByVal Script As String)
        Dim Exists As Boolean = IO.File.Exists(File)
        _Con = New SqliteConnection("Data Source=" & File)
        _Con.Open()
        If Not Exists Then
            Using Cmd As New SqliteCommand(IO.File.ReadAllText(Script), _Con)
                Cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>Runs one statement, or one EXEC of a procedure, with its parameters.</summary>
    Public Function Execute(ByVal Sql As String, ByVal Parameters As Dictionary(Of String, Object)) As Result
        SyncLock _Con
            Dim Exec As Match = Regex.Match(Sql, "^\s*EXEC(?:UTE)?\s+\[?(\w+)\]?\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not Exec.Success Then Return Run(Translate(Sql), Parameters)
            Dim Body As String() = Nothing
            ' Only the procedures listed above exist here. Any other name fails with 2812, the
            ' number SQL Server also gives for a missing procedure.
            If Not Procedures.TryGetValue(Exec.Groups(1).Value, Body) Then Throw New StatementException(2812, "Could not find stored procedure '" & Exec.Groups(1).Value & "'.")
            Dim Arguments As New Dictionary(Of String, Object)
            ' Arguments are bound by position only. A named argument such as @A=1 becomes the
            ' literal text of the next @pN, unlike SQL Server, which binds it by name.
            For Each Argument As Match In Regex.Matches(Exec.Groups(2).Value, "N?'((?:[^']|'')*)'|([^,\s]+)")
                Arguments("@p" & (Arguments.Count + 1)) = If(Argument.Groups(1).Success, Argument.Groups(1).Value.Replace("''", "'"), Argument.Groups(2).Value)
            Next
            Dim Last As Result = Nothing
            ' The procedure's statements commit together or not at all, unlike SQL Server, where
            ' each statement in a procedure commits on its own unless a transaction is opened.
            Using Transaction As SqliteTransaction = _Con.BeginTransaction
                For Each Statement As String In Body
                    Last = Run(Statement, Arguments)
                Next
                Transaction.Commit()
            End Using
            ' Only the last statement's result is returned, whereas SQL Server sends a result or
            ' count for each statement.
            Return Last
        End SyncLock
    End Function

    Private Function Run(ByVal Sql As String, ByVal Parameters As Dictionary(Of String, Object)) As Result
        Dim Result As New Result
        Try
            Using Cmd As New SqliteCommand(Sql, _Con)
                For Each Parameter As KeyValuePair(Of String, Object) In Parameters
                    Cmd.Parameters.Add(New SqliteParameter(Parameter.Key, Parameter.Value))
                Next
                Using Reader As SqliteDataReader = Cmd.ExecuteReader
                    If Reader.FieldCount > 0 Then
                        Result.Columns = New List(Of Column)
                        Dim Raw As New List(Of Object())
                        Do While Reader.Read
                            Dim Row(Reader.FieldCount - 1) As Object
                            For i As Integer = 0 To Reader.FieldCount - 1
                                Try
                                    Row(i) = Reader.GetValue(i)
                                Catch ex As Exception
                                    Row(i) = Reader.GetString(i)
                                End Try
                            Next
                            Raw.Add(Row)
                        Loop
                        For i As Integer = 0 To Reader.FieldCount - 1
                            Result.Columns.Add(Describe(Reader.GetName(i), Reader.GetDataTypeName(i), Raw.Select(Function(R) R(i)), Sql))
                        Next
                        Result.Rows = Raw
                    End If
                    Reader.Close()
                    Result.RecordsAffected = Reader.RecordsAffected
                End Using
            End Using
        Catch ex As SqliteException
            ' Every SQLite error is reported as number 50000, while SQL Server gives each kind of
            ' error its own number.
            Throw New StatementException(50000, ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' A column typed by its declared type or, for an expression, by its values; with no value, a
    ''' number written in the statement under that name is an int.
    ''' </summary>
    Private Shared Function Describe(ByVal Name As String, ByVal Declared As String, ByVal Values As IEnumerable(Of Object), ByVal Sql As String) As Column
        Dim C As New Column With {.Name = Name, .Writable = Not String.IsNullOrEmpty(Declared)}
        Dim D As String = If(Declared, "").ToUpperInvariant
        Dim Scale As Match = Regex.Match(D, "\(\s*\d+\s*,\s*(\d+)\s*\)")
        If Scale.Success Then C.Scale = CByte(Scale.Groups(1).Value)
        If D.Contains("CHAR") Or D.Contains("TEXT") Then
            C.Type = ColumnType.NVarChar
        ElseIf D = "BIT" Then
            C.Type = ColumnType.Bit
        ElseIf D = "BIGINT" Or D = "INTEGER" Then
            C.Type = ColumnType.BigInt
        ElseIf D.StartsWith("INT") Then
            C.Type = ColumnType.Int
        ElseIf D.StartsWith("DECIMAL") Or D.StartsWith("NUMERIC") Or D.StartsWith("MONEY") Then
            C.Type = ColumnType.Decimal
        ElseIf D.StartsWith("DATE") Then
            C.Type = ColumnType.DateTime
        ElseIf D = "UNIQUEIDENTIFIER" Then
            C.Type = ColumnType.Guid
        Else
            Dim Present As Object() = Values.Where(Function(V) V IsNot Nothing AndAlso Not IsDBNull(V)).ToArray
            If Present.Length = 0 Then
                ' An expression column is typed from its values rather than from the expression,
                ' as SQL Server does. With every value null, it is Int only if a number is written
                ' before its name in the statement (as in 0 AS N), and NVarChar otherwise.
                C.Type = If(Regex.IsMatch(Sql, "\b\d+\s+(AS\s+)?\[?" & Regex.Escape(Name) & "\b", RegexOptions.IgnoreCase), ColumnType.Int, ColumnType.NVarChar)
            ElseIf Present.Any(Function(V) TypeOf V Is String) Then
                C.Type = ColumnType.NVarChar
            ElseIf Present.All(Function(V) TypeOf V Is Long AndAlso CLng(V) >= Integer.MinValue AndAlso CLng(V) <= Integer.MaxValue) Then
                C.Type = ColumnType.Int
            Else
                C.Type = ColumnType.Decimal
            End If
        End If
        Return C
    End Function

    ''' <summary>The T-SQL forms the terminals send, as SQLite's.</summary>
    Public Shared Function Translate(ByVal Sql As String) As String
        Dim S As String = Regex.Replace(Sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
        S = Regex.Replace(S, "^\s*INSERT\s+(?!INTO\b)", "INSERT INTO ", RegexOptions.IgnoreCase)
        S = Regex.Replace(S, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        S = Regex.Replace(S, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        S = Regex.Replace(S, "(?<![\w'])N'", "'")
        ' A third CONVERT argument (the style) is dropped, whereas SQL Server uses it to format
        ' dates and numbers.
        S = RewriteCall(S, "CONVERT", Function(A) If(Regex.IsMatch(A(0), "CHAR", RegexOptions.IgnoreCase), "CAST(" & A(1) & " AS TEXT)", "CAST(" & A(1) & " AS " & A(0) & ")"))
        S = RewriteCall(S, "RIGHT", Function(A) "substr(" & A(0) & ",-(" & A(1) & "))")
        ' + beside a string literal or a text cast joins strings.
        S = Regex.Replace(S, "'\s*\+", "' ||")
        S = Regex.Replace(S, "\+\s*(?='|CAST\([^()]*AS TEXT\))", "|| ")
        Dim Top As Match = Regex.Match(S, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
        ' Only a TOP right after the statement's first SELECT becomes LIMIT; a TOP anywhere else
        ' is passed on unchanged.
        If Top.Success Then S = "SELECT " & S.Substring(Top.Length).TrimEnd(" "c, ";"c) & " LIMIT " & Top.Groups(1).Value
        Return S
    End Function

    ''' <summary>Rewrites each call NAME(a, b, ...) with its arguments split at the top-level commas.</summary>
    Private Shared Function RewriteCall(ByVal Sql As String, ByVal Name As String, ByVal Rewrite As Func(Of String(), String)) As String
        Dim Found As Match = Regex.Match(Sql, "\b" & Name & "\s*\(", RegexOptions.IgnoreCase)
        Do While Found.Success
            Dim Arguments As New List(Of String)
            Dim Depth As Integer = 0
            Dim Quoted As Boolean = False
            Dim Start As Integer = Found.Index + Found.Length
            Dim i As Integer = Start
            Do
                Dim Ch As Char = Sql(i)
                If Ch = "'"c Then
                    Quoted = Not Quoted
                ElseIf Not Quoted And Ch = "("c Then
                    Depth += 1
                ElseIf Not Quoted And (Ch = ")"c Or Ch = ","c) And Depth = 0 Then
                    Arguments.Add(RewriteCall(Sql.Substring(Start, i - Start).Trim, Name, Rewrite))
                    Start = i + 1
                    If Ch = ")"c Then Exit Do
                ElseIf Not Quoted And Ch = ")"c Then
                    Depth -= 1
                End If
                i += 1
            Loop
            Dim Replacement As String = Rewrite(Arguments.ToArray)
            Sql = Sql.Substring(0, Found.Index) & Replacement & Sql.Substring(i + 1)
            Found = Regex.Match(Sql, "\b" & Name & "\s*\(", RegexOptions.IgnoreCase)
        Loop
        Return Sql
    End Function
End Class
