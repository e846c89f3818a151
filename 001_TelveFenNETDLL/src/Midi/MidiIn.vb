Imports System.Security.Permissions
Imports TelveFenNET_DLL.ItemBase
Imports TelveFenNET_Midi

Namespace Actionners.Midi
''' <summary>
''' Interface class for MIDI input.
''' </summary>
''' <remarks></remarks>
Public Class MidiIn
    Inherits ItemBase

    ''' <summary>
    ''' Raised when connected. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Event Connected As EventHandler(Of MidiConnectedEventArgs)
    ''' <summary>
    ''' Raised when a connection error occurs.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ConnectionError As EventHandler(Of MidiErrorEventArgs)
    ''' <summary>
    ''' Raised when the current connection is disconnected.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event Disconnected As EventHandler(Of MidiDisconnectedEventArgs)
    ''' <summary>
    ''' Raised when a MIDI note is received.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event NoteReceived As EventHandler(Of MidiNoteReceivedEventArgs)
    ''' <summary>
    ''' Raised when a received message can't be processed.
    ''' </summary>
    Public Event MidiError As EventHandler(Of MidiErrorEventArgs)


    ''' <summary>
    ''' The API MIDI port.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents MidiPort As TelveFenNET_Midi.MidiIn

    ''' <summary>
    ''' Initializes the library.
    ''' </summary>
    ''' <returns>An interface clas for MIDI input.</returns>
    ''' <remarks></remarks>
    <EnvironmentPermissionAttribute(SecurityAction.LinkDemand, Unrestricted:=True)> _
    Public Sub New()
        ' Creates the port object only; no port is connected until Connect is called.
        Me.MidiPort = New TelveFenNET_Midi.MidiIn()
    End Sub
    ''' <summary>
    ''' Creates an object for a specified MIDI input port.
    ''' </summary>
    ''' <param name="name">Name of the port.</param>
    ''' <returns>An interface clas for MIDI input.</returns>
    ''' <remarks></remarks>
    <EnvironmentPermissionAttribute(SecurityAction.LinkDemand, Unrestricted:=True)> _
    Public Sub New(ByVal name As String)
        Me.MidiPort = New TelveFenNET_Midi.MidiIn()
        ' Connects during construction, before a caller can attach handlers, so ConnectionError
        ' and Connected raised here reach no caller handler.
        Me.Connect(name)
    End Sub
    ''' <summary>
    ''' Returns an array containing the available MIDI input ports.
    ''' </summary>
    ''' <returns>An array containing the available MIDI input ports.</returns>
    ''' <remarks></remarks>
    Public Shared Function ListPorts() As MidiPortInformationCollection
        Dim PortInformationCollection As New MidiPortInformationCollection("Midi Ports In")

        PortInformationCollection.Clear()

        ' Adds one entry per name from the port library. A new collection is built on each call,
        ' and it is empty when no ports exist.
        For Each port As String In TelveFenNET_Midi.MidiIn.ListPorts
            PortInformationCollection.Add(New MidiPortInformation(port))
        Next

        Return (PortInformationCollection)

    End Function
    ''' <summary>
    ''' Connects the object to a MIDI input port. 
    ''' </summary>
    ''' <param name="name">Name of the port.</param>
    ''' <remarks></remarks>
    <EnvironmentPermissionAttribute(SecurityAction.LinkDemand, Unrestricted:=True)> _
    Public Sub Connect(ByVal name As String)
        ' Port exceptions are not rethrown. They are raised as ConnectionError, with the original
        ' exception as InnerException.
        Try
            Me.MidiPort.Connect(name)
        Catch ex As Exception
            RaiseEvent ConnectionError(Me, New MidiErrorEventArgs(name, New MidiConnectionErrorException("Unable to connect MidiIn.", ex)))
        End Try

        ' Reached whether or not the connect succeeded; IsConnected reports the real state.
        Me.Name = name

        RaiseEvent Connected(Me, New MidiConnectedEventArgs(name))

    End Sub
    ''' <summary>
    ''' Closes connection to the port.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        If Me.IsConnected Then
            ' The Disconnected event carries the port name. Nothing is raised when no port is
            ' connected.
            Dim Temp As String = Name
            Me.MidiPort.Close()

            RaiseEvent Disconnected(Me, New MidiDisconnectedEventArgs(Temp))
        End If
    End Sub

    ''' <summary>
    ''' Waits for messages and raises events when needed.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReceiveNote(ByVal sender As Object, ByVal e As TelveFenNET_Midi.MidiMessageEventArgs) Handles MidiPort.MidiMessage

        ' One MidiNote is built per message, timestamped when it is created here.
        Try
            RaiseEvent NoteReceived(Me, New MidiNoteReceivedEventArgs(New MidiNote(e.MidiMessage)))
        Catch ex As Exception
            RaiseEvent MidiError(Me, New MidiErrorEventArgs(Name, ex))
        End Try

    End Sub
    ''' <summary>
    ''' Indicates if a MIDI port has been successfully connected.
    ''' </summary>
    ''' <value>True if connected.</value>
    ''' <returns>True if connected.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return (Me.MidiPort.IsConnected)
        End Get
    End Property

End Class
End Namespace
