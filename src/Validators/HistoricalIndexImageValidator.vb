' Fills one HistoricalIndexImage. The listing ID and page number are stored as given. File name
' and relative path go through Text with limits 100 and 255, and no log list is passed.
Imports ConversionStorage.Domain

Public Class HistoricalIndexImageValidator
    Inherits Validator(Of HistoricalIndexImage)
    Private Const PathLen As Integer = 255, FileNameLen As Integer = 100

    Public Sub setIndexListingID(ByVal value As Integer)
        d.IndexListingID = value
    End Sub

    Public Sub setFileName(ByVal value As String)
        d.FileName = Text(value, FileNameLen)
    End Sub

    Public Sub setRelativePath(ByVal value As String)
        d.RelativePath = Text(value, PathLen)
    End Sub

    Public Sub setPageNumber(ByVal value As Integer)
        d.PageNumber = value
    End Sub

    Public Function Validate() As HistoricalIndexImage
        Return d
    End Function
End Class
