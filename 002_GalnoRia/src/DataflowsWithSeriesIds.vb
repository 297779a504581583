''' <summary>
''' Two members; Unspecified is zero, so an unset value equals Unspecified.
''' </summary>
Public Enum DataflowsWithSeriesIds
    Unspecified
    SERIES_BDM
End Enum
