' Builds one mother or father record for a party on the MarriagePartyParent held in d, cleaning
' and cutting each text value to its width through the Validator helpers. It stores state values
' as States codes where a match exists, and Validate hands back that same object.
Imports ConversionStorage.Domain

Public Class MarriagePartyParentsValidator
    Inherits Validator(Of MarriagePartyParent)
    ''' <summary>
    ''' A value longer than its width is cut and logged as Truncated; FullName, Location and Address
    ''' get LongLen (100).
    ''' </summary>
    Private Const NameLen As Integer = 50, LongLen As Integer = 100, ZipLen As Integer = 10

    ''' <summary>
    ''' setType stores this enum directly in d.Type; Mother is 0 and Father is 1 by default
    ''' numbering.
    ''' </summary>
    Public Enum [Type]
        Mother
        Father
    End Enum

    Public Sub setPartyID(ByVal value As Integer)
        d.PartyID = value
    End Sub

    Public Sub setType(ByVal value As [Type])
        d.Type = value
    End Sub

    Public Sub setFullName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FullName = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setFirstName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FirstName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMiddleName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MiddleName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setLastName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.LastName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMaidenName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MaidenName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setPOB(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The place of birth is stored as a States code when the cleaned text matches a code or
        ' name. Otherwise it is logged and kept cut to two characters. This setter takes no
        ' isValid, so its caller never learns of a failed lookup.
        d.POB = State(con, value, logs, logTemplate)
    End Sub

    Public Sub setLocation(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Location = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setAddress(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Address = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.City = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Same lookup as setPOB, but isValid comes back False when no States row matched.
        d.State = State(con, value, logs, logTemplate, isValid)
    End Sub

    Public Sub setZip(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Zip = Text(value, ZipLen, logs, logTemplate, isValid)
    End Sub

    Public Function Validate() As MarriagePartyParent
        ' Returns d unchecked, even when every field is empty.
        Return d
    End Function
End Class
