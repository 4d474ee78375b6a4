''' <summary>
''' The shared helpers of HasForum (GetRandomNumber, GetServerGateTime, ValidEmail and
''' StructureResult), with the one BelveTec adds for its routes.
''' </summary>
Public Class BelveTec
    Inherits ClassHasForum.HasForum

    ''' <summary>
    ''' Undoes the route rule that wrote each space of a heading as a dash: "Help-Desk" gives
    ''' "Help Desk".
    ''' </summary>
    Public Shared Function ConvertDass2Space(ByVal value As String) As String
        Return Replace(value, "-", " ")
    End Function

End Class
