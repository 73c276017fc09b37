Imports Objects

Public Class _artwork

    Public Shared Function GetArtwork(id As String) As Artwork
        Dim r As New Artwork
        ' Single quotes in id are doubled, keeping it inside one SQL string literal.
        r.Image = DataAccess.ReadData("SELECT file_stream FROM GraphicDesign where stream_id='" & Replace(id, "'", "''") & "'")
        Return r
    End Function
End Class
