' Part of the stand-in for Microsoft SQL Server: rewrites the T-SQL forms that NorlaDor's SQL and
' db/schema.sql use into PostgreSQL's, by general rules on the tokens of the text.
Imports System.Text.RegularExpressions

Module TSql
    Private ReadOnly Lexer As New Regex("'(?:[^']|'')*'|[Nn]'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]|--[^\n]*|/\*.*?\*/|\s+|[\w@#$]+|.", RegexOptions.Singleline)
    Private ReadOnly StatementStarts As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP"}
    Private ReadOnly SetOperators As String() = {"UNION", "ALL", "EXCEPT", "INTERSECT"}

    ''' <summary>
    ''' Splits a batch into PostgreSQL statements. T-SQL needs no semicolon between statements, so a
    ''' statement keyword at the outer level starts a new one, except a SELECT that follows a set
    ''' operator or belongs to an INSERT without VALUES or a CREATE.
    ''' </summary>
    Public Function Translate(ByVal sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim tokens As List(Of String) = Lexer.Matches(sql).Select(Function(m) m.Value).ToList()
        Dim current As New List(Of String)
        ' TOP (n) becomes LIMIT n at the end of its SELECT, which ends where its bracket closes.
        Dim limits As New Dictionary(Of Integer, String)
        Dim depth As Integer = 0
        Dim first As String = "", previous As String = ""
        Dim values As Boolean = False
        Dim flush = Sub()
                        If limits.ContainsKey(0) Then current.Add(" LIMIT " & limits(0))
                        limits.Clear()
                        Dim text As String = String.Concat(current).Trim()
                        If text <> "" Then statements.Add(text)
                        current.Clear()
                        first = ""
                        previous = ""
                        values = False
                    End Sub
        Dim i As Integer = 0
        While i < tokens.Count
            Dim token As String = tokens(i)
            Dim word As String = token.ToUpperInvariant()
            i += 1
            If token.Trim() = "" OrElse token.StartsWith("--") OrElse token.StartsWith("/*") Then
                current.Add(" ")
                Continue While
            End If
            If token = ";" AndAlso depth = 0 Then
                flush()
                Continue While
            End If
            If depth = 0 AndAlso first <> "" AndAlso StatementStarts.Contains(word) AndAlso previous <> "ON" AndAlso
               Not (word = "SELECT" AndAlso (SetOperators.Contains(previous) OrElse (first = "INSERT" AndAlso Not values) OrElse first = "CREATE")) Then
                flush()
            End If
            If first = "" Then first = word
            If depth = 0 AndAlso word = "VALUES" Then values = True
            previous = word
            Dim nextWord As String = NextToken(tokens, i)
            If token.StartsWith("N'") OrElse token.StartsWith("n'") Then
                token = token.Substring(1)
            ElseIf token.StartsWith("[") Then
                token = """" & token.Trim("["c, "]"c) & """"
            ElseIf word = "ISNULL" AndAlso nextWord = "(" Then
                token = "COALESCE"
            ElseIf word = "GETDATE" AndAlso nextWord = "(" Then
                token = "LOCALTIMESTAMP"
                i = Skip(tokens, Skip(tokens, i, "("), ")")
            ElseIf word = "TOP" Then
                If nextWord = "(" Then
                    i = Skip(tokens, i, "(")
                    limits(depth) = NextToken(tokens, i)
                    i = Skip(tokens, Skip(tokens, i, limits(depth)), ")")
                Else
                    limits(depth) = nextWord
                    i = Skip(tokens, i, nextWord)
                End If
                Continue While
            ElseIf token = "(" Then
                depth += 1
            ElseIf token = ")" Then
                If limits.ContainsKey(depth) Then
                    current.Add(" LIMIT " & limits(depth) & " ")
                    limits.Remove(depth)
                End If
                depth -= 1
            ElseIf first = "CREATE" OrElse first = "ALTER" Then
                Select Case word
                    Case "NVARCHAR", "NCHAR"
                        token = "VARCHAR"
                        If nextWord = "(" AndAlso NextToken(tokens, Skip(tokens, i, "(")).ToUpperInvariant() = "MAX" Then
                            token = "TEXT"
                            i = Skip(tokens, Skip(tokens, Skip(tokens, i, "("), "MAX"), ")")
                        End If
                    Case "DATETIME"
                        token = "TIMESTAMP"
                    Case "BIT"
                        token = "BOOLEAN"
                End Select
            End If
            current.Add(token)
        End While
        flush()
        Return statements
    End Function

    ''' <summary>
    ''' The next token from index i that is not white space or a comment, or "" at the end.
    ''' </summary>
    Private Function NextToken(ByVal tokens As List(Of String), ByVal i As Integer) As String
        While i < tokens.Count
            If tokens(i).Trim() <> "" AndAlso Not tokens(i).StartsWith("--") AndAlso Not tokens(i).StartsWith("/*") Then Return tokens(i).ToUpperInvariant()
            i += 1
        End While
        Return ""
    End Function

    ''' <summary>
    ''' The index after the next significant token, which must be the one expected.
    ''' </summary>
    Private Function Skip(ByVal tokens As List(Of String), ByVal i As Integer, ByVal expected As String) As Integer
        While i < tokens.Count AndAlso tokens(i).ToUpperInvariant() <> expected.ToUpperInvariant()
            If tokens(i).Trim() <> "" Then Throw New FormatException("Incorrect syntax near '" & tokens(i) & "'.")
            i += 1
        End While
        Return i + 1
    End Function
End Module
