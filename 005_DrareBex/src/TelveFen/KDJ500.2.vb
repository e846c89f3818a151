' Connects the KDJ500 controller to its device and attaches event handlers to two trees of
' composants, the real ones and the virtual ones. Real output LEDs that reach their maximum or
' minimum call SetLedState directly, with the composant's Name parsed as a KDJLedType member to
' get the LED byte. Virtual composant events all pass through SendMsg, which sends the event's
' MIDI note out, mirrors virtual LEDs onto the LED named by the linked composant and reports a
' readable status line through SendMessage. Connect opens and configures the device step by step,
' and the Connected event attaches both handler sets. Disconnecting, or a plug state of Source,
' detaches them, and the four blink timers run only between a successful Connect and a
' disconnection.
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Types
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Screens

Namespace TelveFen
Partial Public Class KDJ500
    Inherits TelveFenNET_DLL.Controllers.Controller

    'Class déclarations

#Region "Init and Remove Handles Comps"

    ''' <summary>
    ''' Walks a composant tree depth first: every composant in the collection gets the seven real
    ''' handlers, then each child collection it enumerates is handled the same way, so nested
    ''' composants at any depth are covered. It has no guard of its own, so calling it twice on the
    ''' same tree attaches every handler twice and each event would then run twice.
    ''' </summary>
    Private Sub InitHandlesRealComposants(ByVal comps As ComposantCollection)
        For Each c As Composant In comps
            'Add Handle (Handles Changes)
            AddHandler c.MaxValueEvent, AddressOf RealComposantOnMax
            AddHandler c.MinValueEvent, AddressOf RealComposantOnMin
            AddHandler c.Start, AddressOf RealComposantOnStart
            AddHandler c.Change, AddressOf RealComposantOnChange
            AddHandler c.Up, AddressOf RealComposantOnUp
            AddHandler c.Down, AddressOf RealComposantOnDown
            AddHandler c.Stop, AddressOf RealComposantOnStop

            'Handles Childs
            For Each comp As ComposantCollection In c
                InitHandlesRealComposants(comp)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Removes the real handlers only when the flag says they were added, and clears the flag
    ''' before recursing so a second call, for instance from Disconnecting and then a Source plug
    ''' state, returns at once instead of walking the tree again.
    ''' </summary>
    Private Sub RemoveHandlesRealComposants()
        If Not _HandlesRealCompsAdded Then Return
        _HandlesRealCompsAdded = False

        RemoveHandlesRealComposants(RealComposants)
    End Sub

    ''' <summary>
    ''' Follows the same recursion as InitHandlesRealComposants; RemoveHandler with AddressOf the
    ''' same method detaches one matching delegate per event, so one removal pass undoes one add
    ''' pass.
    ''' </summary>
    Private Sub RemoveHandlesRealComposants(ByVal comps As ComposantCollection)
        For Each c As Composant In comps
            'Remove Handles
            RemoveHandler c.MaxValueEvent, AddressOf RealComposantOnMax
            RemoveHandler c.MinValueEvent, AddressOf RealComposantOnMin
            RemoveHandler c.Start, AddressOf RealComposantOnStart
            RemoveHandler c.Change, AddressOf RealComposantOnChange
            RemoveHandler c.Up, AddressOf RealComposantOnUp
            RemoveHandler c.Down, AddressOf RealComposantOnDown
            RemoveHandler c.Stop, AddressOf RealComposantOnStop

            'Remove Childs handles
            For Each comp As ComposantCollection In c
                RemoveHandlesRealComposants(comp)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets the flag before wiring so repeated calls add the virtual handlers only once;
    ''' RemoveHandlesVirtualComposants clears it again, which lets the next connection attach them
    ''' afresh.
    ''' </summary>
    Private Sub InitHandlesVirtualComposants()
        If _HandlesVirtualCompsAdded Then Return
        _HandlesVirtualCompsAdded = True

        InitHandlesVirtualComposants(VirtualComposants)
    End Sub

    ''' <summary>
    ''' Same depth-first walk as for real composants, attaching the virtual handlers, which all
    ''' forward to SendMsg.
    ''' </summary>
    Private Sub InitHandlesVirtualComposants(ByVal Comps As ComposantCollection)
        For Each c As Composant In Comps
            'Add Handle (Handles Changes)
            AddHandler c.MaxValueEvent, AddressOf VirtualComposantOnMax
            AddHandler c.MinValueEvent, AddressOf VirtualComposantOnMin
            AddHandler c.Start, AddressOf VirtualComposantOnStart
            AddHandler c.Change, AddressOf VirtualComposantOnChange
            AddHandler c.Up, AddressOf VirtualComposantOnUp
            AddHandler c.Down, AddressOf VirtualComposantOnDown
            AddHandler c.Stop, AddressOf VirtualComposantOnStop

            'Handles Childs
            For Each comp As ComposantCollection In c
                InitHandlesVirtualComposants(comp)
            Next
        Next
    End Sub

    Private Sub RemoveHandlesVirtualComposants()
        If Not _HandlesVirtualCompsAdded Then Return
        _HandlesVirtualCompsAdded = False

        RemoveHandlesVirtualComposants(VirtualComposants)
    End Sub

    Private Sub RemoveHandlesVirtualComposants(ByVal Comps As ComposantCollection)
        For Each c As Composant In Comps
            'Remove Handles
            RemoveHandler c.MaxValueEvent, AddressOf VirtualComposantOnMax
            RemoveHandler c.MinValueEvent, AddressOf VirtualComposantOnMin
            RemoveHandler c.Start, AddressOf VirtualComposantOnStart
            RemoveHandler c.Change, AddressOf VirtualComposantOnChange
            RemoveHandler c.Up, AddressOf VirtualComposantOnUp
            RemoveHandler c.Down, AddressOf VirtualComposantOnDown
            RemoveHandler c.Stop, AddressOf VirtualComposantOnStop

            'Remove Childs handles
            For Each comp As ComposantCollection In c
                RemoveHandlesVirtualComposants(comp)
            Next
        Next
    End Sub

#End Region

#Region "RealComposants"

    ''' <summary>
    ''' Only output composants of type Led react; the composant's Name must be exactly the name of a
    ''' KDJLedType member whose value fits in a byte, otherwise Enum.Parse or CByte throws inside
    ''' the event handler. Reaching the maximum switches the LED on.
    ''' </summary>
    Private Sub RealComposantOnMax(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        Dim c As Composant = CType(sender, Composant)
        If c.IsOutput Then
            Select Case c.Type
                Case Composant.ComposantType.Led
                    SetLedState(CByte([Enum].Parse(GetType(KDJLedType), CType(sender, Composant).Name)), True)
                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of RealComposantOnMax: reaching the minimum switches the named LED off.
    ''' </summary>
    Private Sub RealComposantOnMin(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        Dim c As Composant = CType(sender, Composant)
        If c.IsOutput Then
            Select Case c.Type
                Case Composant.ComposantType.Led
                    SetLedState(CByte([Enum].Parse(GetType(KDJLedType), CType(sender, Composant).Name)), False)
                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Start, Up, Down and Stop on real composants are attached but take no action.
    ''' </summary>
    Private Sub RealComposantOnStart(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
    End Sub

    ''' <summary>
    ''' An LED is switched only when the value lands exactly on a bound; with MinValue 0 and
    ''' MaxValue 127, a change to 127 turns it on, to 0 turns it off, and to 64 leaves the LED as it
    ''' was.
    ''' </summary>
    Private Sub RealComposantOnChange(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        Dim c As Composant = CType(sender, Composant)
        If c.IsOutput Then
            Select Case c.Type
                Case Composant.ComposantType.Led
                    If c.Value = c.MaxValue Then
                        SetLedState(CByte([Enum].Parse(GetType(KDJLedType), CType(sender, Composant).Name)), True)
                    Else
                        If c.Value = c.MinValue Then
                            SetLedState(CByte([Enum].Parse(GetType(KDJLedType), CType(sender, Composant).Name)), False)
                        End If
                    End If
                Case Else
            End Select
        End If
    End Sub

    Private Sub RealComposantOnUp(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
    End Sub

    Private Sub RealComposantOnDown(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
    End Sub

    Private Sub RealComposantOnStop(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
    End Sub

#End Region

#Region "VirtualComp"

    ''' <summary>
    ''' Each virtual handler only tags the event with its SendStateType and passes everything else
    ''' to SendMsg, so all formatting and output happen in one place.
    ''' </summary>
    Private Sub VirtualComposantOnMax(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Max, e)
    End Sub

    Private Sub VirtualComposantOnMin(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Min, e)
    End Sub

    Private Sub VirtualComposantOnChange(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Change, e)
    End Sub

    Private Sub VirtualComposantOnUp(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Up, e)
    End Sub

    Private Sub VirtualComposantOnDown(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Down, e)
    End Sub

    Private Sub VirtualComposantOnStart(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Start, e)
    End Sub

    Private Sub VirtualComposantOnStop(ByVal sender As Object, ByVal e As ComposantChangeEventArgs)
        SendMsg(CType(sender, Composant), Composant.SendStateType.Stop, e)
    End Sub

    ''' <summary>
    ''' The MIDI note is sent first for every composant type and event, before any text is built; S1
    ''' holds the type-specific state text and stays empty for types whose case has no body, such as
    ''' Encoder or Jog.
    ''' </summary>
    Private Sub SendMsg(ByVal sender As Composant, ByVal [Event] As Composant.SendStateType, ByVal e As ComposantChangeEventArgs)
        Dim S1 As String = ""
        Dim S2 As String
        SendMidiNoteOut(sender, e.NewNote)
        Select Case sender.Type
            Case Composant.ComposantType.Button
                ' IIf returns Object, hence the ToString on its result.
                S1 = IIf(CType(sender, Button).IsPressed, "Pressed", "Released").ToString
            Case Composant.ComposantType.Fader, Composant.ComposantType.Pot
                Select Case [Event]
                    Case Composant.SendStateType.Up
                        ' Values are shown in hexadecimal with the delta's sign written
                        ' explicitly: a fader at 200 moving up by 16 gives "C8 (+10)".
                        S1 = sender.Value.ToString("X") & " (+" & e.DeltaValue.ToString("X") & ")"
                    Case Composant.SendStateType.Down
                        ' Math.Abs drops the negative sign so the text reads "(-n)" and not
                        ' "(--n)"; a pot at 64 with a delta of -3 gives "40 (-3)".
                        S1 = sender.Value.ToString("X") & " (-" & Math.Abs(e.DeltaValue).ToString("X") & ")"
                    Case Composant.SendStateType.Change
                        ' A Change can go either way, so the sign of DeltaValue picks the form,
                        ' and a zero delta is shown as "(+0)". For Max, Min, Start or Stop on a
                        ' fader or pot, S1 stays empty.
                        If e.DeltaValue >= 0 Then
                            S1 = sender.Value.ToString("X") & " (+" & e.DeltaValue.ToString("X") & ")"
                        Else
                            S1 = sender.Value.ToString("X") & " (-" & Math.Abs(e.DeltaValue).ToString("X") & ")"
                        End If
                End Select
            Case Composant.ComposantType.Encoder
            Case Composant.ComposantType.FFW
            Case Composant.ComposantType.Jog
            Case Composant.ComposantType.Led
                S1 = IIf(CType(sender, Led).IsOn, "On", "Off").ToString
                ' A virtual LED drives the hardware LED named by its LinkedComposant, not by its
                ' own name, so the linked composant's name must be a KDJLedType member.
                SetLedState(CByte([Enum].Parse(GetType(KDJLedType), sender.LinkedComposant.Name)), CType(sender, Led).IsOn)
            Case Composant.ComposantType.MultiPlex
            Case Composant.ComposantType.Rew
            Case Composant.ComposantType.Screen
            Case Composant.ComposantType.Track
            Case Composant.ComposantType.Wheel

        End Select
        S2 = ""
        ' S2 adds the note only when the event carries one.
        If e.NewNote Is Nothing Then
            S2 = ""
        Else
            S2 = " (Note: " & e.NewNote.ToString() & ")"
        End If
        ' The line is the name, an arrow, the event's enum name, then ": state" only if S1 has
        ' text, then the note; a fader "Vol" at 0x40 after a Down of 3 with no note gives "Vol ->
        ' Down: 40 (-3)".
        SendMessage(Me, sender.Name & " -> " & [Event].ToString("g") & IIf(S1.Length = 0, "", ": " & S1).ToString() & S2)
    End Sub

#End Region

#Region "Patch Controller Class"

    ''' <summary>
    ''' Connect runs a fixed series of steps, each in its own Try; on a failure it reports a
    ''' ConnectionErrorException naming the step, calls Disconnect to stop the device and timers,
    ''' and returns False. A controller already in the Connected state returns True at once without
    ''' touching the device.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        Try
            Select Case State
                Case StateType.Connected : Return True
                Case Else : SetState(StateType.Connecting)
            End Select
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to set state.", ex))
            Disconnect()
            Return False
        End Try

        Try
            ' The device object is created once for SerialNumber and then kept; on a later call,
            ' if it is still connected the state is set to Connected and all configuration is
            ' skipped, otherwise the existing object is configured and opened again.
            If _FT Is Nothing Then
                _FT = New FTD2XX(SerialNumber)
            Else
                If _FT.IsConnected Then
                    SetState(StateType.Connected)
                    Return True
                End If
            End If
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to init FTD2XX", ex))
            Disconnect()
            Return False
        End Try

        Try
            ' Timeouts are taken from the controller's options before the device is opened, so
            ' they apply from the first read or write; any exception while reading them is
            ' reported as an options failure.
            _FT.WriteTimeOut = Options("Write TimeOut").Value
            _FT.ReadTimeOut = Options("Read TimeOut").Value
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to get Options", ex))
            Disconnect()
            Return False
        End Try

        Try
            ' The exception caught here is already a ConnectionErrorException and is reported as
            ' it is, without wrapping. The Connected state is set by OnConnect when _FT raises its
            ' Connected event.
            _FT.Connect()
        Catch ex As ConnectionErrorException
            SendConnectionError(Me, ex)
            Disconnect()
            Return False
        End Try

        Try
            Description = _FT.Description
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to get description from FTD2XX", ex))
            Disconnect()
            Return False
        End Try

        Try
            ' InitKDJ runs only after the device is open and its description has been read.
            InitKDJ()
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to init KDJ", ex))
            Disconnect()
            Return False
        End Try

        Try
            'Démarrage du timer "Blink" (SynchroBlink)
            _SynchroBlinkAB.SetTimerStart()
            _SynchroDoubleBlinkAB.SetTimerStart()
            _SynchroBlinkCD.SetTimerStart()
            _SynchroDoubleBlinkCD.SetTimerStart()
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to start timer", ex))
            Disconnect()
            Return False
        End Try

        Try
            ' The base class's Connect result becomes the final return value.
            Return MyBase.Connect
        Catch ex As Exception
            SendConnectionError(Me, New ConnectionErrorException("Unable to return 'Controller.connect' (Internal Error)", ex))
            Disconnect()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The device is closed only if it exists and is connected, so Disconnect can be called from
    ''' any failed Connect step, even before _FT is created; the four timers are stopped every time
    ''' and the base result is returned.
    ''' </summary>
    Public Overrides Function Disconnect() As Boolean
        SetState(StateType.Disconnecting)
        If Not _FT Is Nothing Then
            If _FT.IsConnected Then _FT.Disconnect()
        End If
        _SynchroBlinkAB.SetTimerStop()
        _SynchroDoubleBlinkAB.SetTimerStop()
        _SynchroBlinkCD.SetTimerStop()
        _SynchroDoubleBlinkCD.SetTimerStop()

        Return MyBase.Disconnect
    End Function

    ''' <summary>
    ''' Handlers are attached when the controller raises Connected, so composant events are handled
    ''' only for a connected controller.
    ''' </summary>
    Private Sub KDJ500_Connected(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Connected
        InitHandlesRealComposants()
        InitHandlesVirtualComposants()
    End Sub

    ''' <summary>
    ''' Handlers are detached as soon as disconnection starts, before the base class finishes
    ''' disconnecting.
    ''' </summary>
    Private Sub KDJ500_Disconnecting(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disconnecting
        RemoveHandlesRealComposants()
        RemoveHandlesVirtualComposants()
    End Sub

    Private Sub KDJ500_PlugStateChanged(ByVal sender As Object, ByVal e As ControllerPlugStateChangedEventArgs) Handles Me.PlugStateChanged
        ' Only a plug state of Source detaches the handlers; HostConnected and Unknown leave them
        ' as they are.
        Select Case e.NewPlugState
            Case PlugState.HostConnected
            Case PlugState.Source
                RemoveHandlesRealComposants()
                RemoveHandlesVirtualComposants()
            Case PlugState.Unknown
        End Select
    End Sub

    ''' <summary>
    ''' Runs when the device object raises Connected, and that is what moves the controller to the
    ''' Connected state during Connect.
    ''' </summary>
    Private Sub OnConnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles _FT.Connected
        SetState(StateType.Connected)
    End Sub

    ''' <summary>
    ''' When the device reports a disconnection on its own, the blink timers stop and the state goes
    ''' to UnInitialized, so the next Connect passes the Connected check and reopens the existing
    ''' device object.
    ''' </summary>
    Private Sub OnDisconnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles _FT.Disconnected
        _SynchroBlinkAB.SetTimerStop()
        _SynchroDoubleBlinkAB.SetTimerStop()
        _SynchroBlinkCD.SetTimerStop()
        _SynchroDoubleBlinkCD.SetTimerStop()
        SetState(StateType.UnInitialized)
    End Sub

#End Region

End Class
End Namespace
