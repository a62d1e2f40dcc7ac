' Stand-in for Atalasoft's TiffEncoder and TiffCompression (Atalasoft.Imaging.Codec, from a commercial
' imaging SDK that no registry serves): only what ProcessByteImage calls, the constructor; it encodes nothing.
Namespace Global.Atalasoft.Imaging.Codec

    Public Enum TiffCompression
        [Default]
    End Enum

    Public Class TiffEncoder
        Public Sub New(compression As TiffCompression)
        End Sub
    End Class

End Namespace
