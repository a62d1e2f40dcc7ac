' Fills one Image row for a document. DocID and page number are stored as given. File name and
' relative path go through Text with limits 100 and 255.
Imports ConversionStorage.Domain

Public Class ImagesValidator
    Inherits Validator(Of Image)
    Private Const PathLen As Integer = 255, FileNameLen As Integer = 100

    Public Sub setDocID(ByVal value As Integer)
        d.DocID = value
    End Sub

    Public Sub setFileName(ByVal value As String)
        d.FileName = Text(value, FileNameLen)
    End Sub

    Public Sub setPageNumber(ByVal value As Integer)
        d.PageNumber = value
    End Sub

    Public Sub setRelativePath(ByVal value As String)
        d.RelativePath = Text(value, PathLen)
    End Sub

    Public Function Validate() As Image
        Return d
    End Function
End Class
