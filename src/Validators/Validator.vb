Imports ConversionStorage.Domain

''' <summary>
''' What the validators share: each builds one Domain object (d) from its setters, and these helpers
''' clean and fit text, read dates and numbers and look values up, logging a copy of the template for
''' each problem (Cleaner.AddLog). isValid comes back False when the value failed its check.
''' </summary>
Public MustInherit Class Validator(Of T As New)
    Protected d As New T
    ''' <summary>The last template a setter was handed, for checks that Validate makes.</summary>
    Protected lastTemplate As ConversionLog

    ''' <summary>Cleans value and cuts it to width characters (0: no limit), logging the cut as Truncated.</summary>
    Protected Function Text(ByVal value As String, ByVal width As Integer, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal template As ConversionLog = Nothing, Optional ByRef isValid As Boolean = True) As String
        If template IsNot Nothing Then lastTemplate = template
        isValid = True
        If value Is Nothing Then Return Nothing
        Dim s As String = cleanText(value, logs, template)
        isValid = width = 0 OrElse s.Length <= width
        If Not isValid Then
            AddLog(logs, template, s, s.Substring(0, width), "Cut to fit its column of " & width & " characters", EventType.Truncated)
            s = s.Substring(0, width)
        End If
        Return s
    End Function

    ''' <summary>
    ''' A date read with format (or plainly, e.g. CStr of a midnight date). An empty value, or one that
    ''' can't be read (logged as Invalid_Entry), gives defaultValue, or Nothing where that is Nothing.
    ''' </summary>
    Protected Function ToDate(ByVal value As Object, ByVal format As String, ByVal defaultValue As String, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal template As ConversionLog = Nothing, Optional ByRef isValid As Boolean = True) As Date?
        If template IsNot Nothing Then lastTemplate = template
        isValid = True
        If TypeOf value Is Date Then Return CDate(value)
        Dim s As String = (CStr(value) & "").Trim, dt As Date
        If s <> "" Then
            If ParseDate(s, format, dt) Then Return dt
            isValid = False
            AddLog(logs, template, s, defaultValue & "", "Not a date (" & format & ")", EventType.Invalid_Entry)
        End If
        If String.IsNullOrEmpty(defaultValue) OrElse Not ParseDate(defaultValue, format, dt) Then Return Nothing
        Return dt
    End Function

    Private Shared Function ParseDate(ByVal s As String, ByVal format As String, ByRef dt As Date) As Boolean
        Return (Not String.IsNullOrEmpty(format) AndAlso Date.TryParseExact(s, format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, dt)) OrElse Date.TryParse(s, dt)
    End Function

    ''' <summary>A number (money may carry a currency sign or thousands separators); Nothing when empty or not a number (logged as Invalid_Entry).</summary>
    Protected Function ToNumber(ByVal value As Object, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal template As ConversionLog = Nothing, Optional ByRef isValid As Boolean = True) As Decimal?
        If template IsNot Nothing Then lastTemplate = template
        Dim s As String = (CStr(value) & "").Trim, n As Decimal
        isValid = True
        If s = "" Then Return Nothing
        If Decimal.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, n) Then Return n
        isValid = False
        AddLog(logs, template, s, String.Empty, "Not a number", EventType.Invalid_Entry)
        Return Nothing
    End Function

    ''' <summary>Runs sql (a query on @value) on the destination; logs Not_Found and gives Nothing when it finds no row. An empty value is not looked up.</summary>
    Protected Function Lookup(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal value As String, ByVal what As String, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal template As ConversionLog = Nothing, Optional ByRef isValid As Boolean = True) As Object
        If template IsNot Nothing Then lastTemplate = template
        isValid = True
        If String.IsNullOrEmpty(value) Then Return Nothing
        Dim r As Object
        Using cmd As New SqlClient.SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@value", value)
            r = cmd.ExecuteScalar()
        End Using
        If r IsNot Nothing AndAlso Not IsDBNull(r) Then Return r
        isValid = False
        AddLog(logs, template, value, String.Empty, what & " not found", EventType.Not_Found)
        Return Nothing
    End Function

    ''' <summary>The ID that sql finds for the cleaned value, as Lookup.</summary>
    Protected Function LookupID(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal value As String, ByVal what As String, ByVal logs As List(Of ConversionLog), ByVal template As ConversionLog, Optional ByRef isValid As Boolean = True) As Integer?
        Dim r As Object = Lookup(con, sql, cleanText(value, logs, template), what, logs, template, isValid)
        Return If(r Is Nothing, CType(Nothing, Integer?), CInt(r))
    End Function

    ''' <summary>The States code for a state given by code or name; one not found is logged and kept, cut to the 2-character column.</summary>
    Protected Function State(ByVal con As SqlClient.SqlConnection, ByVal value As String, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal template As ConversionLog = Nothing, Optional ByRef isValid As Boolean = True) As String
        Dim s As String = cleanText(value, logs, template)
        Dim code As Object = Lookup(con, "SELECT Code FROM States WHERE Code = @value OR Name = @value", s, "State", logs, template, isValid)
        If code IsNot Nothing Then Return CStr(code)
        Return Text(s, 2, logs, template)
    End Function

End Class
