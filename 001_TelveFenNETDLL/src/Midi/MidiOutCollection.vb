Namespace Midi

''' <summary>
''' Collection of MidiOut.
''' </summary>
''' <remarks></remarks>
Public Class MidiOutCollection
    Inherits ItemBaseCollection(Of MidiOut)

    ''' <summary>
    ''' The parameterless form leaves naming to the base collection.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

End Class
End Namespace
