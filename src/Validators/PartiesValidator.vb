Imports ConversionStorage.Domain

Public Class PartiesValidator
    Inherits Validator(Of Party)
    Private Const PartyNameLen As Integer = 70

    ''' <summary>The values match the Integer that ConvertParties hands ProcessParties beside it (1 grantor, 2 grantee).</summary>
    Public Enum PartyType
        Grantor = 1
        Grantee = 2
    End Enum

    Public Sub setPartyName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.PartyName = Text(value, PartyNameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setSortOrder(ByVal value As Integer)
        d.SortOrder = value
    End Sub

    Public Sub setPartyType(ByVal value As PartyType)
        d.PartyType = value
    End Sub

    Public Sub setDocID(ByVal value As Integer)
        d.DocumentID = value
    End Sub

    ''' <summary>Nothing while the party name is empty.</summary>
    Public Function Validate() As Party
        Return If(String.IsNullOrEmpty(d.PartyName), Nothing, d)
    End Function
End Class
