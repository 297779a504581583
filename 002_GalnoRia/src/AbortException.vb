''' <summary>
''' Exception subclass with no members of its own, so callers can catch it by type alone.
''' </summary>
Public Class AbortException
    Inherits Exception
End Class
