Imports ConversionStorage.Domain

''' <summary>The setters keep the values; Validate fits them to their columns and stores what it logs under Parties.</summary>
Public Class PartyAddressValidator
    Inherits Validator(Of PartyAddress)
    Private Const AddressLen As Integer = 100, CityLen As Integer = 50, StateLen As Integer = 2, ZipLen As Integer = 10

    Public Sub setPartyID(ByVal value As Integer)
        d.PartyID = value
    End Sub

    Public Sub setAddress1(ByVal value As String)
        d.Address1 = value
    End Sub

    Public Sub setAddress2(ByVal value As String)
        d.Address2 = value
    End Sub

    Public Sub setCity(ByVal value As String)
        d.City = value
    End Sub

    Public Sub setState(ByVal value As String)
        d.State = value
    End Sub

    Public Sub setZip(ByVal value As String)
        d.Zip = value
    End Sub

    ''' <summary>The address (Nothing when every part is empty); its log entries carry docID and docNumber.</summary>
    Public Function Validate(ByVal docID As Integer, ByVal docNumber As String) As PartyAddress
        Dim logs As New List(Of ConversionLog)
        Dim t As New ConversionLog With {.DocID = docID, .DocNumber = docNumber, .ConversionSection = ConversionSections.Parties.ToString}
        d.Address1 = Text(d.Address1, AddressLen, logs, t)
        d.Address2 = Text(d.Address2, AddressLen, logs, t)
        d.City = Text(d.City, CityLen, logs, t)
        d.State = Text(d.State, StateLen, logs, t)
        d.Zip = Text(d.Zip, ZipLen, logs, t)
        If logs.Any Then ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        Return If(d.Address1 & d.Address2 & d.City & d.State & d.Zip = "", Nothing, d)
    End Function
End Class
