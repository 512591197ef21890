' Gives the kind of input for a parameter: plain, an interval, or a combo list.
Namespace Business.Parameters

    Public Enum Type
        None
        Interval
        Combo
    End Enum
End Namespace
