' Describes one item of an ItemBaseCollection as a read-only property named by its position and
' filed under the "Items" category. Each instance keeps the collection and an index. Every getter
' reads the item at that index when it is called, so the index must stay in range while the
' descriptor is in use. GetValue returns the item itself, while SetValue and ResetValue change
' nothing.
Imports System
Imports System.ComponentModel


''' <summary>
''' PropertyDescriptor To find Property from Index in ItemBaseCollection
''' </summary>
''' <typeparam name="T">Should be an Implementation of ItemBase</typeparam>
Public Class ItemBasePropertyDescriptor(Of T As ItemBase)
    Inherits System.ComponentModel.PropertyDescriptor

    Dim collection As ItemBaseCollection(Of T) = Nothing
    Dim index As Integer = -1

    Public Sub New(ByVal coll As System.Collections.IEnumerable, ByVal idx As Integer)
        MyBase.New("#" & idx.ToString, Nothing)
        ' coll must really be an ItemBaseCollection(Of T), or the implicit conversion from
        ' IEnumerable fails at run time.
        collection = coll
        index = idx
    End Sub

    Public Overrides ReadOnly Property Attributes() As System.ComponentModel.AttributeCollection
        Get
            Return New AttributeCollection(New Attribute() {New CategoryAttribute("Items")})
        End Get
    End Property


    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        ' Return true if resetting the component changes its value.
        Return True
    End Function


    Public Overrides ReadOnly Property ComponentType() As Type
        Get
            Return collection.GetType
        End Get
    End Property


    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Dim tmp As String = ""
            ' Builds one more zero than the count has digits, so any index up to the count can be
            ' left-padded.
            For i As Integer = 0 To collection.Count.ToString.Length
                tmp &= "0"
            Next

            Dim result As String = tmp & index.ToString

            ' Keeps as many right-hand digits as the count has: with 12 items and index 5, "0005"
            ' becomes "05", giving "#05 - 'name'".
            tmp = Right(result, collection.Count.ToString.Length)

            Return "#" & tmp & " - '" & collection(index).Name & "'"

        End Get
    End Property


    Public Overrides ReadOnly Property Description() As String
        Get
            Return "[" & collection(index).Name & "]"
        End Get
    End Property


    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return collection(index)
    End Function


    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overrides ReadOnly Property Name() As String
        Get
            Return "#" & index.ToString
        End Get
    End Property


    Public Overrides ReadOnly Property PropertyType() As System.Type
        Get
            ' Uses the item's own runtime type rather than T.
            Return collection(index).GetType
        End Get
    End Property


    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub


    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return True
    End Function


    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
    End Sub

End Class
