''' <summary>
''' Tag group record whose constructor copies the id, description, sort field and add-filter flag,
''' and always starts isLoaded as False.
''' </summary>
Public Class FredTagGroupInfo
    Public tagGroupId, tagGroupDescription, tagSortField As String
    Public includeTagInAddFilter As Boolean
    Public isLoaded As Boolean
    Public Sub New(id As String, description As String, sortField As String, includeInAddFilter As Boolean)
        tagGroupId = id
        tagGroupDescription = description
        tagSortField = sortField
        includeTagInAddFilter = includeInAddFilter
        isLoaded = False
    End Sub

End Class
