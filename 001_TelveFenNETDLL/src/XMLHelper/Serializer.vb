Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Xml
Imports System.Xml.Serialization

Namespace XMLHelper
    Public Module Serializer

        ''' <summary>
        ''' Write in the writer the Xml corresponding to the designated obj
        ''' </summary>
        ''' <param name="obj">Should be serializable Object, with default propertyGrid enabled</param>
        Public Sub PropertiesWriteXml(obj As Object, writer As XmlWriter)
            PropertiesWriteXml(obj, writer, New String() {}, New Dictionary(Of String, Object))
        End Sub

        ''' <summary>
        ''' Write in the writer the Xml corresponding to the designated obj
        ''' </summary>
        ''' <param name="obj">Should be serializable Object, with default propertyGrid enabled</param>
        ''' <param name="propNameToExclude">Array of property name to exclude</param>
        Public Sub PropertiesWriteXml(obj As Object, writer As XmlWriter, propNameToExclude As String())
            PropertiesWriteXml(obj, writer, propNameToExclude, New Dictionary(Of String, Object))
        End Sub

        ''' <summary>
        ''' Write in the writer the Xml corresponding to the designated obj
        ''' </summary>
        ''' <param name="obj">Should be serializable Object, with default propertyGrid enabled</param>
        ''' <param name="propToReplace">
        ''' A dictionnary containing Key(string) with the name of the property to be replaced 
        ''' Value(object) being the replacing value
        ''' </param>
        Public Sub PropertiesWriteXml(obj As Object, writer As XmlWriter, propNameToExclude As String(), propToReplace As Dictionary(Of String, Object))

            Dim toexlude As Boolean

            With writer

                ' Each property becomes an XML attribute, so the writer must have an open
                ' start element that has no child content yet.
                For Each Prop As PropertyDescriptor In TypeDescriptor.GetProperties(obj)

                    toexlude = False
                    ' A property is skipped when its name equals any entry in the exclusion
                    ' list.
                    For Each s As String In propNameToExclude
                        If s = Prop.Name Then
                            toexlude = True
                            Exit For
                        End If
                    Next

                    If Not toexlude Then

                        If Prop.Attributes.Contains(New XmlIgnoreAttribute) Then
                            Continue For
                        End If

                        If propToReplace.ContainsKey(Prop.Name) Then

                            ' The replacement value goes through the same filters as the real
                            ' value, so it is dropped if the property is read-only or its type
                            ' is not serializable.
                            PropertyWriteXml(Prop, propToReplace(Prop.Name), writer)

                        Else

                            PropertyWriteXml(Prop, Prop.GetValue(obj), writer)

                        End If

                    End If

                Next

            End With

        End Sub


        ''' <summary>
        ''' Write in the writer the Xml corresponding to the designated Property
        ''' </summary>
        ''' <param name="prop">PropertyDescriptor to convert</param>
        ''' <param name="value">PropertyDescriptor Value to convert</param>
        ''' <param name="writer">XmlWriter tu be updated</param>
        Public Sub PropertyWriteXml(prop As PropertyDescriptor, value As Object, writer As XmlWriter)

            With writer

                ' Only writable properties whose type is serializable are written.
                If prop.PropertyType.IsSerializable And Not prop.IsReadOnly Then

                    Dim propName As String = prop.Name

                    ' Properties marked XmlArray are left out because they hold collections,
                    ' which are written as child elements rather than attributes.
                    If Not prop.Attributes.Contains(New XmlIgnoreAttribute) And Not prop.Attributes.Contains(New XmlArrayAttribute) Then

                        Dim def As DefaultValueAttribute = CType(prop.Attributes(GetType(DefaultValueAttribute)), DefaultValueAttribute)

                        If def Is Nothing Then
                            If value Is Nothing Then
                                ' Nothing is written as the text "[Nothing]" so that it can be
                                ' told apart from an empty string.
                                .WriteAttributeString(propName, "[Nothing]")
                            Else
                                .WriteAttributeString(propName, value.ToString)
                            End If

                        Else
                            ' The default and the value are compared by their ToString text.
                            ' For example, a default of 0 and a value of 0 both give "0", so
                            ' no attribute is written.
                            Dim defText As String = If(def.Value Is Nothing, Nothing, def.Value.ToString())
                            Dim valueText As String = If(value Is Nothing, Nothing, value.ToString)
                            If Not String.Equals(defText, valueText) Then

                                If value Is Nothing Then
                                    .WriteAttributeString(propName, "[Nothing]")
                                Else
                                    .WriteAttributeString(propName, value.ToString)
                                End If

                            End If
                        End If

                    End If

                End If

            End With

        End Sub


        ''' <summary>
        ''' Write in a XmlWriter the content of a collection
        ''' </summary>
        ''' <param name="col">Should be serializable and declared with Xml Attributes</param>
        ''' <param name="name">Set the collection tag name, can be null</param>
        ''' <param name="writer">
        ''' Should be defined this way:
        ''' Dim writer As XmlWriter = XmlWriter.Create(MyFile, xmlSettings)
        ''' </param>
        Public Sub CollectionsWriteXml(col As IEnumerable, name As String, writer As XmlWriter)
            CollectionsWriteXml(col, name, writer, New String() {}, New Dictionary(Of String, Object))
        End Sub


        ''' <summary>
        ''' Write in a XmlWriter the content of a collection
        ''' </summary>
        ''' <param name="col">Should be serializable and declared with Xml Attributes</param>
        ''' <param name="name">Set the collection tag name, can be null</param>
        ''' <param name="writer">
        ''' Should be defined this way:
        ''' Dim writer As XmlWriter = XmlWriter.Create(MyFile, xmlSettings)
        ''' </param>
        ''' <param name="propNameToExclude">Array of property name to exclude</param>
        Public Sub CollectionsWriteXml(col As IEnumerable, name As String, writer As XmlWriter, propNameToExclude As String())
            CollectionsWriteXml(col, name, writer, propNameToExclude, New Dictionary(Of String, Object))
        End Sub


        ''' <summary>
        ''' Write in a XmlWriter the content of a collection
        ''' </summary>
        ''' <param name="col">Should be serializable and declared with Xml Attributes</param>
        ''' <param name="name">Set the collection tag name, can be null</param>
        ''' <param name="writer">
        ''' Should be defined this way:
        ''' Dim writer As XmlWriter = XmlWriter.Create(MyFile, xmlSettings)
        ''' </param>
        ''' <param name="propToReplace">
        ''' A dictionnary containing Key(string) with the name of the Item property to be replaced 
        ''' Value(object) being the replacing value
        ''' </param>
        Public Sub CollectionsWriteXml(col As IEnumerable, name As String, writer As XmlWriter, propNameToExclude As String(), propToReplace As Dictionary(Of String, Object))

            With writer

                ' When the name is empty, the collection's own properties land as attributes
                ' on whatever element is already open.
                If Not String.IsNullOrEmpty(name) Then .WriteStartElement(name)

                ' The collection's attributes must be written before the items, because the
                ' writer cannot add attributes once child elements are written.
                PropertiesWriteXml(col, writer, propNameToExclude, propToReplace)

                Dim tmp As Object

                For Each tmp In col

                    ' A serializer is built from each item's runtime type, so derived items
                    ' keep their own members. A Nothing item throws at GetType.
                    Dim serializer As New XmlSerializer(tmp.GetType)

                    serializer.Serialize(writer, tmp)

                Next

                If Not String.IsNullOrEmpty(name) Then .WriteEndElement()

            End With

        End Sub

    End Module

End Namespace
