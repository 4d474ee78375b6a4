Public Class Image

    ''' <summary>
    ''' A picture of table_image as the blog and member readers hand it on.
    ''' </summary>
    Public Structure StructureImage
        Dim ImageId As String
        Dim ImageFileName As String
    End Structure

End Class
