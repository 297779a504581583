Option Explicit On

Imports System
Imports System.Windows.Forms


Namespace FindReplace
    ''' <summary>
    ''' Event data for a search: the source control, the text sought and a position, all fixed when
    ''' the object is built.
    ''' </summary>
    Public Class FindReplaceEventArgs
        Inherits System.EventArgs
        Private intPosition As Integer
        Private strFindWhat As String
        Private ctrlSource As Control
        Public ReadOnly Property Position() As Integer
            Get
                Return intPosition
            End Get
        End Property
        ''' <summary> 
        '''  Represents the text that the user is searching for. 
        ''' </summary>
        ''' <returns>
        ''' A string containing the find text.
        ''' </returns>
        Public ReadOnly Property FindWhat() As String
            Get
                Return strFindWhat
            End Get
        End Property
        ''' <summary> 
        ''' The control that initiated the search. 
        ''' </summary>
        ''' <returns>
        ''' The control that initiated the search.
        ''' </returns>
        Public ReadOnly Property Control() As Control
            Get
                Return ctrlSource
            End Get
        End Property

        ''' <summary>
        ''' Friend, so only this assembly creates instances; with no setters, the values never
        ''' change afterward.
        ''' </summary>
        Friend Sub New(ByVal ControlIn As Control, ByVal findWhatIn As String, ByVal PositionIn As Integer)
            ctrlSource = ControlIn
            strFindWhat = findWhatIn
            intPosition = PositionIn
        End Sub
    End Class

End Namespace
