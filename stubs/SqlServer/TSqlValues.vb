' The stand-in for SQL Server, which cannot run here: values between .NET, T-SQL types and SQLite storage.
' Dates are stored as text 'yyyy-MM-dd HH:mm:ss.fff', flags as 1/0.
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Module TSqlValues
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly Formats() As String = {DateFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy/MM/dd"}
    Private ReadOnly Canonical As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")

    Public Function IsNull(ByVal v As Object) As Boolean
        Return v Is Nothing OrElse IsDBNull(v)
    End Function

    ''' <summary>A .NET value as SQLite stores it.</summary>
    Public Function Bind(ByVal v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeCode.DateTime ' as SqlClient sends a Date: a datetime, which starts in 1753
                If CDate(v) < New Date(1753, 1, 1) Then Throw New StandInException("SqlDateTime overflow. Must be between 1/1/1753 12:00:00 AM and 12/31/9999 11:59:59 PM.")
                ' Milliseconds are written exactly as .NET holds them, while SQL Server's datetime
                ' rounds them to steps of 1/300 second (.000, .003 or .007), so a value read back
                ' here can differ from one read from the server.
                Return DirectCast(v, Date).ToString(DateFormat, Inv)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                Return Convert.ToInt64(v)
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return Convert.ToDouble(v)
            Case TypeCode.String : Return v
        End Select
        If TypeOf v Is Byte() Then Return v
        If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).DateTime.ToString(DateFormat, Inv)
        Return Convert.ToString(v, Inv)
    End Function

    Public Function IsCanonicalDate(ByVal v As Object) As Boolean
        Return TypeOf v Is String AndAlso Canonical.IsMatch(CStr(v))
    End Function

    Public Function TryDate(ByVal v As Object, ByRef d As Date, Optional ByVal style As String = Nothing) As Boolean
        If TypeOf v Is Date Then d = CDate(v) : Return True
        If TypeOf v Is String Then
            Dim s As String = CStr(v).Trim()
            If style IsNot Nothing AndAlso Date.TryParseExact(s, style, Inv, DateTimeStyles.None, d) Then Return True
            Return Date.TryParseExact(s, Formats, Inv, DateTimeStyles.None, d)
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Double Then d = New Date(1900, 1, 1).AddDays(CDbl(v)) : Return True
        Return False
    End Function

    Public Function DateText(ByVal d As Date) As String
        Return d.ToString(DateFormat, Inv)
    End Function

    ''' <summary>The .NET format of a CONVERT style for dates.</summary>
    Public Function StyleFormat(ByVal style As Object) As String
        If IsNull(style) Then Return Nothing
        Select Case CInt(style)
            Case 1 : Return "MM/dd/yy"
            Case 3 : Return "dd/MM/yy"
            Case 23 : Return "yyyy-MM-dd"
            Case 101 : Return "MM/dd/yyyy"
            Case 102 : Return "yyyy.MM.dd"
            Case 103 : Return "dd/MM/yyyy"
            Case 104 : Return "dd.MM.yyyy"
            Case 105 : Return "dd-MM-yyyy"
            Case 106 : Return "dd MMM yyyy"
            Case 108 : Return "HH:mm:ss"
            Case 110 : Return "MM-dd-yyyy"
            Case 111 : Return "yyyy/MM/dd"
            Case 112 : Return "yyyyMMdd"
            Case 120 : Return "yyyy-MM-dd HH:mm:ss"
            Case 121 : Return "yyyy-MM-dd HH:mm:ss.fff"
            Case 126 : Return "yyyy-MM-ddTHH:mm:ss.fff"
        End Select
        Return Nothing
    End Function

    Private Function Failed(ByVal v As Object, ByVal tp As String) As Exception
        Return New StandInException("Conversion failed when converting the value '" & Convert.ToString(v, Inv) & "' to data type " & tp & ".")
    End Function

    ''' <summary>A number from an SQLite value: Long when whole, else Double.</summary>
    Public Function Number(ByVal v As Object) As Object
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
        Dim s As String = Convert.ToString(v, Inv).Trim()
        Dim l As Long, x As Double
        If Long.TryParse(s, NumberStyles.Integer, Inv, l) Then Return l
        If Double.TryParse(s, NumberStyles.Float, Inv, x) Then Return x
        Throw Failed(v, "int")
    End Function

    ''' <summary>CONVERT(type, value[, style]) and CAST, giving the SQLite storage of the result.</summary>
    Public Function ConvertTo(ByVal tp As String, ByVal v As Object, Optional ByVal style As Object = Nothing) As Object
        If IsNull(v) Then Return DBNull.Value
        Dim m As Match = Regex.Match(tp, "^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim name As String = m.Groups(1).Value.ToUpperInvariant()
        Dim d As Date
        Select Case name
            Case "INT", "INTEGER", "BIGINT", "SMALLINT", "TINYINT"
                Dim x As Object = Number(v)
                ' A string with a fraction such as '3.7' is parsed as Double by Number and
                ' truncated to 3 here, while SQL Server fails to convert that string to int; the
                ' number 3.7 truncates to 3 in both.
                Return If(TypeOf x Is Double, CLng(Math.Truncate(CDbl(x))), x)
            Case "BIT"
                If TypeOf v Is String AndAlso Boolean.TryParse(CStr(v), Nothing) Then Return If(Boolean.Parse(CStr(v)), 1L, 0L)
                Return If(Convert.ToDouble(Number(v)) <> 0, 1L, 0L)
            Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY"
                Dim x As Double = Convert.ToDouble(Number(v))
                If name = "DECIMAL" OrElse name = "NUMERIC" Then x = Math.Round(x, If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0), MidpointRounding.AwayFromZero)
                If name.EndsWith("MONEY") Then x = Math.Round(x, 4, MidpointRounding.AwayFromZero)
                Return x
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"
                If Not TryDate(v, d, StyleFormat(style)) Then Throw Failed(v, name)
                ' DATE is stored as full text with a 00:00:00.000 time, so converting it on to a
                ' string keeps that time, unlike SQL Server's date, which has no time part.
                Return DateText(If(name = "DATE", d.Date, d))
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME"
                Dim s As String, f As String = StyleFormat(style)
                If f IsNot Nothing AndAlso TypeOf v Is String AndAlso TryDate(v, d) Then
                    s = d.ToString(f, Inv)
                ElseIf TypeOf v Is Double Then
                    s = CDbl(v).ToString(Inv)
                Else
                    s = Convert.ToString(v, Inv)
                End If
                Dim len As Integer
                ' With no length given, as in CONVERT(varchar, x), the text is never cut here,
                ' while SQL Server uses a default length of 30.
                If m.Groups(2).Success AndAlso Integer.TryParse(m.Groups(2).Value, len) AndAlso s.Length > len Then s = s.Substring(0, len)
                Return s
        End Select
        Return v
    End Function

    ''' <summary>An SQLite value as the .NET type of a result column.</summary>
    Public Function AsType(ByVal v As Object, ByVal tp As Type) As Object
        If IsNull(v) Then Return DBNull.Value
        Dim d As Date
        If tp Is GetType(Boolean) Then
            If TypeOf v Is String AndAlso Boolean.TryParse(CStr(v), Nothing) Then Return Boolean.Parse(CStr(v))
            Return Convert.ToDouble(Number(v)) <> 0
        ElseIf tp Is GetType(Integer) Then
            Return Convert.ToInt32(ConvertTo("INT", v))
        ElseIf tp Is GetType(Long) Then
            Return ConvertTo("BIGINT", v)
        ElseIf tp Is GetType(Double) Then
            Return Convert.ToDouble(Number(v))
        ElseIf tp Is GetType(Decimal) Then
            Return Convert.ToDecimal(Number(v))
        ElseIf tp Is GetType(Date) Then
            If Not TryDate(v, d) Then Throw Failed(v, "datetime")
            Return d
        ElseIf tp Is GetType(String) Then
            Return If(TypeOf v Is Double, CDbl(v).ToString(Inv), Convert.ToString(v, Inv))
        End If
        Return v
    End Function

    ''' <summary>The .NET type of a declared T-SQL column type; Nothing when undeclared.</summary>
    Public Function DeclaredType(ByVal decl As String) As Type
        Select Case decl.ToUpperInvariant()
            Case "BIT" : Return GetType(Boolean)
            Case "INT", "SMALLINT", "TINYINT" : Return GetType(Integer)
            Case "BIGINT" : Return GetType(Long)
            Case "FLOAT", "DOUBLE" : Return GetType(Double)
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return GetType(Decimal)
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : Return GetType(Date)
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "NTEXT", "SYSNAME", "XML", "UNIQUEIDENTIFIER", "TIME" : Return GetType(String)
            Case "VARBINARY", "BINARY", "IMAGE" : Return GetType(Byte())
        End Select
        Return Nothing
    End Function

    ''' <summary>The .NET type of an undeclared column from its values: whole numbers Int32 (Int64 when too big), mixed with real Double, text String (DateTime when every value is a stored date).</summary>
    Public Function ValueType(ByVal rows As List(Of Object()), ByVal c As Integer) As Type
        Dim hasInt, hasBig, hasReal, hasText, hasBlob As Boolean, allDate As Boolean = True
        For Each r As Object() In rows
            Dim v As Object = r(c)
            If TypeOf v Is Long Then
                hasInt = True
                If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then hasBig = True
            ElseIf TypeOf v Is Double Then
                hasReal = True
            ElseIf TypeOf v Is String Then
                hasText = True
                If Not IsCanonicalDate(v) Then allDate = False
            ElseIf TypeOf v Is Byte() Then
                hasBlob = True
            End If
        Next
        If hasBlob Then Return GetType(Byte())
        If hasText Then Return If(allDate AndAlso Not hasInt AndAlso Not hasReal, GetType(Date), GetType(String))
        If hasReal Then Return GetType(Double)
        If hasInt Then Return If(hasBig, GetType(Long), GetType(Integer))
        Return GetType(String)
    End Function
End Module
