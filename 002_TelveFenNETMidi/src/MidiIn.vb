''' <summary>
''' A MIDI input port, opened by its name, over MIDIModule's winmm calls.
''' </summary>
Public Class MidiIn

    Private WithEvents Port As New MIDIModule.MidiInputPortType

    Public Event MidiMessage As EventHandler(Of MidiMessageEventArgs)

    Public Shared Function ListPorts() As String()
        ' With no input devices the bound is -1, giving an empty array.
        Dim names(API.NumInDevices() - 1) As String
        For i As Integer = 0 To names.Length - 1
            names(i) = MidiInputPortType.GetDevCaps(i).Label
        Next
        Return names
    End Function

    Public Sub Connect(ByVal name As String)
        ' Closing first releases any port already open, so Connect also reconnects.
        Close()
        ' The match is exact and case-sensitive; if two ports share a label, the first index wins.
        Dim id As Integer = Array.IndexOf(ListPorts(), name)
        If id < 0 Then Throw New ArgumentException("MIDI input port '" & name & "' not found.")
        Dim result As Integer = Port.Open(id)
        If result <> 0 Then
            ' Resetting the handle makes IsConnected report False after a failed open.
            Port.DeviceHandle = 0
            ' Only the text before the first null character is kept.
            Throw New InvalidOperationException(Port.GetErrorText(result).Split(ChrW(0))(0))
        End If
        Port.StartRecording()
    End Sub

    Public Sub Close()
        Port.StopRecording()
        Port.Close()
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return Port.DeviceHandle <> 0
        End Get
    End Property

    Private Sub Port_MidiMsgArrived(ByVal msg As Integer, ByVal timestamp As Integer) Handles Port.MidiMsgArrived
        RaiseEvent MidiMessage(Me, New MidiMessageEventArgs(msg))
    End Sub

End Class
