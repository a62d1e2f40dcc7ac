Namespace ZENRATORImaging

    Public Class TIFFUtility
        ''' <summary>
        ''' Writes each page of the multi-page TIFF file as a TIFF of its own in outFolder, named as
        ''' ProcessBDImages looks for them: the text after the first "\" of srcFolder, "-" and the page
        ''' number counted from firstPage in four digits (Death\K from page 4: K-0004.tif, K-0005.tif, ...).
        ''' </summary>
        Public Sub SplitMultiPageTiff(file As String, srcFolder As String, firstPage As Integer, outFolder As String)
            Dim name As String = srcFolder.Substring(srcFolder.IndexOf("\") + 1)
            Using img As New Bitmap(file.Replace("\"c, IO.Path.DirectorySeparatorChar))
                For i As Integer = 0 To img.GetFrameCount(Imaging.FrameDimension.Page) - 1
                    img.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                    ' Saved from a copy of the page: libgdiplus fails saving a multi-page image itself.
                    Using page As Bitmap = img.Clone(New Rectangle(0, 0, img.Width, img.Height), img.PixelFormat)
                        page.Save(IO.Path.Combine(outFolder.Replace("\"c, IO.Path.DirectorySeparatorChar), name & "-" & (firstPage + i).ToString("0000") & ".tif"), Imaging.ImageFormat.Tiff)
                    End Using
                Next
            End Using
        End Sub
    End Class

End Namespace
