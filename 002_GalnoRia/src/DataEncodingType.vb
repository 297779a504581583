''' <summary>
''' Three encoding choices; None is zero, so an unset value equals None.
''' </summary>
Public Enum DataEncodingType
    None
    Gzip
    Deflate
End Enum
