' Keeps a set of child composant collections and lets the group's Value pick one of them: Value 0
' means no active set, and Value k makes the set at index k-1 the ActiveComposants, so the usable
' range is 0 to Count. Sets come from the names in LinkedComposants, whose add and remove events
' create and drop matching sets. Events from LinkedActionComposants (First, Last, Next, Previous,
' Direct) and incoming MIDI notes move the selection. Every path ends in SetActiveComposant, which
' writes Value through the base ChangeValue and then ActiveComposants, all under SyncRoot.
Imports TelveFenNET_DLL.Actionners.Actions
Imports TelveFenNET_DLL.Actionners.Composants.Composant
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.XMLHelper
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Actionners.Composants
    <Serializable()>
    Public Class Group
        Inherits Composant

#Region "Fields"

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below subscribe automatically. Each name
        ''' added or removed here adds or removes the child set with the same name.
        ''' </summary>
        Private WithEvents _NameAndComposantCollection As NameAndComposantCollection

        ''' <summary>
        ''' Its First, Last, Next, Previous and Direct events are the navigation commands that move
        ''' the active set.
        ''' </summary>
        Private WithEvents _ActionAndComposantCollection As ActionAndComposantCollection

        ''' <summary>
        ''' Set to True whenever an incoming MIDI note triggers one of the group's actions. Clone
        ''' copies it to the new group.
        ''' </summary>
        Private _FirstValueReceived As Boolean = False

        ''' <summary>
        ''' Guards Dispose so the linked collections are cleared and disposed only on the first
        ''' call.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region

#Region "Constructor"

        ''' <summary>
        ''' A group built without a name is called "Group", which is also the name every Clone
        ''' starts with.
        ''' </summary>
        Public Sub New()
            MyClass.New("Group")
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)

            Me._NameAndComposantCollection = New NameAndComposantCollection()
            ' The parent link and the name "LinkedComposants" are set before any event can fire.
            ' WriteXml uses the same element name.
            Me._NameAndComposantCollection.Parent = Me
            Me._NameAndComposantCollection.Name = "LinkedComposants"

            Me._ActionAndComposantCollection = New ActionAndComposantCollection()
            Me._ActionAndComposantCollection.Parent = Me
            Me._ActionAndComposantCollection.Name = "LinkedActionComposants"

            ' Value starts at 0, meaning no active set. A resolution of 1 makes each step move
            ' exactly one set. The stored maximum is unused, because the MaxValue property
            ' computes it from Count.
            MyBase._IOMode = IOType.Both
            MyBase._Value = 0
            MyBase._MinValue = 0
            MyBase._MaxValue = 0
            MyBase._ValueResolution = 1
            MyBase._IsEndless = False

            ' No child sets exist yet, so nothing is active, which matches Value 0.
            MyBase.ActiveComposants = Nothing
        End Sub

#End Region

#Region " Composant Overrides "

        '''' <summary>
        '''' Maximum Value, allow to specify the maximum value where controller state can go for this composant.
        '''' </summary>
        <[ReadOnly](True), XmlIgnore()>
        Public Overrides Property MaxValue() As Byte
            Get
                ' The top of the range is the number of sets. For example, with three sets Value
                ' can be 0 to 3. CByte throws an OverflowException once Count passes 255.
                Return CByte(Count)
            End Get
            Set(ByVal value As Byte)
                ' The range is derived from the set list, so direct assignment is refused. The
                ' same holds for MinValue and ValueResolution below.
                Throw New NotSupportedException("Unable to set MaxValue of Groups.")
            End Set
        End Property

        '''' <summary>
        '''' Minimum Value, allow to specify the minimum value where controller state can go for this composant.
        '''' </summary>
        <[ReadOnly](True), XmlIgnore()>
        Public Overrides Property MinValue() As Byte
            Get
                Return MyBase.MinValue
            End Get
            Set(ByVal value As Byte)
                Throw New NotSupportedException("Unable to set MinValue of Groups.")
            End Set
        End Property

        '''' <summary>
        '''' Value resolution : ex. if MinValue,MaxValue,Resolution = 1, you could have 1,2 or 3 values
        '''' </summary>
        '''' <remarks>MaxValue - MinValue = multiple of Resolution</remarks>
        <[ReadOnly](True), XmlIgnore()>
        Public Overrides Property ValueResolution() As Byte
            Get
                Return MyBase.ValueResolution
            End Get
            Set(ByVal value As Byte)
                Throw New NotSupportedException("Unable to set ValueResolution of Groups.")
            End Set
        End Property

#End Region

#Region "Composant_Linked Overrides"

        ''' <summary>
        ''' A newly added set starts disabled. Re-applying the current Value then re-resolves
        ''' ActiveComposants against the updated list, with the index clamped to the new Count.
        ''' </summary>
        Public Overrides Sub Add(ByVal item As ComposantCollection)
            SyncLock SyncRoot
                item.Enabled = False
                MyBase.Add(item)
                AddHandler item.EnabledChanged, AddressOf OnItem_EnabledChanged
                Me.SetActiveComposant(Me.Value)
            End SyncLock
        End Sub

        Public Overrides Function Remove(ByVal item As ComposantCollection) As Boolean
            Dim b As Boolean = False
            SyncLock SyncRoot
                b = MyBase.Remove(item)
                If b Then
                    RemoveHandler item.EnabledChanged, AddressOf OnItem_EnabledChanged
                    ' The active set follows the list: a removed active set is disabled and the
                    ' selection cleared, otherwise Value is set to the active set's new position.
                    If Me.ActiveComposants Is item Then
                        item.Enabled = False
                        Me.SetActiveComposant(0)
                    ElseIf Me.ActiveComposants IsNot Nothing Then
                        ' The +1 turns the zero-based list index into the one-based Value. For
                        ' example, with sets A, B, C and C active (Value 3), removing A puts C at
                        ' index 1, so Value becomes 2.
                        Me.SetActiveComposant(Me.IndexOf(Me.ActiveComposants) + 1)
                    End If
                End If
                Return b
            End SyncLock
        End Function

#End Region

#Region "Properties"

        <XmlArray(), Browsable(False)>
        Public ReadOnly Property LinkedComposants() As NameAndComposantCollection
            Get
                Return Me._NameAndComposantCollection
            End Get
        End Property

        <XmlArray(), Browsable(False)>
        Public ReadOnly Property LinkedActionComposants() As ActionAndComposantCollection
            Get
                Return Me._ActionAndComposantCollection
            End Get
        End Property

        ''' <summary>
        ''' Get always returns Nothing and set always throws, so a group never carries a single link
        ''' of its own. Its links live in LinkedComposants.
        ''' </summary>
        <Browsable(False), XmlIgnore()>
        Public Property LinkedComposant() As LinkedComposant
            Get
                Return Nothing
            End Get
            Set(ByVal value As LinkedComposant)
                Throw New Exception("This property is not enable for Composant 'Group'")
            End Set
        End Property

#End Region

#Region "Private_Methods"

        ''' <summary>
        ''' An empty name selects nothing and sets Value to MinValue. In VB, comparing Nothing with
        ''' "" is True, so a null name takes the same path. Otherwise Value becomes the named set's
        ''' one-based position.
        ''' </summary>
        Private Sub SetActiveComposant(ByVal name As String)
            SyncLock SyncRoot
                If name = "" Then
                    MyBase.ChangeValue(MinValue, False, SendStateType.All, SendStateType.None)
                    Me.ActiveComposants = Nothing
                Else
                    Dim NewActive As ComposantCollection = GetGroup(name)
                    MyBase.ChangeValue(Me.IndexOf(NewActive) + 1, False, SendStateType.All, SendStateType.None)
                    Me.ActiveComposants = NewActive
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' This overload calls MyBase.ChangeValue rather than the override. That keeps the
        ''' override, which itself calls this method, from recursing. The index is clamped to
        ''' 0..Count first. For example, with Count 3, an index of 5 becomes 3, the last set is
        ''' activated and Value is 3. An index of -2 becomes 0 and clears the selection.
        ''' </summary>
        Private Sub SetActiveComposant(ByVal index As Integer)
            SyncLock SyncRoot
                If index > Me.Count Then index = Me.Count
                If index < 0 Then index = 0
                If index = 0 Then
                    MyBase.ChangeValue(MinValue, False, SendStateType.All, SendStateType.None)
                    Me.ActiveComposants = Nothing
                Else
                    Dim NewActive As ComposantCollection = Me.Item(index - 1)
                    MyBase.ChangeValue(index, False, SendStateType.All, SendStateType.None)
                    Me.ActiveComposants = NewActive
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Looks the set up by name under the lock and returns Nothing when no set has that name,
        ''' so callers must check for Nothing.
        ''' </summary>
        Private Function GetGroup(ByVal name As String) As ComposantCollection
            Dim cc As ComposantCollection = Nothing
            SyncLock SyncRoot
                If Me.Contains(name) Then Return MyBase.Item(name)
                Return Nothing
            End SyncLock
        End Function

#End Region

#Region "Protected"

        ''' <summary>
        ''' Runs the normal value change first, then re-derives the active set from the resulting
        ''' Value. Every external value change therefore also changes which set is active.
        ''' </summary>
        Protected Overrides Sub ChangeValue(ByVal newValue As Integer, Optional ByVal newValueIsRelative As Boolean = False, Optional ByVal eventsToSend As SendStateType = SendStateType.All, Optional ByVal forcedEvents As SendStateType = SendStateType.None)
            SyncLock SyncRoot
                MyBase.ChangeValue(newValue, newValueIsRelative, eventsToSend, forcedEvents)
                Me.SetActiveComposant(Me.Value)
            End SyncLock
        End Sub

#End Region

#Region "Public_Methods"

        ''' <summary>
        ''' The base class handles the note first. If the group is an input, the note is then
        ''' matched against each kind of input NoteEvent in a fixed order: Change, Min, Max, Up,
        ''' Down, Start, Stop. SyncRoot is taken before _NotesIn.SyncRoot, and any other code that
        ''' takes both locks must take them in that order.
        ''' </summary>
        Public Overrides Sub SendMidiNoteIn(ByVal NewNote As TelveFenNET_DLL.Actionners.Midi.MidiNote)
            Dim TestResult As NoteEvent.TestNoteType
            SyncLock SyncRoot
                MyBase.SendMidiNoteIn(NewNote)
                SyncLock MyBase._NotesIn.SyncRoot
                    If MyBase.IsInput Then
                        For Each NoteEventChange As NoteEvent In MyBase._NotesIn.FindAll(EventType.Change)
                            TestResult = NoteEventChange.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    ' The note's velocity becomes the new Value without sending
                                    ' events, and through the ChangeValue override it picks the
                                    ' set. For example, velocity 2 with three sets activates the
                                    ' second set. Velocity 9 is clamped by SetActiveComposant to
                                    ' the last set.
                                    Me.ChangeValue(NewNote.Velocity, False, Composant.SendStateType.None, Composant.SendStateType.None)
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventChange

                        For Each NoteEventMin As NoteEvent In MyBase._NotesIn.FindAll(EventType.Min)
                            TestResult = NoteEventMin.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    ' Min and Max jump silently, sending no state events. Up and
                                    ' Down below step with all events sent.
                                    Me.SetMin(Composant.SendStateType.None)
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventMin

                        For Each NoteEventMax As NoteEvent In MyBase._NotesIn.FindAll(EventType.Max)
                            TestResult = NoteEventMax.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    Me.SetMax(Composant.SendStateType.None)
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventMax

                        For Each NoteEventUp As NoteEvent In MyBase._NotesIn.FindAll(EventType.Up)
                            TestResult = NoteEventUp.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    Me.SetUp(Composant.SendStateType.All)
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventUp

                        For Each NoteEventDown As NoteEvent In MyBase._NotesIn.FindAll(EventType.Down)
                            TestResult = NoteEventDown.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    Me.SetDown(Composant.SendStateType.All)
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventDown

                        For Each NoteEventStart As NoteEvent In MyBase._NotesIn.FindAll(EventType.Start)
                            TestResult = NoteEventStart.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    ' Start and Stop take no send-state argument, unlike the
                                    ' value-changing actions above.
                                    Me.SetStart()
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventStart

                        For Each NoteEventStop As NoteEvent In MyBase._NotesIn.FindAll(EventType.Stop)
                            TestResult = NoteEventStop.Compare(Me, NewNote, 0)
                            Select Case TestResult
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    'Here we need to do nothing as value will be set by the correct NoteEvent compare
                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Me._FirstValueReceived = True
                                    Me.SetStop()
                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The MidiNote is not for this NoteEvent
                            End Select
                        Next NoteEventStop
                    End If
                End SyncLock
            End SyncLock

        End Sub

        ''' <summary>
        ''' Write XML file.
        ''' </summary>
        ''' <param name="writer">XML writer</param>
        Public Overrides Sub WriteXml(ByVal writer As XmlWriter)
            ' Writes the base composant data, then the name list as a "LinkedComposants" element,
            ' all under the lock so the list cannot change mid-write.
            SyncLock SyncRoot
                MyBase.WriteXml(writer)
                Serializer.CollectionsWriteXml(Me.LinkedComposants, "LinkedComposants", writer)
            End SyncLock
        End Sub

#End Region

#Region "EventHandler"

        ''' <summary>
        ''' Reuses an existing set with the same name instead of creating a duplicate. The first
        ''' name added to an empty group becomes active. For example, adding "A" first creates set
        ''' A, Add leaves Value at 0, and SetActiveComposant("A") then sets Value to 1. Later names
        ''' leave their sets disabled.
        ''' </summary>
        Private Sub OnNameAndComposant_Added(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _NameAndComposantCollection.ItemBaseAdded
            SyncLock SyncRoot
                Dim newGroup As ComposantCollection = Me.GetGroup(e.NewItemBase.Name)
                If newGroup Is Nothing Then
                    newGroup = New ComposantCollection(e.NewItemBase.Name)
                    Me.Add(newGroup)
                End If
                If Me.ActiveComposants Is Nothing Then
                    Me.SetActiveComposant(newGroup.Name)
                Else
                    newGroup.Enabled = False
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Dropping a name removes its set through Remove, which also repairs the selection and
        ''' Value.
        ''' </summary>
        Private Sub OnNameAndComposant_Removed(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _NameAndComposantCollection.ItemBaseRemoved
            SyncLock SyncRoot
                Dim g As ComposantCollection = Me.GetGroup(e.RemovedItemBase.Name)
                If Not g Is Nothing Then
                    Me.Remove(g)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Name-based selection requests are ignored while the group itself is disabled.
        ''' </summary>
        Private Sub OnNameAndComposant_Change(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.Change
            SyncLock SyncRoot
                If Me.Enabled Then
                    Me.SetActiveComposant(e.Name)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' MinValue + 1 is the position of the first set (1 when MinValue is 0). This handler and
        ''' those below do nothing while the group has no sets.
        ''' </summary>
        Private Sub OnActionAndComposantCollection_First(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.First
            SyncLock SyncRoot
                If Me.Count <> 0 Then
                    Me.SetActiveComposant(Me.MinValue + 1)
                End If
            End SyncLock
        End Sub

        Private Sub OnActionAndComposantCollection_Last(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Last
            SyncLock SyncRoot
                If Me.Count <> 0 Then
                    ' MaxValue equals Count, which is the position of the last set.
                    Me.SetActiveComposant(Me.MaxValue)
                End If
            End SyncLock
        End Sub

        Private Sub OnActionAndComposantCollection_Next(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Next
            SyncLock SyncRoot
                If Me.Count <> 0 Then
                    ' Steps forward one set. At the last set it wraps to the first only when
                    ' IsEndless is True, which the constructor sets to False. Otherwise it stays
                    ' where it is.
                    If Me.Value < Me.Count Then
                        Me.SetActiveComposant(Me.Value + 1)
                    ElseIf Me.IsEndless Then
                        Me.SetActiveComposant(Me.MinValue + 1)
                    End If
                End If
            End SyncLock
        End Sub

        Private Sub OnActionAndComposantCollection_Previous(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Previous
            SyncLock SyncRoot
                If Me.Count <> 0 Then
                    ' Steps back one set. From the first set (Value 1) this reaches Value 0, so no
                    ' set is active. Only from Value 0 does IsEndless wrap the selection to the
                    ' last set.
                    If Me.Value > Me.MinValue Then
                        Me.SetActiveComposant(Me.Value - 1)
                    ElseIf Me.IsEndless Then
                        Me.SetActiveComposant(Me.MaxValue)
                    End If
                End If
            End SyncLock
        End Sub

        Private Sub OnActionAndComposantCollection_Direct(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Direct
            SyncLock SyncRoot
                If Me.Count <> 0 Then
                    ' The event's DirectValue is passed on unchanged, and SetActiveComposant
                    ' applies its own clamping or name lookup.
                    Me.SetActiveComposant(e.DirectValue)
                End If
            End SyncLock
        End Sub

        Private Sub OnItem_EnabledChanged(ByVal sender As Object, ByVal e As ItemBaseEnabledChangedEventArgs)
        End Sub

#End Region


#Region "IDisposable Support"

        '''' <summary>
        '''' Called by all Overloads of Dispose(),
        '''' then verify all object are Disposed.
        '''' </summary>
        '''' <param name="disposing">True if called by IDisposable.Dispose or
        '''' False if called by Finalize</param>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Only the first call releases the two linked collections and drops the parent
            ' reference. The base disposal also runs only once, and later calls just set the flag
            ' again.
            If Not Me.disposedValue Then
                If disposing Then

                    Me._NameAndComposantCollection.Clear()
                    Me._NameAndComposantCollection.Dispose()
                    Me._NameAndComposantCollection = Nothing

                    Me._ActionAndComposantCollection.Clear()
                    Me._ActionAndComposantCollection.Dispose()
                    Me._ActionAndComposantCollection = Nothing

                    'Set Parent to nothing but datas in this collection must 
                    'not be deleted !


                    Me._Parent = Nothing
                End If

                MyBase.Dispose(disposing)
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' This code added by Visual Basic to correctly implement the disposable pattern.
        ''' </summary>
        Public Overrides Sub Dispose()
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Me.Dispose(True)
            ' Standard disposable pattern: after an explicit Dispose the finalizer has nothing
            ' left to do.
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Builds a fresh "Group" and copies the base data and both linked lists into it under the
        ''' source's lock. The source's Value is applied last, so the clone resolves its active set
        ''' only after its lists are filled. ChangeValue is protected, but a Group may call it on
        ''' another Group instance.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim sc As New Group
            SyncLock SyncRoot
                CloneDataTo(sc)
                With sc
                    ._FirstValueReceived = Me._FirstValueReceived
                    .LinkedComposants.AddRange(Me._NameAndComposantCollection.Clone())
                    .LinkedActionComposants.AddRange(Me._ActionAndComposantCollection.Clone())
                End With
                sc.ChangeValue(Me.Value)
            End SyncLock
            Return sc
        End Function
#End Region

    End Class

End Namespace
