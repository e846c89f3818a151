' Named collection of composants that refuses duplicate names and composants already held by
' another parent. It disposes its members when disposed and writes itself through the shared XML
' helper. Incoming MIDI notes are forwarded to the base two-argument dispatch, with this
' collection as the first argument.
Imports System.Xml.Serialization
Imports System.Xml

Namespace Actionners
    <Serializable()> _
Public Class ComposantCollection
    Inherits ItemBaseCollection(Of Composant)

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' Pour détecter des appels redondants
    Public Sub New()
        Me.New("(ComposantCollection)")
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    ''' <summary>
    ''' A duplicate name throws first. A composant whose Parent is already this collection also
    ''' counts as a duplicate. One owned by another collection must be removed there before it can
    ''' be added here.
    ''' </summary>
    Public Overloads Sub Add(ByVal newComp As Composant)
        If Me.Contains(newComp.Name) Then
            Throw New ComposantNameAlreadyExistException(newComp)
        Else
            If newComp.Parent Is Nothing Then
                MyBase.Add(newComp)
            ElseIf newComp.Parent.Equals(Me) Then
                Throw New ComposantNameAlreadyExistException(newComp)
            Else
                Throw New Exception("This composant is used in an another collection, please remove it before")
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                For Each comp As Composant In Me
                    comp.Dispose()
                Next
            End If
        End If
        ' The flag is set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

#End Region

    Public Overrides Sub WriteXml(ByVal writer As XmlWriter)
        Dim parameters As New Dictionary(Of String, Object)
        parameters.Add("Enabled", Me.InternalEnabled)
        XMLHelper.Serializer.CollectionsWriteXml(Me, "", writer, New String() {}, parameters)
    End Sub

    ''' <summary>
    ''' Send a midi note to the components
    ''' </summary>
    Public Overloads Sub SendMidiNoteIn(ByVal Note As Midi.MidiNote)
        SendMidiNoteIn(Me, Note)
    End Sub

End Class
End Namespace
