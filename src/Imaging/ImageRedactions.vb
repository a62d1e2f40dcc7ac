Namespace CSA

    ''' <summary>A rectangle to black out, in pixels of the image.</summary>
    Public Class Redaction
        Public Property x As Integer
        Public Property y As Integer
        Public Property width As Integer
        Public Property height As Integer
    End Class

    Public Class ImageRedactions
        ''' <summary>Burns each redaction into the image at path in black and saves it in place as TIFF.</summary>
        Public Shared Sub WriteRedactions(path As String, redactions As List(Of Redaction))
            path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            ' Drawn on a 24bpp copy of the same pixel size: the file is not held open while it is
            ' overwritten, and GDI+ can't draw on indexed (1-bit) pixels.
            Dim bmp As Bitmap
            Using img As Image = Image.FromFile(path)
                bmp = New Bitmap(img.Width, img.Height, Imaging.PixelFormat.Format24bppRgb)
                ' libgdiplus reads a TIFF without resolution tags as 0 dpi, which SetResolution refuses.
                If img.HorizontalResolution > 0 Then bmp.SetResolution(img.HorizontalResolution, img.VerticalResolution)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.DrawImage(img, 0, 0, img.Width, img.Height)
                    For Each r As Redaction In redactions
                        g.FillRectangle(Brushes.Black, r.x, r.y, r.width, r.height)
                    Next
                End Using
            End Using
            Using bmp
                bmp.Save(path, Imaging.ImageFormat.Tiff)
            End Using
        End Sub
    End Class

End Namespace
