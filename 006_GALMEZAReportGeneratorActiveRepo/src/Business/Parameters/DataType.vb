' Lists parameter value types with explicit, non-sequential numbers, from BooleanType 0 up to
' StringType 4.
Namespace Business.Parameters

    Public Enum DataType
        StringType = 4
        BooleanType = 0
        IntegerType = 3
        DoubleType = 2
        DateType = 1
    End Enum
End Namespace
