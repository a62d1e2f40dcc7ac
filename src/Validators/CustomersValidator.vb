' Gathers one Customer from raw values. The setters store text untouched, and Validate, given a
' SQL connection and the log list, fits each field to its column limit under one Customers log
' template. Every setter should therefore run before Validate. Notes is never passed through Text.
Imports ConversionStorage.Domain

''' <summary>The setters keep the values; Validate fits them to their columns and checks the state in States, logging under Customers.</summary>
Public Class CustomersValidator
    Inherits Validator(Of Customer)
    Private Const NameLen As Integer = 100, AddressLen As Integer = 100, CityLen As Integer = 50, ZipLen As Integer = 10

    Public Sub setName(ByVal value As String)
        d.CustName = value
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

    Public Sub setNotes(ByVal value As String)
        d.Notes = value
    End Sub

    Public Function Validate(ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog)) As Customer
        ' A single template serves the whole customer, so every entry Validate logs carries the
        ' Customers section.
        Dim t As New ConversionLog With {.ConversionSection = ConversionSections.Customers.ToString}
        d.CustName = Text(d.CustName, NameLen, logs, t)
        d.Address1 = Text(d.Address1, AddressLen, logs, t)
        d.Address2 = Text(d.Address2, AddressLen, logs, t)
        d.City = Text(d.City, CityLen, logs, t)
        ' State is looked up only when it is set, so a customer with no state skips the database
        ' call. Any other value, even an empty string, goes to State with the connection.
        If d.State IsNot Nothing Then d.State = State(con, d.State, logs, t)
        d.Zip = Text(d.Zip, ZipLen, logs, t)
        Return d
    End Function
End Class
