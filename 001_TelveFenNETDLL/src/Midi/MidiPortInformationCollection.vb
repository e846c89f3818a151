' Collection of port descriptions, such as the list returned by MidiIn.ListPorts.
Namespace Actionners.Midi
''' <summary>
''' Collection of midi port information class.
''' </summary>
''' <remarks></remarks>
Public Class MidiPortInformationCollection
    Inherits ItemBaseCollection(Of MidiPortInformation)

    Public Sub New()
        MyBase.New("(MidiPortInformationCollection)")
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Overrides Function Clone() As Object
        Dim cloned As New MidiPortInformationCollection()
        ' Holding SyncRoot keeps the source from changing while it is copied.
        SyncLock SyncRoot
            MyBase.CloneDataTo(cloned)
            For Each port As MidiPortInformation In Me
                ' Adds a new item with each port's name instead of reusing the original instance.
                cloned.Add(New MidiPortInformation(port.Name))
            Next
        End SyncLock
        Return cloned
    End Function

End Class
End Namespace
