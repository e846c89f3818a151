' Keeps the set of controllers created from loaded plugins, relays each member controller's events
' through collection-level events, and reconnects controllers that were unplugged while connected.
' Plugins come from DLL files in the application directory, and Add asks the named plugin to
' create a controller. Adding or removing an item attaches or detaches the relay handlers. A
' background loop in ItemsDetectedThread repeatedly calls GetAllDevices and hands the result to
' OnItemsDetected, which retries connection for controllers in the waiting dictionary keyed by
' controller name. That dictionary is filled on unplug, rekeyed on rename and emptied on connect,
' removal or CancelAutoConnect; where locks nest, the order is collection, then controller, then
' the waiting-dictionary lock.
Imports TelveFenNET_DLL.Actionners.Midi
Imports System.Threading
Imports System.Xml.Serialization
Imports System.IO
Imports System.ComponentModel
Namespace Controllers

    ''' <summary>
    ''' Represente un ensemble de controlleur
    ''' </summary>
    <Serializable()> _
    Partial Public Class ControllerCollection
        Inherits ItemBaseCollection(Of Controller)
#Region " Events declarations "
        ''' <summary>
        ''' Message and ErrorMessage report collection-level activity such as plugin loads and
        ''' removals, failed plugin loads and failed reconnects.
        ''' </summary>
        Public Event Message As EventHandler(Of ControllerCollectionMessageEventArgs)
        Public Event ErrorMessage As EventHandler(Of ControllerCollectionErrorMessageEventArgs)

        ''' <summary>
        ''' The Cont events re-raise events of member controllers with the controller as sender; the
        ''' handlers are attached in ControllerCollection_ItemBaseAdded and detached in
        ''' ControllerCollection_ItemBaseRemoved.
        ''' </summary>
        Public Event ContMessage As EventHandler(Of ControllerMessageEventArgs)
        Public Event ContStateChanged As EventHandler(Of ItemBaseStateChangedEventArgs)
        Public Event ContConnecting As EventHandler(Of EventArgs)
        Public Event ContConnectionError As EventHandler(Of ControllerConnectionErrorEventArgs)
        Public Event ContConnected As EventHandler(Of EventArgs)
        Public Event ContDisconnecting As EventHandler(Of ControllerDisconnectingEventArgs)
        Public Event ContDisconnected As EventHandler(Of ControllerDisconnectedEventArgs)
        Public Event ContPlugStateChanged As EventHandler(Of ControllerPlugStateChangedEventArgs)
        Public Event ContMidiNoteToOut As EventHandler(Of MidiNoteReceivedEventArgs)

        ''' <summary>
        ''' ItemsDetected is raised after each background scan processed while not suspended;
        ''' PluginsLoading and PluginsLoaded are raised at the start and end of LoadPlugins.
        ''' </summary>
        Public Event ItemsDetected As EventHandler(Of ControllerItemsDetectedEventArgs)
        Public Event PluginsLoading As EventHandler(Of EventArgs)
        Public Event PluginsLoaded As EventHandler(Of EventArgs)
#End Region

#Region " private vars "

        ''' <summary>
        ''' Dispose aborts this thread if it is alive, waits for it to end and clears the field.
        ''' </summary>
        Private _thread As Thread

        ''' <summary>
        '''  Represente le thread de detection des nouveaux périphs
        ''' </summary>
        Private _ItemsDetectedThread As ItemsDetectedThread

        ''' <summary>
        ''' Controllers waiting to be reconnected, keyed by their current name. Entries are added on
        ''' unplug while connected, moved on rename, and removed on connect, removal or
        ''' CancelAutoConnect.
        ''' </summary>
        Private _ContWaitingForPlug As Dictionary(Of String, Controller)
        ''' <summary>
        ''' Lock object for _ContWaitingForPlug; where a controller's SyncRoot is also held, that
        ''' lock is taken first.
        ''' </summary>
        Private _ContWaitingForPlugLock As Object

        Private WithEvents _ControllerPluginCollection As ControllerPluginCollection
        ''' <summary>
        ''' While True, OnItemsDetected ignores scan results, so no reconnects are tried during a
        ''' power suspend.
        ''' </summary>
        Private _isSuspendMode As Boolean

        ''' <summary>
        ''' Dispose stops this timer by setting its due time to Timeout.Infinite before disposing
        ''' it.
        ''' </summary>
        Private WithEvents _timerBeforeLoadPlugins As Timer

        ''' <summary>
        ''' Set by the first Dispose call so later calls do nothing.
        ''' </summary>
        Private disposedValue As Boolean

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Passes a fixed collection name to the constructor that takes a name.
        ''' </summary>
        Public Sub New()
            Me.New("(ControllerCollection)")
        End Sub
#End Region

        ''' <summary>
        ''' Builds a list of known and detected devices. Each member controller is added first, then
        ''' each device from an enabled plugin either marks the matching entry as plugged or is
        ''' added as a new plugged entry with a unique name.
        ''' </summary>
        <Browsable(False)> _
        Public Function GetAllDevices() As DetectedControllerCollection
            ' Static local kept across calls on this instance. It holds the previous scan result,
            ' so a device that got a numbered name keeps that name on the next scan instead of
            ' being renumbered.
            Static _DetectedControllers As New DetectedControllerCollection("(Detected Controllers)")
            Dim detectedResult As New DetectedControllerCollection("(Detected Controllers)")
            SyncLock Me.SyncRoot
                For Each cont In Me
                    SyncLock cont.SyncRoot
                        detectedResult.Add(New DetectedController(cont))
                    End SyncLock
                Next
            End SyncLock
            ' The collection lock is released before the plugin lock is taken, so the two are not
            ' held together here.
            SyncLock _ControllerPluginCollection.SyncRoot

                For Each ControPlugin In _ControllerPluginCollection
                    If ControPlugin.Enabled Then
                        For Each cont In ControPlugin.GetDevices
                            ' A device matching a member controller by plugin name and identifier
                            ' is not added twice; only its IsPlugged flag is set.
                            If detectedResult.Contains(cont.PluginName, cont.UniqueIdentifier) Then
                                detectedResult(cont.PluginName, cont.UniqueIdentifier).IsPlugged = True
                            Else
                                Dim contName As String = cont.Name
                                ' Reuse the name this device had in the previous scan, if any, as
                                ' the base for the uniqueness check.
                                If _DetectedControllers.Contains(cont.PluginName, cont.UniqueIdentifier) Then contName = _DetectedControllers(cont.PluginName, cont.UniqueIdentifier).Name
                                Dim i As Integer = 2
                                Dim tmpName As String = contName
                                ' Append a counter starting at 2 until the name is free, e.g. with
                                ' 'Pad' and 'Pad (2)' already listed, a third device becomes 'Pad
                                ' (3)'.
                                While detectedResult.Contains(tmpName)
                                    tmpName = contName & " (" & i.ToString & ")"
                                    i += 1
                                End While
                                cont.Name = tmpName
                                cont.IsPlugged = True
                                detectedResult.Add(cont)
                            End If
                        Next
                    End If
                Next
            End SyncLock
            ' A clone of the result is remembered for name reuse on the next call, while the
            ' caller receives the original collection.
            _DetectedControllers = CType(detectedResult.Clone, DetectedControllerCollection)
            Return detectedResult
        End Function


#Region " Add Overloads "
        ''' <summary>
        ''' Creates a controller through the named plugin and gives it the supplied name as is;
        ''' unlike the two-argument overload, no suffix is added when that name is already used.
        ''' </summary>
        Public Overloads Sub Add(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String)
            Dim newCont As Controller
            ' The collection lock is taken before the plugin collection lock, the same order the
            ' other Add overload uses.
            SyncLock Me.SyncRoot
                SyncLock _ControllerPluginCollection.SyncRoot
                    If Me._ControllerPluginCollection.Contains(PluginName) Then
                        Dim cp As ControllerPlugin = Nothing
                        cp = _ControllerPluginCollection(PluginName)
                        Try
                            ' Any failure in the plugin is wrapped in an Exception naming the
                            ' plugin, name and identifier, with the original kept as the inner
                            ' exception.
                            newCont = cp.CreateController(UniqueIdentifier)
                            newCont.Name = Name
                        Catch ex As Exception
                            Throw New Exception(String.Format("Unable to create controller (PluginName:{0}, Name:{1}, UniqueIdentifier:{2}).", PluginName, Name, UniqueIdentifier), ex)
                        End Try

                    Else
                        ' An unknown plugin name raises ArgumentException rather than the wrapped
                        ' Exception.
                        Throw New ArgumentException(String.Format("Plugin '{0}' not found.", PluginName))
                    End If
                End SyncLock

                ' Adding raises ItemBaseAdded, which attaches the relay handlers to the new
                ' controller.
                Me.Add(newCont)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Creates a controller through the named plugin and keeps the name the plugin gave it,
        ''' made unique within this collection.
        ''' </summary>
        Public Overloads Sub Add(ByVal PluginName As String, ByVal UniqueIdentifier As String)
            Dim newCont As Controller
            SyncLock Me.SyncRoot
                SyncLock _ControllerPluginCollection.SyncRoot
                    If Me._ControllerPluginCollection.Contains(PluginName) Then
                        Dim cp As ControllerPlugin = Nothing
                        cp = _ControllerPluginCollection(PluginName)
                        Try
                            newCont = cp.CreateController(UniqueIdentifier)
                        Catch ex As Exception
                            Throw New Exception(String.Format("Unable to create controller (PluginName:{0}, UniqueIdentifier:{1}).", PluginName, UniqueIdentifier), ex)
                        End Try
                    Else
                        Throw New ArgumentException(String.Format("Plugin '{0}' not found.", PluginName))
                    End If
                End SyncLock

                ' On a name clash the suffixes ' (2)', ' (3)' and so on are tried in turn; if
                ' 'Pad' and 'Pad (2)' exist, the new controller becomes 'Pad (3)'.
                If Me.Contains(newCont.Name) Then
                    Dim tmpName As String = newCont.Name
                    Dim i As Integer = 2
                    Dim newName As String = tmpName
                    While Me.Contains(newName)
                        newName = tmpName & " (" & i.ToString & ")"
                        i += 1
                    End While
                    newCont.Name = newName
                End If
                Me.Add(newCont)
            End SyncLock

        End Sub

        ''' <summary>
        ''' Only the plugin name and identifier are used, so the detected entry's name is ignored
        ''' and the plugin's own name is made unique.
        ''' </summary>
        Public Overloads Sub Add(ByVal detectedController As DetectedController)
            Add(detectedController.PluginName, detectedController.UniqueIdentifier)
        End Sub
#End Region

        ''' <summary>
        ''' Controllers are disconnected and disposed before the base list is emptied, so cleared
        ''' controllers are not left connected.
        ''' </summary>
        Public Overrides Sub Clear()
            DisconnectDisposeAllDevice()
            MyBase.Clear()
        End Sub

        ''' <summary>
        ''' True only when one member matches plugin name, name and identifier together.
        ''' </summary>
        Public Overloads Function Contains(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String) As Boolean
            SyncLock Me.SyncRoot
                For Each cont In Me
                    If cont.PluginName = PluginName And cont.Name = Name And cont.UniqueIdentifier = UniqueIdentifier Then Return True
                Next
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Matches on plugin name and identifier only, so a controller is found even after it has
        ''' been renamed.
        ''' </summary>
        Public Overloads Function Contains(ByVal PluginName As String, ByVal UniqueIdentifier As String) As Boolean
            SyncLock Me.SyncRoot
                For Each cont In Me
                    If cont.PluginName = PluginName And cont.UniqueIdentifier = UniqueIdentifier Then Return True
                Next
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Get controller identified by plugin name, name and uniqueIdentifier
        ''' </summary>
        ''' <param name="PluginName">Plugin name of the controller</param>
        ''' <param name="Name">Name of the controller</param>
        ''' <param name="UniqueIdentifier">Unique identifier</param>
        Default Public Overloads Property Item(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String) As Controller
            Get
                ' Linear search under the collection lock; returns Nothing instead of throwing
                ' when no member matches.
                SyncLock Me.SyncRoot
                    For Each cont In Me
                        If (cont.PluginName = PluginName And cont.UniqueIdentifier = UniqueIdentifier And cont.Name = Name) Then Return cont
                    Next
                    Return Nothing
                End SyncLock
            End Get
            Set(ByVal value As Controller)
                ' Replaces the first matching controller at its own index, and throws when none
                ' matches, so this setter never appends.
                SyncLock Me.SyncRoot
                    If Me.Contains(PluginName, Name, UniqueIdentifier) Then
                        Me(Me.IndexOf(Me(PluginName, Name, UniqueIdentifier))) = value
                    Else
                        Throw New Exception(String.Format("Controller (PluginName:{0}, Name:{1},UniqueIdentifier:{2}) not found.", PluginName, Name, UniqueIdentifier))
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Get controller identified by PluginName and UniqueIdentifier
        ''' </summary>
        ''' <param name="PluginName">PluginName of the controller</param>
        ''' <param name="UniqueIdentifier">UniqueIdentifier</param>
        Default Public Overloads Property Item(ByVal PluginName As String, ByVal UniqueIdentifier As String) As Controller
            Get
                ' Returns the first member with this plugin name and identifier, or Nothing.
                SyncLock Me.SyncRoot
                    For Each cont In Me
                        If (cont.PluginName = PluginName And cont.UniqueIdentifier = UniqueIdentifier) Then Return cont
                    Next
                    Return Nothing
                End SyncLock
            End Get
            Set(ByVal value As Controller)
                ' Same in-place replacement as the three-key setter, matching on plugin name and
                ' identifier only.
                SyncLock Me.SyncRoot
                    If Me.Contains(PluginName, UniqueIdentifier) Then
                        Me(Me.IndexOf(Me(PluginName, UniqueIdentifier))) = value
                    Else
                        Throw New Exception(String.Format("Controller (PluginName:{0}, UniqueIdentifier:{1}) not found.", PluginName, UniqueIdentifier))
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Disconnect and dispose all controllers
        ''' </summary>
        Public Sub DisconnectDisposeAllDevice()
            ' Always takes index 0, because each successful Remove shifts the remaining items
            ' down.
            SyncLock Me.SyncRoot
                Dim tmpCont As Controller
                While Me.Count <> 0
                    tmpCont = Me(0)
                    SyncLock tmpCont.SyncRoot
                        Dim tmpContDisposed As Controller = tmpCont
                        ' Disconnect runs before removal, so the Disconnecting and Disconnected
                        ' events still reach the relay handlers that ItemBaseRemoved detaches.
                        tmpCont.Disconnect()
                        ' Remove raises ItemBaseRemoved, which detaches the handlers and drops any
                        ' waiting entry; the controller is disposed only when Remove reports
                        ' success.
                        If Remove(tmpCont) Then tmpContDisposed.Dispose()
                        tmpContDisposed = Nothing
                    End SyncLock
                    tmpCont = Nothing
                End While
                ' Base Clear runs after the loop as a final reset of the underlying list.
                MyBase.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Keys in the waiting dictionary are controller names, as stored by ContOnPlugStateChanged
        ''' and ContOnNameChanged; returns False when no entry has that key.
        ''' </summary>
        Public Function CancelAutoConnect(ByVal nameAndUniqueIdentifier As String) As Boolean
            SyncLock _ContWaitingForPlugLock
                Return _ContWaitingForPlug.Remove(nameAndUniqueIdentifier)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns the live dictionary, not a copy; code in this class reads and writes it under
        ''' _ContWaitingForPlugLock.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property ControllersWaitingForAutoConnect() As Dictionary(Of String, Controller)
            Get
                Return _ContWaitingForPlug
            End Get
        End Property

        ''' <summary>
        ''' A successful connect ends the wait, so OnItemsDetected no longer retries this
        ''' controller; ContConnected is raised only after both locks are released.
        ''' </summary>
        Private Sub ContOnConnect(ByVal sender As Object, ByVal e As EventArgs)
            Dim tmpCont As Controller = CType(sender, Controller)
            SyncLock tmpCont.SyncRoot
                SyncLock _ContWaitingForPlugLock
                    If _ContWaitingForPlug.ContainsKey(tmpCont.Name) Then _ContWaitingForPlug.Remove(tmpCont.Name)
                End SyncLock
            End SyncLock

            RaiseEvent ContConnected(sender, e)
        End Sub
        Private Sub ContOnConnecting(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ContConnecting(sender, e)
        End Sub

        Private Sub ContOnConnectError(ByVal sender As Object, ByVal e As ControllerConnectionErrorEventArgs)
            RaiseEvent ContConnectionError(sender, e)
        End Sub
        Private Sub ContOnDisconnect(ByVal sender As Object, ByVal e As EventArgs)
            ' The incoming EventArgs is dropped and replaced by arguments built from the sending
            ' controller.
            RaiseEvent ContDisconnected(sender, New ControllerDisconnectedEventArgs(CType(sender, Controller)))
        End Sub
        Private Sub ContOnDisconnecting(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ContDisconnecting(sender, New ControllerDisconnectingEventArgs(CType(sender, Controller)))
        End Sub
        Private Sub ContOnMessage(ByVal sender As Object, ByVal e As ControllerMessageEventArgs)
            RaiseEvent ContMessage(sender, e)
        End Sub
        Private Sub ContOnStateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs)
            RaiseEvent ContStateChanged(sender, e)
        End Sub

        Private Sub ContOnMidiNoteToOut(ByVal sender As Object, ByVal e As MidiNoteReceivedEventArgs)
            RaiseEvent ContMidiNoteToOut(sender, e)
        End Sub

        ''' <summary>
        ''' Queues a controller for reconnect only when it was connected, has AutoReconnect set and
        ''' the new plug state is unplugged; a controller already waiting is not added twice.
        ''' </summary>
        Private Sub ContOnPlugStateChanged(ByVal sender As Object, ByVal e As ControllerPlugStateChangedEventArgs)
            Dim tmpCont As Controller = CType(sender, Controller)

            SyncLock tmpCont.SyncRoot
                If tmpCont.State = Controller.StateType.Connected And tmpCont.AutoReconnect And e.NewPlugState = PlugStateType.IsUnplug Then
                    SyncLock _ContWaitingForPlugLock
                        If Not _ContWaitingForPlug.ContainsKey(tmpCont.Name) Then _ContWaitingForPlug.Add(tmpCont.Name, tmpCont)
                    End SyncLock
                End If

                ' Raised while the controller lock is still held, unlike ContConnected.
                RaiseEvent ContPlugStateChanged(sender, e)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Keeps the waiting dictionary keyed by the current name by moving an entry from the old
        ''' name to the new one; senders that are not controllers are ignored.
        ''' </summary>
        Private Sub ContOnNameChanged(ByVal sender As Object, ByVal e As ItemBaseNameChangedEventArgs)
            Dim tmpCont As Controller = TryCast(sender, Controller)

            If tmpCont IsNot Nothing Then
                SyncLock _ContWaitingForPlugLock
                    If _ContWaitingForPlug.ContainsKey(e.OldName) Then
                        _ContWaitingForPlug.Remove(e.OldName)
                        _ContWaitingForPlug.Add(e.NewName, tmpCont)
                    End If
                End SyncLock
            End If
        End Sub

#Region " deconstruction "

        ''' <summary>
        ''' Teardown order: stop the detection thread, then disconnect and dispose the controllers,
        ''' then stop the plugin timer and clear the plugins, then dispose the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _thread IsNot Nothing Then
                        ' Abort ends the loop in ThreadProc through its ThreadAbortException
                        ' catch, and Join waits until that has happened.
                        If _thread.IsAlive Then _thread.Abort()
                        _thread.Join()
                        _thread = Nothing
                    End If
                    If Me.Count <> 0 Then DisconnectDisposeAllDevice()

                    SyncLock _ControllerPluginCollection.SyncRoot
                        Try
                            ' A due time of Timeout.Infinite stops further callbacks before
                            ' Dispose. If the timer is Nothing, the NullReferenceException is
                            ' ignored, and the field is cleared either way.
                            _timerBeforeLoadPlugins.Change(Timeout.Infinite, Integer.MaxValue)
                            _timerBeforeLoadPlugins.Dispose()
                        Catch ex As NullReferenceException
                        Finally
                            _timerBeforeLoadPlugins = Nothing
                        End Try
                        _ControllerPluginCollection.Clear()
                    End SyncLock
                End If

                MyBase.Dispose(disposing)
            End If

            ' Set even when disposing is False, so any later call does nothing.
            Me.disposedValue = True
        End Sub

#End Region

#Region " Item detecter "
        ''' <summary>
        ''' represente une fonction AddressOf
        ''' permettre de passer l'objet ControllerCollection avec des parametres
        ''' </summary>
        ''' <remarks>Principalment used with Thread like ItemsDetectedThreadProc()</remarks>
        Private Delegate Sub ItemsDetectedCallback(ByVal detectedControllers As DetectedControllerCollection)

        ''' <summary>
        ''' Runs on the detection thread after each scan. It reconnects waiting controllers whose
        ''' device is reported plugged, sets the next scan interval and raises ItemsDetected.
        ''' </summary>
        Private Sub OnItemsDetected(ByVal detectedControllers As DetectedControllerCollection)
            If Not _isSuspendMode Then
                ' Works on a copy so Connect runs without the dictionary lock. A successful
                ' Connect raises Connected, and ContOnConnect then removes the entry from the real
                ' dictionary, which would change it mid-enumeration if iterated directly.
                Dim tmpWaiting As New Dictionary(Of String, Controller)
                SyncLock _ContWaitingForPlugLock
                    For Each kvp As KeyValuePair(Of String, Controller) In _ContWaitingForPlug
                        tmpWaiting.Add(kvp.Key, kvp.Value)
                    Next
                End SyncLock

                ' While any controller is waiting, the next scan comes after 1000 ms instead of
                ' 5000 ms.
                If tmpWaiting.Count > 0 Then _ItemsDetectedThread.Time = 1000

                For Each kvp As KeyValuePair(Of String, Controller) In tmpWaiting
                    ' GetAllDevices built an entry for each member controller from the controller
                    ' itself, so the lookup finds it here; its IsPlugged flag is set when a plugin
                    ' reported the same plugin name and identifier.
                    Dim detectedCont As DetectedController = detectedControllers(kvp.Value.PluginName, kvp.Value.Name, kvp.Value.UniqueIdentifier)
                    If detectedCont IsNot Nothing AndAlso detectedCont.IsPlugged AndAlso kvp.Value.AutoReconnect Then
                        ' Only Disconnected controllers are reconnected; those in other states are
                        ' left for a later scan.
                        Select Case kvp.Value.State
                            Case Controller.StateType.Disconnected
                                Try
                                    kvp.Value.Connect()
                                Catch ex As Exception
                                    ' On failure the error is reported and Disconnect is tried,
                                    ' with any error from it ignored. Nothing here removes the
                                    ' entry, so the next scan tries again.
                                    RaiseEvent ErrorMessage(Me, New ControllerCollectionErrorMessageEventArgs("Unable to reconnect '" & kvp.Value.Name & "'.", ex))
                                    Try
                                        kvp.Value.Disconnect()
                                    Catch ex2 As Exception
                                    End Try
                                End Try
                        End Select
                    End If
                Next

                SyncLock _ContWaitingForPlugLock
                    ' The 5000 ms interval is restored only once the live dictionary is empty
                    ' after the reconnect attempts.
                    If _ContWaitingForPlug.Count = 0 Then _ItemsDetectedThread.Time = 5000
                End SyncLock

                ' Raised for every processed scan, whether or not anything was reconnected.
                RaiseEvent ItemsDetected(Me, New ControllerItemsDetectedEventArgs(detectedControllers))
            End If
        End Sub

        ''' <summary>Permet de passer la fonction à une autre instance de toute pièce</summary>
        ''' <remarks>Principalment used with Thread like ItemsDetectedThreadProc()</remarks>
        Private Class ItemsDetectedThread

            ''' <summary>
            ''' The callback and the collection are fixed at construction; _Time is the pause in
            ''' milliseconds between scans and is changed by OnItemsDetected.
            ''' </summary>
            Private _ItemsDetectedCallBack As ItemsDetectedCallback
            Private _Controllers As ControllerCollection
            Private _Time As Integer = 5000

            Public Sub New(ByVal nControllers As ControllerCollection, ByVal ItemsDetectedCallDelegate As ItemsDetectedCallback)
                _ItemsDetectedCallBack = ItemsDetectedCallDelegate
                _Controllers = nControllers
            End Sub

            ''' <summary>
            ''' Read before each sleep, so a new value applies from the pause that follows the
            ''' current scan.
            ''' </summary>
            Public Property Time() As Integer
                Get
                    Return _Time
                End Get
                Set(ByVal value As Integer)
                    _Time = value
                End Set
            End Property

            Public Sub ThreadProc()
                ' Waits 1500 ms before the first scan.
                Thread.Sleep(1500)
                Try
                    Do
                        Try
                            ' Both the scan and its processing run on this thread, and
                            ' GetAllDevices takes the collection and plugin locks on each pass.
                            _ItemsDetectedCallBack.Invoke(_Controllers.GetAllDevices)
                        Catch ex As ThreadAbortException
                            ' Rethrown so an abort leaves the loop through the outer catch instead
                            ' of being swallowed by the general handler below.
                            Throw
                        Catch ex As Exception
                            ' A failed scan is skipped; the next pass tries again.
                        End Try
                        Thread.Sleep(_Time) 'attendre x seconde
                    Loop
                Catch ex As ThreadAbortException
                End Try
            End Sub
        End Class

#End Region

        ''' <summary>
        ''' The flag is set before the controllers are suspended, so a scan finishing meanwhile
        ''' skips reconnects.
        ''' </summary>
        Public Sub SetPowerModeSuspend()
            _isSuspendMode = True
            SyncLock SyncRoot
                For Each cont As Controller In Me
                    SyncLock cont.SyncRoot
                        cont.SetPowerModeSuspend()
                    End SyncLock
                Next
            End SyncLock
        End Sub
        ''' <summary>
        ''' Clears the flag and resumes each controller under its own lock; reconnect attempts start
        ''' again with the next scan.
        ''' </summary>
        Public Sub SetPowerModeResume()
            _isSuspendMode = False
            SyncLock SyncRoot
                For Each cont As Controller In Me
                    SyncLock cont.SyncRoot
                        cont.SetPowerModeResume()
                    End SyncLock
                Next
            End SyncLock
        End Sub
        ''' <summary>
        ''' Sends the note to every connected or connecting controller, and to disconnected or
        ''' disconnecting ones only while they are waiting for auto reconnect.
        ''' </summary>
        Public Sub SendMidiNoteIn(ByVal newNote As MidiNote)

            ' Checked before any lock is taken, so a null note reaches no controller.
            If newNote Is Nothing Then Throw New ArgumentNullException("newNote")

            SyncLock SyncRoot
                For Each cont As Controller In Me
                    SyncLock cont.SyncRoot
                        Select Case cont.State
                            Case Controller.StateType.Connected, Controller.StateType.Connecting
                                cont.SendMidiNoteIn(newNote)
                            Case Controller.StateType.Disconnected, Controller.StateType.Disconnecting
                                Dim isWaiting As Boolean
                                SyncLock _ContWaitingForPlugLock
                                    isWaiting = ControllersWaitingForAutoConnect.ContainsKey(cont.Name)
                                End SyncLock
                                If isWaiting Then cont.SendMidiNoteIn(newNote)
                        End Select
                    End SyncLock
                Next

            End SyncLock
        End Sub

        ''' <summary>
        ''' The Object parameter is not used.
        ''' </summary>
        Private Sub LoadPlugins(Optional ByVal obj As Object = Nothing)

            RaiseEvent PluginsLoading(Me, New EventArgs)

            Dim dirInfo As New DirectoryInfo(My.Application.Info.DirectoryPath)
            ' Loads every file matching TelveFenNET_Plugin_*.dll in the application directory. A
            ' file that fails raises ErrorMessage and the remaining files are still loaded.
            ' PluginsLoaded is raised even if every file fails.
            For Each fi As FileInfo In dirInfo.GetFiles("TelveFenNET_Plugin_*.dll")
                Try
                    ' A ControllerPluginException and any other exception raise the same
                    ' ErrorMessage text.
                    _ControllerPluginCollection.Add(fi)
                Catch ex As ControllerPluginException
                    RaiseEvent ErrorMessage(Me, New ControllerCollectionErrorMessageEventArgs("Error on load plugin '" & fi.Name & "'. Plugin is disabled.", ex))
                Catch ex As Exception
                    RaiseEvent ErrorMessage(Me, New ControllerCollectionErrorMessageEventArgs("Error on load plugin '" & fi.Name & "'. Plugin is disabled.", ex))
                End Try
            Next
            RaiseEvent PluginsLoaded(Me, New EventArgs)
        End Sub

#Region " Plugins Collection "

        Private Sub _ControllerPluginCollection_ItemBaseAdded(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _ControllerPluginCollection.ItemBaseAdded
            ' Each plugin added to the plugin collection is announced through Message.
            RaiseEvent Message(Me, New ControllerCollectionMessageEventArgs("Plugin '" & e.NewItemBase.Name & "' loaded."))
        End Sub

        ''' <summary>
        ''' Each plugin removed from the plugin collection is announced through Message.
        ''' </summary>
        Private Sub _ControllerPluginCollection_ItemBaseRemoved(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _ControllerPluginCollection.ItemBaseRemoved
            RaiseEvent Message(Me, New ControllerCollectionMessageEventArgs("Plugin '" & e.RemovedItemBase.Name & "' removed."))
        End Sub

        ''' <summary>
        ''' Live plugin collection, serialized as an XML array and hidden from property grids by
        ''' Browsable(False).
        ''' </summary>
        <Browsable(False)> _
        <XmlArray()> _
        Public ReadOnly Property Plugins() As ControllerPluginCollection
            Get
                Return _ControllerPluginCollection
            End Get
        End Property


#End Region

#Region "Clonnable"

        ''' <summary>
        ''' Builds a new collection with copied data, cloned plugins and cloned controllers, then
        ''' rebuilds the waiting dictionary so it points at the clones.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim tmpCollection As New ControllerCollection
            SyncLock Me.SyncRoot
                Me.CloneDataTo(tmpCollection)
                With tmpCollection
                    ._isSuspendMode = _isSuspendMode
                    SyncLock _ControllerPluginCollection.SyncRoot
                        For Each Cp As ControllerPlugin In _ControllerPluginCollection
                            ._ControllerPluginCollection.Add(CType(Cp.Clone, ControllerPlugin))
                        Next
                    End SyncLock
                End With

                For Each cont As Controller In Me
                    ' Each clone goes through Add, so ItemBaseAdded attaches the new collection's
                    ' relay handlers to it.
                    tmpCollection.Add(CType(cont.Clone, Controller))
                Next
                With tmpCollection
                    SyncLock _ContWaitingForPlugLock
                        For Each kvp As KeyValuePair(Of String, Controller) In _ContWaitingForPlug
                            ' Waiting entries are matched by name to the cloned controllers, and a
                            ' key with no member of that name in the clone is dropped.
                            If .Contains(kvp.Key) Then
                                ._ContWaitingForPlug.Add(kvp.Key, tmpCollection(kvp.Key))
                            End If
                        Next
                    End SyncLock
                End With
            End SyncLock

            Return tmpCollection
        End Function

#End Region

        ''' <summary>
        ''' Attaches one relay handler per controller event so member events surface as the
        ''' collection's Cont events; ItemBaseRemoved detaches the same set.
        ''' </summary>
        Private Sub ControllerCollection_ItemBaseAdded(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles MyBase.ItemBaseAdded
            SyncLock SyncRoot
                SyncLock e.NewItemBase.SyncRoot
                    Dim newCont As Controller = CType(e.NewItemBase, Controller)

                    AddHandler newCont.Message, AddressOf ContOnMessage
                    AddHandler newCont.StateChanged, AddressOf ContOnStateChanged
                    AddHandler newCont.Connected, AddressOf ContOnConnect
                    AddHandler newCont.Connecting, AddressOf ContOnConnecting
                    AddHandler newCont.ConnectionError, AddressOf ContOnConnectError
                    AddHandler newCont.Disconnected, AddressOf ContOnDisconnect
                    AddHandler newCont.Disconnecting, AddressOf ContOnDisconnecting
                    AddHandler newCont.PlugStateChanged, AddressOf ContOnPlugStateChanged
                    AddHandler newCont.MidiNoteToOut, AddressOf ContOnMidiNoteToOut

                    AddHandler newCont.NameChanged, AddressOf ContOnNameChanged
                End SyncLock
            End SyncLock
        End Sub

        Private Sub ControllerCollection_ItemBaseRemoved(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles MyBase.ItemBaseRemoved
            SyncLock SyncRoot
                SyncLock e.RemovedItemBase.SyncRoot
                    Dim tmpCont As Controller = CType(e.RemovedItemBase, Controller)

                    RemoveHandler tmpCont.Message, AddressOf ContOnMessage
                    RemoveHandler tmpCont.StateChanged, AddressOf ContOnStateChanged
                    RemoveHandler tmpCont.Connected, AddressOf ContOnConnect
                    RemoveHandler tmpCont.Connecting, AddressOf ContOnConnecting
                    RemoveHandler tmpCont.ConnectionError, AddressOf ContOnConnectError
                    RemoveHandler tmpCont.Disconnected, AddressOf ContOnDisconnect
                    RemoveHandler tmpCont.Disconnecting, AddressOf ContOnDisconnecting
                    RemoveHandler tmpCont.PlugStateChanged, AddressOf ContOnPlugStateChanged
                    RemoveHandler tmpCont.MidiNoteToOut, AddressOf ContOnMidiNoteToOut

                    RemoveHandler tmpCont.NameChanged, AddressOf ContOnNameChanged
                    ' A removed controller must not be retried, so its waiting entry is dropped.
                    SyncLock _ContWaitingForPlugLock
                        If _ContWaitingForPlug.ContainsKey(tmpCont.Name) Then _ContWaitingForPlug.Remove(tmpCont.Name)
                    End SyncLock
                End SyncLock
            End SyncLock
        End Sub


    End Class

End Namespace
