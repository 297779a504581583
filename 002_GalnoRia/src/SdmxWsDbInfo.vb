Imports System.Xml.Linq

Public Class SdmxWSDatasetInfo
    'The purpose of this class is to hold info corresponding to an sdmx dataset
    Public location As Long = -1
    ''' <summary>
    ''' location and parent both default to -1 rather than 0.
    ''' </summary>
    Public parent As Integer = -1
    Public description As String
    Public xml_element As XElement
    Public link As String
    Public agencyID As String
    ''' <summary>
    ''' keyfamilyID defaults to "" rather than Nothing, unlike the other strings.
    ''' </summary>
    Public keyfamilyID As String = ""
    Public version As String

    Public Sub New()
    End Sub
End Class

Public Class SdmxWSSeriesInfo
    Public location As Long = -1
    Public parent As Integer = -1
    Public seriesId As String
    Public seriesDescr As String
    Public seriesName As String
    Public seriesFreq As String
    Public startText As String
    Public endText As String
    ''' <summary>
    ''' Left unassigned, lastUpdate holds Date.MinValue, since a Date cannot be Nothing.
    ''' </summary>
    Public lastUpdate As Date

End Class
