''' <summary>
''' A MIDI output port, opened by its name, over MIDIModule's winmm calls.
''' </summary>
Public Class MidiOut

    Private Port As New MIDIModule.MIDIOutputPortType

    Public Shared Function ListPorts() As String()
        ' Sizing the array from the device count leaves it empty when there are no output devices,
        ' and index i is the device id passed to GetDevCaps.
        Dim names(API.NumOutDevices() - 1) As String
        For i As Integer = 0 To names.Length - 1
            names(i) = MIDIOutputPortType.GetDevCaps(i).Label
        Next
        Return names
    End Function

    Public Sub Connect(ByVal name As String)
        ' Closing first means a second Connect releases the port it held before.
        Close()
        ' The position in ListPorts is the device id; with duplicate names the first match wins.
        Dim id As Integer = Array.IndexOf(ListPorts(), name)
        If id < 0 Then Throw New ArgumentException("MIDI output port '" & name & "' not found.")
        Dim result As Integer = Port.Open(id)
        If result <> 0 Then
            ' Clearing the handle keeps IsConnected False after a failed open.
            Port.DeviceHandle = 0
            ' The error text is cut at its first NUL character.
            Throw New InvalidOperationException(Port.GetErrorText(result).Split(ChrW(0))(0))
        End If
    End Sub

    Public Sub Close()
        Port.Close()
    End Sub

    Public Sub SendMsg(ByVal msg As Integer)
        Port.SendMsg(msg)
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return Port.DeviceHandle <> 0
        End Get
    End Property

End Class
