' Provides reflection helpers that list a type's base-class chain and test an attribute collection
' for one exact attribute type.
Imports System.ComponentModel
Imports System.Reflection

Public Module Helper

#Region " GetAllType "

    Public Function GetAllType(ByVal type As System.Type) As Generic.List(Of System.Type)
        Dim FullTypeList As New Generic.List(Of System.Type)

        Dim currentType As Type = type
        ' The loop stops at the type whose BaseType is Nothing, so System.Object is never added.
        ' For String the list holds only String, and for Object it is empty.
        Do Until currentType.BaseType Is Nothing
            FullTypeList.Add(currentType)
            currentType = currentType.BaseType
        Loop

        Return FullTypeList
    End Function

    Public Function ContainsAttributes(ByVal AttribCol As System.ComponentModel.AttributeCollection, ByVal AttributeType As Type) As Boolean

        For Each attrib As Attribute In AttribCol
            ' Compares exact types only, so an attribute that derives from AttributeType does not
            ' match.
            If attrib.GetType.Equals(AttributeType) Then Return True
        Next

        Return False
    End Function

#End Region

End Module
