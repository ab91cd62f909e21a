' Stand-in for the Access (Jet) OLE DB provider, for running here on SQLite.
' Rewrites the Access SQL that the library sends so that SQLite runs it, and gives SQLite the
' Access functions that the library's queries call (Mid, CStr, Year, Date, Format and Len).
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Module AccessSql

        Private functionsRegistered As Boolean

        ''' <summary>
        ''' Makes the Access functions below known to every SQLite connection opened afterwards.
        ''' </summary>
        Friend Sub RegisterFunctions()
            If functionsRegistered Then
                Return
            End If
            SqliteFunction.RegisterFunction(GetType(AccessMidFunction))
            SqliteFunction.RegisterFunction(GetType(AccessCStrFunction))
            SqliteFunction.RegisterFunction(GetType(AccessYearFunction))
            SqliteFunction.RegisterFunction(GetType(AccessDateFunction))
            SqliteFunction.RegisterFunction(GetType(AccessFormatFunction))
            SqliteFunction.RegisterFunction(GetType(AccessLenFunction))
            functionsRegistered = True
        End Sub

        ''' <summary>
        ''' Rewrites, outside quoted text and [names]: &amp; as ||, every ? and @name placeholder as ?,
        ''' and a number written straight before a word ("12and") as two words, as Jet reads it.
        ''' A quoted text in the current culture's general date format (what CType(Date, String)
        ''' gives) becomes an ISO date, so that a date column keeps a date SQLite can read back.
        ''' </summary>
        Friend Function Translate(ByVal accessText As String) As String
            Dim result As New StringBuilder(accessText.Length + 16)
            Dim i As Integer = 0
            While i < accessText.Length
                Dim c As Char = accessText(i)
                If c = "'"c Then
                    Dim closing As Integer = i + 1
                    While closing < accessText.Length
                        If accessText(closing) = "'"c Then
                            If closing + 1 < accessText.Length AndAlso accessText(closing + 1) = "'"c Then
                                closing += 1
                            Else
                                Exit While
                            End If
                        End If
                        closing += 1
                    End While
                    Dim literal As String = accessText.Substring(i, Math.Min(closing + 1, accessText.Length) - i)
                    result.Append(DateLiteral(literal))
                    i += literal.Length
                ElseIf c = """"c OrElse c = "["c Then
                    Dim closing As Integer = accessText.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                    If closing < 0 Then
                        closing = accessText.Length - 1
                    End If
                    result.Append(accessText, i, closing - i + 1)
                    i = closing + 1
                ElseIf c = "&"c Then
                    result.Append("||")
                    i += 1
                ElseIf c = "@"c AndAlso i + 1 < accessText.Length AndAlso IsNameChar(accessText(i + 1)) Then
                    result.Append("?")
                    i += 1
                    While i < accessText.Length AndAlso IsNameChar(accessText(i))
                        i += 1
                    End While
                ElseIf IsNameChar(c) Then
                    Dim start As Integer = i
                    While i < accessText.Length AndAlso IsNameChar(accessText(i))
                        i += 1
                    End While
                    Dim word As String = accessText.Substring(start, i - start)
                    Dim digits As Integer = 0
                    While digits < word.Length AndAlso Char.IsDigit(word(digits))
                        digits += 1
                    End While
                    If digits > 0 AndAlso digits < word.Length Then
                        word = word.Substring(0, digits) & " " & word.Substring(digits)
                    End If
                    result.Append(word)
                Else
                    result.Append(c)
                    i += 1
                End If
            End While
            Return result.ToString()
        End Function

        Private Function IsNameChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c
        End Function

        Private Function DateLiteral(ByVal literal As String) As String
            If literal.Length < 2 OrElse Not literal.EndsWith("'") Then
                Return literal
            End If
            Dim text As String = literal.Substring(1, literal.Length - 2)
            Dim culture As CultureInfo = CultureInfo.CurrentCulture
            Dim parsed As DateTime
            If DateTime.TryParseExact(text, culture.DateTimeFormat.GetAllDateTimePatterns("G"c), culture, DateTimeStyles.None, parsed) Then
                Return "'" & parsed.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            Return literal
        End Function

        ''' <summary>
        ''' A date from an SQLite value: text is read as CDate reads it, a number as an OLE date.
        ''' </summary>
        Friend Function ToDate(ByVal value As Object) As DateTime
            If TypeOf value Is String Then
                Return CDate(value)
            End If
            Return DateTime.FromOADate(CDbl(value))
        End Function

    End Module

    ''' <summary>Mid(text, start[, length]), counting from 1.</summary>
    <SqliteFunction(Name:="Mid", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class AccessMidFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args.Length < 2 OrElse args.Length > 3 Then
                Throw New ArgumentException("Mid takes two or three arguments.")
            End If
            If args(0) Is DBNull.Value Then
                Return DBNull.Value
            End If
            If args.Length = 2 Then
                Return Strings.Mid(CStr(args(0)), CInt(args(1)))
            End If
            Return Strings.Mid(CStr(args(0)), CInt(args(1)), CInt(args(2)))
        End Function

    End Class

    <SqliteFunction(Name:="CStr", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class AccessCStrFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is DBNull.Value Then
                Return DBNull.Value
            End If
            Return CStr(args(0))
        End Function

    End Class

    <SqliteFunction(Name:="Year", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class AccessYearFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is DBNull.Value Then
                Return DBNull.Value
            End If
            Return AccessSql.ToDate(args(0)).Year
        End Function

    End Class

    ''' <summary>Date() is today's local date (SQLite's own date() is the UTC date).</summary>
    <SqliteFunction(Name:="Date", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class AccessDateFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return DateTime.Today
        End Function

    End Class

    ''' <summary>
    ''' Format(value, format) with .NET format strings, which agree with Access for "yyyy", the
    ''' only format the library uses; a text that reads as a date is formatted as a date.
    ''' </summary>
    <SqliteFunction(Name:="Format", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class AccessFormatFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is DBNull.Value Then
                Return DBNull.Value
            End If
            If TypeOf args(0) Is String AndAlso IsDate(args(0)) Then
                Return Format(CDate(args(0)), CStr(args(1)))
            End If
            Return Format(args(0), CStr(args(1)))
        End Function

    End Class

    <SqliteFunction(Name:="Len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class AccessLenFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is DBNull.Value Then
                Return DBNull.Value
            End If
            Return Len(CStr(args(0)))
        End Function

    End Class

End Namespace
