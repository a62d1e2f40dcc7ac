' Cleans a subdivision's name and code and cuts them to 100 and 20 characters with no log list,
' then returns the filled object.
Imports ConversionStorage.Domain

Public Class SubdivisionsValidator
    Inherits Validator(Of Subdivision)
    Private Const NameLen As Integer = 100, CodeLen As Integer = 20

    Public Sub setSubdivisionName(ByVal value As String)
        d.Name = Text(value, NameLen)
    End Sub

    Public Sub setSubdivisionCode(ByVal value As String)
        d.Code = Text(value, CodeLen)
    End Sub

    Public Function Validate() As Subdivision
        Return d
    End Function
End Class
