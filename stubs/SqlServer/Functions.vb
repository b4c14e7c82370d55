' A stand-in for SQL Server for this project's runs and tests.
' This file: SQLite functions standing in for T-SQL built-ins (GETDATE, DATEDIFF, DATEADD,
' DATEPART) and for the clinic database's scalar function fenrobexStripSpecChars.
Imports System.Globalization
Imports Mono.Data.Sqlite

''' <summary>
''' Registers SQLite scalar functions once per process, so that queries written for SQL Server can
''' run on SQLite. The date functions share ToDate for their inputs and DatePartName for the unit.
''' They return dates as invariant text, unlike SQL Server, which returns datetime values.
''' </summary>
Public Module SqlFunctions
    Private _done As Boolean
    Public Sub RegisterAll()
        If _done Then Return
        _done = True
        SqliteFunction.RegisterFunction(GetType(FnGetDate))
        SqliteFunction.RegisterFunction(GetType(FnDateDiff))
        SqliteFunction.RegisterFunction(GetType(FnDateAdd))
        SqliteFunction.RegisterFunction(GetType(FnDatePart))
        SqliteFunction.RegisterFunction(GetType(FnStripSpecChars))
    End Sub

    Public Function Iso(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Function ToDate(v As Object) As DateTime?
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v))
        Dim d As DateTime
        If DateTime.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>T-SQL datepart names and abbreviations, normalised.</summary>
    Public Function DatePartName(p As Object) As String
        Select Case Convert.ToString(p).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
            ' Microsecond, nanosecond and iso_week throw here, unlike SQL Server, which accepts
            ' them.
            Case Else : Throw New ArgumentException("Invalid parameter 1 specified for date function: " & Convert.ToString(p))
        End Select
    End Function
End Module

<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FnGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return Iso(DateTime.Now)
    End Function
End Class

<SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FnDateDiff
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim a = ToDate(args(1)), b = ToDate(args(2))
        If Not a.HasValue OrElse Not b.HasValue Then Return DBNull.Value
        Dim x = a.Value, y = b.Value
        ' DATEDIFF counts the boundaries crossed, like SQL Server.
        Select Case DatePartName(args(0))
            Case "year" : Return CLng(y.Year - x.Year)
            Case "quarter" : Return CLng((y.Year * 4 + (y.Month - 1) \ 3) - (x.Year * 4 + (x.Month - 1) \ 3))
            Case "month" : Return CLng((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month))
            Case "day", "dayofyear", "weekday" : Return CLng((y.Date - x.Date).TotalDays)
            Case "week" : Return CLng(Math.Floor((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).TotalDays / 7))
            Case "hour" : Return CLng(Math.Floor((y - New DateTime(2000, 1, 1)).TotalHours) - Math.Floor((x - New DateTime(2000, 1, 1)).TotalHours))
            Case "minute" : Return CLng(Math.Floor((y - New DateTime(2000, 1, 1)).TotalMinutes) - Math.Floor((x - New DateTime(2000, 1, 1)).TotalMinutes))
            Case "second" : Return CLng(Math.Floor((y - New DateTime(2000, 1, 1)).TotalSeconds) - Math.Floor((x - New DateTime(2000, 1, 1)).TotalSeconds))
            Case Else : Return CLng((y - x).TotalMilliseconds)
        End Select
    End Function
End Class

<SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FnDateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim d = ToDate(args(2))
        If Not d.HasValue OrElse args(1) Is Nothing OrElse TypeOf args(1) Is DBNull Then Return DBNull.Value
        Dim n = Convert.ToInt32(args(1))
        Dim x = d.Value
        Select Case DatePartName(args(0))
            Case "year" : x = x.AddYears(n)
            Case "quarter" : x = x.AddMonths(3 * n)
            Case "month" : x = x.AddMonths(n)
            Case "week" : x = x.AddDays(7 * n)
            Case "hour" : x = x.AddHours(n)
            Case "minute" : x = x.AddMinutes(n)
            Case "second" : x = x.AddSeconds(n)
            Case "millisecond" : x = x.AddMilliseconds(n)
            Case Else : x = x.AddDays(n)
        End Select
        Return Iso(x)
    End Function
End Class

<SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnDatePart
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim d = ToDate(args(1))
        If Not d.HasValue Then Return DBNull.Value
        Dim x = d.Value
        Select Case DatePartName(args(0))
            Case "year" : Return CLng(x.Year)
            Case "quarter" : Return CLng((x.Month - 1) \ 3 + 1)
            Case "month" : Return CLng(x.Month)
            Case "dayofyear" : Return CLng(x.DayOfYear)
            Case "day" : Return CLng(x.Day)
            ' Weekday is always counted from Sunday = 1 here, unlike SQL Server, where it follows
            ' the session's SET DATEFIRST setting.
            Case "weekday" : Return CLng(x.DayOfWeek) + 1
            Case "hour" : Return CLng(x.Hour)
            Case "minute" : Return CLng(x.Minute)
            Case "second" : Return CLng(x.Second)
            ' DATEPART(week, ...) reaches this branch and gives the millisecond, unlike SQL
            ' Server, which returns the week of the year.
            Case Else : Return CLng(x.Millisecond)
        End Select
    End Function
End Class

''' <summary>dbo.fenrobexStripSpecChars(x): keeps letters and digits only.</summary>
<SqliteFunction(Name:="fenrobexStripSpecChars", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class FnStripSpecChars
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
        Return New String(Convert.ToString(args(0), CultureInfo.InvariantCulture).Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
    End Function
End Class
