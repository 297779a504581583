''' <summary>
''' Three case-conversion choices; None is zero, so an unset value equals None.
''' </summary>
Public Enum DataSourceCaseConvert
    None
    Lower
    Upper
End Enum
