''' <summary>
''' Holds a provider's code and name as two public strings, with no behavior.
''' </summary>
Public Class provider_object
    Public provider_code, provider_name As String
End Class
