' Immutable event data pairing the MIDI note behind a composant change with an integer delta; both
' are fixed at construction and only read afterwards.
Imports TelveFenNET_DLL.Midi

Namespace Actionners
Public Class ComposantChangeEventArgs
    Inherits EventArgs

    Private _newNote As MidiNote
    Private _DeltaValue As Integer

    Public Sub New(ByVal newNote As MidiNote, ByVal DeltaValue As Integer)
        _newNote = newNote
        _DeltaValue = DeltaValue
    End Sub

    Public ReadOnly Property NewNote() As MidiNote
        Get
            Return _newNote
        End Get
    End Property

    Public ReadOnly Property DeltaValue() As Integer
        Get
            Return _DeltaValue
        End Get
    End Property
End Class
End Namespace
