' Stand-in for the maker's data-access library RALNETEC.DataAccess: shared enums.
Public Class clsEnums

    ''' <summary>
    ''' The state of a record that a caller asks for.
    ''' </summary>
    Public Enum enStatusFlag
        All = -1
        InActive = 0
        Active = 1
    End Enum

End Class
