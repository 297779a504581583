''' <summary>
''' Seven SDMX resource kinds; Dataflow is zero, the default value.
''' </summary>
Public Enum SDMXResourceType
    Dataflow
    DSD
    Dataset
    CodeList
    Constraints
    Categorisation
    CategoryScheme
End Enum
