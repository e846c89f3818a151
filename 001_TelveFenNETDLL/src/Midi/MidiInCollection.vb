' Named collection of MidiIn objects, with all behaviour inherited from ItemBaseCollection.
Namespace Midi
    ''' <summary>
    ''' Midi In Collection
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiInCollection
    Inherits ItemBaseCollection(Of MidiIn)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub


End Class
End Namespace
