' Lists the anchor corners for placing a table and where its title row sits.
Partial Public Class TableClass

    Public Enum CornerLocation
        UpperLeft = 0
        UpperRight = 1
        LowerLeft = 2
        LowerRight = 3
    End Enum

    Public Enum TitleRowOpt
        None = 0
        Below = 1
        Above = 2
    End Enum
End Class
