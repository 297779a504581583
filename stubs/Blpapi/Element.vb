' Stand-in for the terminal API's data types (Bloomberglp.Blpapi Name, Datetime, CorrelationID and
' Element), written from the calls 003_ElleZa makes. An Element is a named value, a sequence of
' named children, or an array of values or elements.
Namespace Bloomberglp.Blpapi

    Public Class Name
        Private ReadOnly text As String
        Public Sub New(s As String)
            text = s
        End Sub
        Public Overrides Function ToString() As String
            Return text
        End Function
    End Class

    Public Class Datetime
        Private ReadOnly value As Date
        Public Sub New(d As Date)
            value = d
        End Sub
        Public Function ToSystemDateTime() As Date
            Return value
        End Function
        Public Overrides Function ToString() As String
            Return value.ToString(If(value.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss"), CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Carries no value in this stub, unlike the API's CorrelationID, which wraps an integer or an
    ''' object given to its constructor.
    ''' </summary>
    Public Class CorrelationID
    End Class

    Public Class Element
        Private ReadOnly elementName As Name
        Private scalar As Object
        Private ReadOnly children As New List(Of Element)
        Private ReadOnly items As New List(Of Object)

        Friend Sub New(name As String, Optional value As Object = Nothing)
            elementName = New Name(name)
            scalar = value
        End Sub

        Public ReadOnly Property Name As Name
            Get
                Return elementName
            End Get
        End Property

        ''' <summary>The i-th array item: an Element for arrays of elements, else the value.</summary>
        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return items(index)
            End Get
        End Property

        Public ReadOnly Property NumValues As Integer
            Get
                Return If(items.Count > 0 OrElse scalar Is Nothing, items.Count, 1)
            End Get
        End Property

        Public ReadOnly Property NumElements As Integer
            Get
                Return children.Count
            End Get
        End Property

        Friend Function Find(childName As String) As Element
            Return children.FirstOrDefault(Function(c) String.Equals(c.elementName.ToString, childName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function HasElement(childName As String) As Boolean
            Return Find(childName) IsNot Nothing
        End Function

        Public Function GetElement(childName As String) As Element
            Dim child = Find(childName)
            If child Is Nothing Then Throw New KeyNotFoundException("Element '" & elementName.ToString & "' has no element '" & childName & "'")
            Return child
        End Function

        Public Function GetElement(childName As Name) As Element
            Return GetElement(childName.ToString)
        End Function

        Public Function GetElement(index As Integer) As Element
            Return children(index)
        End Function

        Public Function GetElementAsString(childName As String) As String
            Return GetElement(childName).GetValueAsString()
        End Function

        Public Function GetElementAsInt32(childName As String) As Integer
            Return CInt(GetElement(childName).scalar)
        End Function

        Public Function GetValue() As Object
            Return scalar
        End Function

        Public Function GetValueAsElement(index As Integer) As Element
            Return DirectCast(items(index), Element)
        End Function

        Public Function GetValueAsDatetime() As Datetime
            Return DirectCast(scalar, Datetime)
        End Function

        Public Function GetValueAsTime() As Datetime
            Return DirectCast(scalar, Datetime)
        End Function

        Public Function GetValueAsFloat64() As Double
            Return Convert.ToDouble(scalar, CultureInfo.InvariantCulture)
        End Function

        Public Function GetValueAsString() As String
            If TypeOf scalar Is IFormattable Then Return DirectCast(scalar, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return If(scalar Is Nothing, "", scalar.ToString)
        End Function

        ''' <summary>
        ''' Any value is accepted here, on any element; the API checks that the element is an array
        ''' and that the value fits its type, and throws otherwise.
        ''' </summary>
        Public Sub AppendValue(value As Object)
            items.Add(value)
        End Sub

        Public Function AppendElement() As Element
            Dim child As New Element(elementName.ToString)
            items.Add(child)
            Return child
        End Function

        ''' <summary>Sets a child's value, adding the child when it is not there yet.</summary>
        Public Sub SetElement(childName As String, value As Object)
            ' Names need not belong to any schema here; the API throws for a name the element's
            ' definition lacks.
            Child(childName).scalar = value
        End Sub

        ' Builders and readers used by the stand-in itself.
        Friend Function Child(childName As String) As Element
            Dim found = Find(childName)
            If found Is Nothing Then
                found = New Element(childName)
                children.Add(found)
            End If
            Return found
        End Function

        Friend Function Add(childName As String, Optional value As Object = Nothing) As Element
            Dim added As New Element(childName, value)
            children.Add(added)
            Return added
        End Function

        Friend ReadOnly Property Values As List(Of Object)
            Get
                Return items
            End Get
        End Property

        ''' <summary>A child's value as text, or Nothing when the child is absent.</summary>
        Friend Function Text(childName As String) As String
            Dim found = Find(childName)
            Return If(found Is Nothing OrElse found.scalar Is Nothing, Nothing, found.GetValueAsString())
        End Function
    End Class

End Namespace
