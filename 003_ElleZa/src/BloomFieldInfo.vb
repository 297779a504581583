' Holds one field's metadata in public fields that callers fill in; it has no methods.
Imports Bloomberglp.Blpapi


Public Class BloomFieldInfo

    ''' <summary>
    ''' Starts False and stays False unless a caller sets it.
    ''' </summary>
    Public isValid As Boolean = False
	Public mnemonic As String
	Public dataType As String
	Public ftype As String
    Public description As String
    Public documentation As String
    ''' <summary>
    ''' Declared with no As clause, so its type is Object.
    ''' </summary>
    Public categoryList
    Public overrideList As String()
End Class
