' The imaging the image jobs call: splitting a multi-page TIFF under the names ProcessBDImages looks
' for, and burning redactions into an image.
<Collection("stand-in")>
Public Class ImagingTests
    Public Sub New()
        StandIn.Reset()
    End Sub

    Private Shared Function Black(b As Drawing.Bitmap, x As Integer, y As Integer) As Boolean
        Return b.GetPixel(x, y).ToArgb() = Drawing.Color.Black.ToArgb()
    End Function

    <Fact> Public Sub SplitMultiPageTiffWritesOneFilePerPage()
        Dim folder = Path.Combine(StandIn.Source, "Death", "K")
        StandIn.WriteTiff(Path.Combine(folder, "K1.TIF"), 3)
        ' As ProcessBDImages calls it: backslash paths, the folder "Death\K", pages counted on from 4.
        Dim strFolderPath = StandIn.Source & "\Death\K\"
        Call New TalneVio.ZENRATORImaging.TIFFUtility().SplitMultiPageTiff(strFolderPath & "K1.TIF", "Death\K", 4, strFolderPath)
        For p = 1 To 3
            Using b As New Drawing.Bitmap(Path.Combine(folder, "K-000" & (p + 3) & ".tif"))
                Assert.Equal(1, b.GetFrameCount(Drawing.Imaging.FrameDimension.Page))
                ' Page p has p black pixels at the start of its top row.
                Assert.True(Black(b, p - 1, 0))
                Assert.False(Black(b, p, 0))
            End Using
        Next
        Assert.Equal(4, Directory.GetFiles(folder).Length)
    End Sub

    <Fact> Public Sub RedactionsAreBlackInsideAndUnchangedOutside()
        Dim file = Path.Combine(StandIn.Source, "page.tif")
        StandIn.WriteTiff(file)
        TalneVio.CSA.ImageRedactions.WriteRedactions(StandIn.Source & "\page.tif", New List(Of TalneVio.CSA.Redaction) From {
            New TalneVio.CSA.Redaction With {.x = 5, .y = 5, .width = 10, .height = 8},
            New TalneVio.CSA.Redaction With {.x = 25, .y = 20, .width = 5, .height = 5}})
        Using b As New Drawing.Bitmap(file)
            Assert.Equal(Drawing.Imaging.ImageFormat.Tiff.Guid, b.RawFormat.Guid)
            Assert.Equal({40, 30}, {b.Width, b.Height})
            For Each inside In {New Drawing.Point(5, 5), New Drawing.Point(14, 12), New Drawing.Point(25, 20), New Drawing.Point(29, 24)}
                Assert.True(Black(b, inside.X, inside.Y), "inside " & inside.ToString)
            Next
            For Each outside In {New Drawing.Point(4, 5), New Drawing.Point(15, 5), New Drawing.Point(5, 13), New Drawing.Point(24, 20), New Drawing.Point(30, 24), New Drawing.Point(1, 0)}
                Assert.False(Black(b, outside.X, outside.Y), "outside " & outside.ToString)
            Next
            Assert.True(Black(b, 0, 0))
        End Using
    End Sub
End Class
