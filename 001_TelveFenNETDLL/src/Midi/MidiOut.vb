' Wraps a TelveFenNET_Midi.MidiOut port as an ItemBase. ListPorts turns the port names into
' MidiPortInformation entries, Connect opens a port by name and takes that name as the item name,
' SendNote writes a note's bytes, and Close shuts the port. Connection changes are reported
' through the Connected, ConnectionError and Disconnected events.
Namespace Actionners.Midi

Public Class MidiOut
    Inherits TelveFenNET_DLL.ItemBase

    Private WithEvents MidiPort As TelveFenNET_Midi.MidiOut

    <Security.Permissions.EnvironmentPermission(Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
    Public Shared Function ListPorts() As MidiPortInformationCollection
        Dim col As New MidiPortInformationCollection("Midi Ports Out")
        col.Clear()
        ' One MidiPortInformation entry is added per port name the underlying library lists, in
        ' that order.
        For Each x As String In TelveFenNET_Midi.MidiOut.ListPorts
            col.Add(New MidiPortInformation(x))
        Next
        Return col
    End Function

    <Security.Permissions.EnvironmentPermission(Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
    Sub New()
        MidiPort = New TelveFenNET_Midi.MidiOut
    End Sub

    <Security.Permissions.EnvironmentPermission(Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
    Sub New(ByVal name As String)
        MidiPort = New TelveFenNET_Midi.MidiOut
        Connect(name)
    End Sub


    Public Event Connected As EventHandler(Of MidiConnectedEventArgs)

    Public Event ConnectionError As EventHandler(Of MidiErrorEventArgs)

    Public Event Disconnected As EventHandler(Of MidiDisconnectedEventArgs)


    <Security.Permissions.EnvironmentPermission(Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
    Public Sub Connect(ByVal name As String)
        Dim ex As Exception
        Try
            MidiPort.Connect(name)
        Catch ex
            RaiseEvent ConnectionError(Me, New MidiErrorEventArgs(name, New MidiConnectionErrorException("Unable to connect MidiOut.", ex)))
        End Try
        Me.Name = name
        RaiseEvent Connected(Me, New MidiConnectedEventArgs(name))
    End Sub

    Public Sub Close()
        If IsConnected Then
            ' The name is read before closing so the Disconnected event can report which port was
            ' shut.
            Dim n As String = Name
            MidiPort.Close()
            RaiseEvent Disconnected(Me, New MidiDisconnectedEventArgs(n))
        End If
    End Sub

    Public Sub SendNote(ByVal note As MidiNote)
        ' A Nothing note is ignored; otherwise the bytes sent come from the note's GetDataToSend.
        If Not note Is Nothing Then
            MidiPort.SendMsg(note.GetDataToSend)
        End If
    End Sub


    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return MidiPort.IsConnected
        End Get
    End Property

End Class

End Namespace
