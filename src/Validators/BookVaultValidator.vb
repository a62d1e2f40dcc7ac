Imports ConversionStorage.Domain

''' <summary>One folder of the collection; the code reuses one validator for every level it adds.</summary>
Public Class BookVaultValidator
    Inherits Validator(Of BookVaultListing)
    Private Const NameLen As Integer = 255

    Public Sub setName(ByVal value As String)
        d.Name = Text(value, NameLen)
    End Sub

    Public Sub setParentID(ByVal value As Integer)
        d.ParentID = value
    End Sub

    ''' <summary>Nothing while the name is empty.</summary>
    Public Function Validate() As BookVaultListing
        Return If(String.IsNullOrEmpty(d.Name), Nothing, d)
    End Function
End Class
