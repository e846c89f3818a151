' Models one controller element as a byte value between MinValue and MaxValue, and turns changes
' of that value into .NET events and outgoing MIDI notes. SetValue, SetUp, SetDown, SetMax and
' SetMin funnel into ChangeValue, which works out a movement speed from the time since the last
' move, calls SetStart, then UpValue or DownValue, and finally sends the Change, Max and Min
' notes. The Send*Event helpers raise the events and can push the same change onto a linked
' composant, and that linked composant's Change event is handled here in turn. The composant is
' also a collection of ComposantCollection children: reaching MaxValue or MinValue enables the
' child with the matching name and disables the others. A one-shot ExtTimer exists while NotesOut
' holds a Stop note, and _TimerOnStopLock guards it together with the started state; handlers on
' the parent's enabled and controller-state events replay the configured values and states.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports TelveFenNET_DLL.Midi
Imports TelveFenNET_DLL.XMLHelper

Namespace Actionners
    ''' <summary>
    ''' Classe de base pour la représentation des composants accessibles pour le contrôleur.
    ''' </summary>
    ''' <remarks>Classe abstraite.</remarks>
    <Serializable(), Xml.Serialization.XmlInclude(GetType(Group)), _
Xml.Serialization.XmlInclude(GetType(ExtTimer)), _
Xml.Serialization.XmlInclude(GetType(Button)), Xml.Serialization.XmlInclude(GetType(Encoder)), _
            Xml.Serialization.XmlInclude(GetType(Led)), Xml.Serialization.XmlInclude(GetType(Potentiometer))> _
    Public MustInherit Class Composant


        Inherits ItemBaseCollection(Of ComposantCollection)

#Region "New"
#Region "Champs de la classe"
        ''' <summary>
        ''' Composant this one is linked to. Because it is declared WithEvents,
        ''' _LinkedComposant_Change receives its Change event, while the Send*Event helpers push
        ''' this composant's own changes onto it. It is set through LinkedComposantPath.
        ''' </summary>
        Friend WithEvents _LinkedComposant As Composant
#End Region


#Region "Constructeurs"
        ''' <summary>
        ''' Parameterless constructor, as XmlSerializer needs; it builds an Unknown composant named
        ''' "(Composant)" with no parent.
        ''' </summary>
        Public Sub New()
            Me.New(ComposantType.Unknown, "(Composant)")
        End Sub

        ''' <summary>
        ''' Stores the type and parent, sets this composant as Parent of both note collections, then
        ''' runs the ActiveComposants setter with Nothing, which disables any child collection
        ''' already held.
        ''' </summary>
        Public Sub New(ByVal type As ComposantType, ByVal name As String, Optional ByVal parent As ItemBase = Nothing)
            MyBase.New(name)

            _Type = type
            _Parent = parent
            _NotesIn.Parent = Me
            _NotesOut.Parent = Me

            Me.ActiveComposants = Nothing
        End Sub
#End Region

#Region "Evenements"
        ''' <summary>
        ''' These seven events are raised only by the matching Send*Event helper, and only while
        ''' this composant is Enabled; each argument carries the MIDI note built from a NotesOut
        ''' entry and a value delta.
        ''' </summary>
        Public Event MaxValueEvent As EventHandler(Of ComposantChangeEventArgs)
        Public Event MinValueEvent As EventHandler(Of ComposantChangeEventArgs)
        Public Event Start As EventHandler(Of ComposantChangeEventArgs)
        Public Event Change As EventHandler(Of ComposantChangeEventArgs)
        Public Event Up As EventHandler(Of ComposantChangeEventArgs)
        Public Event Down As EventHandler(Of ComposantChangeEventArgs)
        Public Event [Stop] As EventHandler(Of ComposantChangeEventArgs)
#End Region

#Region "Types"
        ''' <summary>
        ''' Apart from Unknown and Group, each value is a single bit; the code here only compares
        ''' types for equality, for example to keep Timer composants from getting a stop timer.
        ''' </summary>
        Public Enum ComposantType As Integer
            Unknown = -1
            Group = 0
            Button = 1
            Encoder = 2
            Potentiometer = 4
            Led = 8
            Timer = 16
        End Enum

        ''' <summary>
        ''' Both is 3, the sum of Input and Output; IsInput and IsOutput each accept Both.
        ''' </summary>
        Public Enum IOType As Integer
            Unknown = 0
            Input = 1
            Output = 2
            Both = 3
        End Enum

        ''' <summary>
        ''' Bit flags naming which notifications to send. They are always tested with And, so any
        ''' mix can be passed, and All sets every bit of an Integer.
        ''' </summary>
        <Flags()> _
        Public Enum SendStateType As Integer
            None = 0
            Change = 1
            Min = 2
            Max = 4
            Start = 8
            [Stop] = 16
            Up = 32
            Down = 64
            All = Integer.MaxValue
        End Enum

        ''' <summary>
        ''' StopBeforeReverseAndStart (3) combines the other two options; UpValue and DownValue read
        ''' it when the direction of movement flips.
        ''' </summary>
        Public Enum SendStateOnReverseType As Byte
            None = 0
            StopBeforeReverse = 1
            StartOnReverse = 2
            StopBeforeReverseAndStart = 3
        End Enum

        ''' <summary>
        ''' Shares its numbers with the matching SendStateType flags and names the single move that
        ''' is applied silently when the parent is enabled or disabled or the controller connects;
        ''' None leaves the value alone.
        ''' </summary>
        Public Enum ChangeValueType As Integer
            None = 0
            Min = 2
            Max = 4
            Up = 32
            Down = 64
        End Enum


#End Region

#End Region

#Region "Propriétés"
#Region "Champs de la classe"
        '-Objets
        Private _Type As ComposantType = ComposantType.Unknown
        ''' <summary>
        ''' Drives IsInput and IsOutput, which decide whether linked propagation happens and whether
        ''' states are replayed on controller connection.
        ''' </summary>
        Friend _IOMode As IOType = IOType.Unknown

        '-Collections
        Private WithEvents _ActiveComposants As ComposantCollection = Nothing

        '-Noms
        Friend Const _StrDefaultComposantsOnMax As String = "Max"
        ''' <summary>
        ''' Default names of the child collections that ChangeValue activates when the value reaches
        ''' MaxValue or MinValue.
        ''' </summary>
        Friend Const _StrDefaultComposantsOnMin As String = "Min"
        ''' <summary>
        ''' Working names compared with each child's Name; they start out equal to the defaults.
        ''' </summary>
        Friend _StrComposantsOnMax As String = _StrDefaultComposantsOnMax
        Friend _StrComposantsOnMin As String = _StrDefaultComposantsOnMin

        '-Variables
        Friend _Value As Byte
        ''' <summary>
        ''' Value range and step size; a move count that is not a multiple of _ValueResolution
        ''' throws in UpValue and DownValue.
        ''' </summary>
        Friend _MinValue As Byte = 0
        Friend _MaxValue As Byte = 127
        Friend _ValueResolution As Byte = 1

        ''' <summary>
        ''' When true, moves past either end wrap around to the other end instead of stopping there.
        ''' </summary>
        Friend _IsEndless As Boolean = False
        ''' <summary>
        ''' SetStart and SetStop change _IsStart under _TimerOnStopLock, and SetStop also clears
        ''' both direction flags; UpValue and DownValue use the flags to detect a reversal, and
        ''' ChangeValue uses them to decide whether a speed is computed.
        ''' </summary>
        Friend _IsStart As Boolean = False
        Friend _LastMoveIsUp As Boolean = False
        Friend _LastMoveIsDown As Boolean = False

        ''' <summary>
        ''' NotesOut is filtered by NoteEvent.EventType to pick the MIDI notes each event sends; it
        ''' is WithEvents so that adding or removing Stop notes creates or disposes _TimerOnStop. In
        ''' this class NotesIn is only stored, cleared and serialized.
        ''' </summary>
        Friend _NotesIn As New NoteEventCollection("NotesIn")
        Friend WithEvents _NotesOut As New NoteEventCollection("NotesOut")

        ''' <summary>
        ''' Flags naming which states are replayed when the parent becomes enabled or disabled, when
        ''' the direction reverses, and when the controller connects.
        ''' </summary>
        Friend _SendStateOnEnabled As SendStateType = SendStateType.None
        Friend _SendStateOnDisabled As SendStateType = SendStateType.None
        Friend _SendStateOnReverse As SendStateOnReverseType = SendStateOnReverseType.None
        Friend _SendStateOnControllerConnection As SendStateType = SendStateType.None

        ''' <summary>
        ''' A single move applied with events None before the matching state replay.
        ''' </summary>
        Friend _ChangeValueOnEnabled As ChangeValueType = ChangeValueType.None
        Friend _ChangeValueOnDisabled As ChangeValueType = ChangeValueType.None
        Friend _ChangeValueOnControllerConnection As ChangeValueType = ChangeValueType.None

        ''' <summary>
        ''' One-shot timer that exists only while NotesOut holds a Stop note and is never created
        ''' for a Timer composant; its Stop event leads to SetStop.
        ''' </summary>
        Friend WithEvents _TimerOnStop As ExtTimer = Nothing
        ''' <summary>
        ''' Lock shared by timer creation, disposal and SetTimerRearm calls, and by SetStart and
        ''' SetStop.
        ''' </summary>
        Private _TimerOnStopLock As Object = New Object()

        ''' <summary>
        ''' Speed estimate: _NumberOfChangeForMaxSpeed changes per second or more give _MaxSpeed,
        ''' slower rates scale down linearly, and gaps longer than _MaxTimeCalculateSpeed seconds
        ''' give 0.
        ''' </summary>
        Private _NumberOfChangeForMaxSpeed As Double = 64
        ''' <summary>
        ''' Starts one minute in the past, so with the default one-second window the first move gets
        ''' speed 0.
        ''' </summary>
        Private _DateOfLastChange As Date = DateAdd(Microsoft.VisualBasic.DateInterval.Minute, -1, Date.Now)
        Friend _MaxSpeed As Byte = 63

        Private _MaxTimeCalculateSpeed As Double = 1

        ''' <summary>
        ''' Set at the end of Dispose, so later calls skip all cleanup.
        ''' </summary>
        Private disposedValue As Boolean = False
#End Region
#End Region

#Region "ReadOnly"
        '-Informations
        <DefaultValue(GetType(ComposantType), "Unknown"), XmlAttribute(), Category(“Composant”)> _
        Public ReadOnly Property Type() As ComposantType
            Get
                Return _Type
            End Get
        End Property

        <Category(“Composant”)> _
        Public ReadOnly Property IOMode() As IOType
            Get
                Return _IOMode
            End Get
        End Property

        '-Variables
        <Category("Behavior")> _
        Public ReadOnly Property IsLastMoveIsDown() As Boolean
            Get
                Return _LastMoveIsDown
            End Get
        End Property

        <Category("Behavior")> _
        Public ReadOnly Property IsLastMoveIsUp() As Boolean
            Get
                Return _LastMoveIsUp
            End Get
        End Property

        <Category("Behavior")> _
        Public ReadOnly Property IsStarted() As Boolean
            Get
                Return _IsStart
            End Get
        End Property

        <Category("Behavior")> _
        Public ReadOnly Property IsStopped() As Boolean
            Get
                Return Not _IsStart
            End Get
        End Property

        <Category("Behavior")> _
        Public ReadOnly Property IsOutput() As Boolean
            Get
                ' True for Output and Both; Unknown and Input give False.
                Select Case _IOMode
                    Case IOType.Output, IOType.Both
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        <Category("Behavior")> _
        Public ReadOnly Property IsInput() As Boolean
            Get
                ' True for Input and Both; every other mode gives False.
                Select Case _IOMode
                    Case IOType.Input, IOType.Both
                        Return True
                    Case IOType.Output
                        Return False
                    Case Else
                        Return False
                End Select
            End Get
        End Property
#End Region

#Region "ReadWrite"
        <DefaultValue(GetType(Boolean), "False"), XmlAttribute(), Category("Behavior")> _
        Public Overridable Property IsEndless() As Boolean
            Get
                Return _IsEndless
            End Get
            Set(ByVal value As Boolean)
                _IsEndless = value
            End Set
        End Property

        <DefaultValue(GetType(Byte), "127"), XmlAttribute(), Category("Behavior")> _
        Public Overridable Property MaxValue() As Byte
            Get
                Return _MaxValue
            End Get
            Set(ByVal value As Byte)
                _MaxValue = value
            End Set
        End Property

        <DefaultValue(GetType(Byte), "0"), Category("Behavior"), XmlAttribute()> _
        Public Overridable Property MinValue() As Byte
            Get
                Return _MinValue
            End Get
            Set(ByVal value As Byte)
                _MinValue = value
            End Set
        End Property

        <XmlAttribute(), Category("Behavior")> _
        Public ReadOnly Property Value() As Byte
            Get
                Return _Value
            End Get
        End Property

        ''' <summary>
        ''' Step size for every move. SetUp and SetDown without a count move by one step, and any
        ''' count that is not a multiple of this throws.
        ''' </summary>
        <Category("Behavior"), DefaultValue(GetType(Byte), "1"), XmlAttribute()> _
        Public Overridable Property ValueResolution() As Byte
            Get
                Return _ValueResolution
            End Get
            Set(ByVal value As Byte)
                _ValueResolution = value
            End Set
        End Property

        '-Objects
        <Xml.Serialization.XmlIgnore(), ComponentModel.Browsable(False)> _
        Public Property ActiveComposants() As ComposantCollection
            Get
                Return _ActiveComposants
            End Get
            Friend Set(ByVal value As ComposantCollection)
                ' Nothing leaves no active child and disables them all.
                If value Is Nothing Then
                    _ActiveComposants = Nothing
                    For Each c As ComposantCollection In Me
                        c.Enabled = False
                    Next
                Else
                    ' Only a collection this composant already holds can become active; it is
                    ' enabled and every sibling is disabled.
                    If Me.Contains(value) Then
                        For Each c As ComposantCollection In Me
                            If c.Equals(value) Then
                                c.Enabled = True
                            Else
                                c.Enabled = False
                            End If
                        Next
                        _ActiveComposants = value
                        _ActiveComposants.Enabled = True
                    Else
                        ' A collection that is not a child is treated like Nothing: all children
                        ' are disabled and none is active.
                        _ActiveComposants = Nothing
                        For Each c As ComposantCollection In Me
                            c.Enabled = False
                        Next
                    End If
                    End If
            End Set
        End Property

        <Category("Linked Composant"), XmlIgnore(), ComponentModel.Browsable(False)> _
        Public Property LinkedComposant() As Composant
            Get
                Return _LinkedComposant
            End Get
            Private Set(ByVal value As Composant)
                ' Linking a composant to itself throws. An object always has its own type, so the
                ' identity test inside the type branch catches every self-link; links to other
                ' composants are stored either way.
                If value.Type = Me.Type Then
                    If value.Equals(Me) Then
                        Throw New Exception("Unable to set this linked composant")
                    End If
                    _LinkedComposant = value
                Else
                    _LinkedComposant = value
                End If
            End Set
        End Property

        <Category("Linked Composant"), XmlIgnore(), DefaultValue("")> _
        Public Property LinkedComposantPath() As String
            Get
                ' Returns an empty string when unlinked, matching the DefaultValue.
                If _LinkedComposant Is Nothing Then
                    Return ""
                End If
                Return _LinkedComposant.Path
            End Get
            Set(ByVal value As String)
                ' The path is resolved from the root item. A missing item throws, and an item that
                ' is not a Composant fails the DirectCast with InvalidCastException.
                Dim item As ItemBase = RootItemBase.FindItemBaseParent(value)
                If item Is Nothing Then
                    Throw New Exception("'" & value & "' not found.")
                End If
                LinkedComposant = DirectCast(item, Composant)
            End Set
        End Property

        '-Evènements
        <Category(“Behavior”), XmlAttribute(), DefaultValue(GetType(Byte), "0")> _
        Public Overridable Property MaxSpeed() As Byte
            Get
                Return _MaxSpeed
            End Get
            Set(ByVal value As Byte)
                _MaxSpeed = value
            End Set
        End Property

        ''' <summary>
        ''' Divisor in ChangeValue's speed ratio; with the default of 64, sixty-four or more changes
        ''' per second give full speed.
        ''' </summary>
        <Category(“Behavior”), XmlAttribute(), DefaultValue(GetType(Double), "64")> _
        Public Overridable Property NumberOfChangeForMaxSpeed() As Double
            Get
                Return _NumberOfChangeForMaxSpeed
            End Get
            Set(ByVal value As Double)
                _NumberOfChangeForMaxSpeed = value
            End Set
        End Property

        ''' <summary>
        ''' Measured in seconds; any gap between two moves longer than this gives speed 0.
        ''' </summary>
        <DefaultValue(GetType(Double), "1"), Category(“Behavior”), XmlAttribute()> _
        Public Overridable Property MaxTimeCalculateSpeed() As Double
            Get
                Return _MaxTimeCalculateSpeed
            End Get
            Set(ByVal value As Double)
                _MaxTimeCalculateSpeed = value
            End Set
        End Property

        ''' <summary>
        ''' Read by _Parent_Enabled_Changed once this composant is enabled.
        ''' </summary>
        <DefaultValue(GetType(SendStateType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property SendStateOnEnabled() As SendStateType
            Get
                Return _SendStateOnEnabled
            End Get
            Set(ByVal value As SendStateType)
                _SendStateOnEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' Read by _Parent_Enabled_Changing when the parent is about to be disabled.
        ''' </summary>
        <DefaultValue(GetType(SendStateType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property SendStateOnDisabled() As SendStateType
            Get
                Return _SendStateOnDisabled
            End Get
            Set(ByVal value As SendStateType)
                _SendStateOnDisabled = value
            End Set
        End Property

        ''' <summary>
        ''' Read by UpValue and DownValue each time the direction flips or a new direction starts.
        ''' </summary>
        <DefaultValue(GetType(SendStateOnReverseType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property SendStateOnReverse() As SendStateOnReverseType
            Get
                Return _SendStateOnReverse
            End Get
            Set(ByVal value As SendStateOnReverseType)
                _SendStateOnReverse = value
            End Set
        End Property

        ''' <summary>
        ''' Read by _Parent_ControllerStateChanged, and applied only when this composant is an
        ''' enabled output.
        ''' </summary>
        <DefaultValue(GetType(SendStateType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property SendStateOnControllerConnection() As SendStateType
            Get
                Return _SendStateOnControllerConnection
            End Get
            Set(ByVal value As SendStateType)
                _SendStateOnControllerConnection = value
            End Set
        End Property

        ''' <summary>
        ''' The three ChangeValueOn properties are read by the enabled, disabled and
        ''' controller-connection handlers respectively.
        ''' </summary>
        <DefaultValue(GetType(ChangeValueType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property ChangeValueOnEnabled() As ChangeValueType
            Get
                Return _ChangeValueOnEnabled
            End Get
            Set(ByVal value As ChangeValueType)
                _ChangeValueOnEnabled = value
            End Set
        End Property

        <DefaultValue(GetType(ChangeValueType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property ChangeValueOnDisabled() As ChangeValueType
            Get
                Return _ChangeValueOnDisabled
            End Get
            Set(ByVal value As ChangeValueType)
                _ChangeValueOnDisabled = value
            End Set
        End Property

        <DefaultValue(GetType(ChangeValueType), "None"), XmlAttribute(), Category(“Behavior”)> _
        Public Overridable Property ChangeValueOnControllerConnection() As ChangeValueType
            Get
                Return _ChangeValueOnControllerConnection
            End Get
            Set(ByVal value As ChangeValueType)
                _ChangeValueOnControllerConnection = value
            End Set
        End Property
#End Region

#Region "WriteOnly"

#End Region

#Region "ReadOnly"
        ''' <summary>
        ''' Filtered by event type to pick the notes sent for Start, Stop, Change, Up, Down, Max and
        ''' Min.
        ''' </summary>
        <XmlArray(), Category("MIDI")> _
        Public ReadOnly Property NotesOut() As NoteEventCollection
            Get
                Return _NotesOut
            End Get
        End Property

        <XmlArray(), Category("MIDI")> _
        Public ReadOnly Property NotesIn() As NoteEventCollection
            Get
                Return _NotesIn
            End Get
        End Property
#End Region

#Region "Méthodes"
#Region "Champs de la classe"

#End Region

#Region "Constructeurs"

#End Region

#Region "Méthodes de gestion"
#Region "Privates"
        ''' <summary>
        ''' Adding a Stop note creates the one-shot timer, with a Start entry and a Stop entry,
        ''' unless one already exists; the check is made under the lock so only one timer is built.
        ''' Timer composants never get one, and other note types change nothing.
        ''' </summary>
        Private Sub _NotesOut_ItemBaseAdded(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _NotesOut.ItemBaseAdded
            Dim n As NoteEvent = DirectCast(e.NewItemBase, NoteEvent)

            Select Case n.EventMode
                Case NoteEvent.EventType.Stop
                    SyncLock _TimerOnStopLock
                        If _TimerOnStop Is Nothing _
                                AndAlso _Type <> ComposantType.Timer Then

                            _TimerOnStop = New ExtTimer("TimerOnStop: " & Name)
                            _TimerOnStop.Mode = ExtTimer.TimerType.One
                            _TimerOnStop.TimerEvents.Add(New ExtTimerEvent(ExtTimerEvent.EventType.Start, 64, 0))
                            _TimerOnStop.TimerEvents.Add(New ExtTimerEvent(ExtTimerEvent.EventType.Stop, 0, 0))
                        End If

                    End SyncLock
            End Select

        End Sub

        ''' <summary>
        ''' Removing a Stop note disposes the timer only when no Stop note remains, so removing one
        ''' of two Stop notes keeps it.
        ''' </summary>
        Private Sub _NotesOut_ItemBaseRemoved(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _NotesOut.ItemBaseRemoved
            Dim n As NoteEvent = DirectCast(e.RemovedItemBase, NoteEvent)

            Select Case n.EventMode
                Case NoteEvent.EventType.Stop
                    If _NotesOut.FindAll(NoteEvent.EventType.Stop).Count = 0 Then
                        SyncLock _TimerOnStopLock
                            If _TimerOnStop IsNot Nothing Then
                                _TimerOnStop.Dispose()
                                _TimerOnStop = Nothing
                            End If
                        End SyncLock
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Core of every value change. newValue is an absolute target, or a signed delta when
        ''' newValueIsRelative is true. eventsToSend filters which notifications go out, and
        ''' forcedEvents sends Change, Max or Min even when the value does not move; that is how the
        ''' parent handlers replay a state.
        ''' </summary>
        Protected Overridable Sub ChangeValue(ByVal newValue As Integer, Optional ByVal newValueIsRelative As Boolean = False, _
                                Optional ByVal eventsToSend As SendStateType = SendStateType.All, Optional ByVal forcedEvents As SendStateType = SendStateType.None)

            ' Up and Down cannot be forced because those notes only come from the step loops in
            ' UpValue and DownValue; the request is refused before any state changes.
            If forcedEvents And Composant.SendStateType.Up Then
                Throw New NotSupportedEventException(Composant.SendStateType.Up)
            End If

            If forcedEvents And Composant.SendStateType.Down Then
                Throw New NotSupportedEventException(Composant.SendStateType.Down)
            End If

            Dim oldValue As Byte = _Value
            Dim relativeValue As Integer = 0
            Dim speed As Byte
            Dim hasMoved As Boolean = False

            ' Any nonzero delta counts as a move. newValue becomes the raw sum, which may lie
            ' outside the range, because UpValue and DownValue do the clamping or wrapping.
            If newValueIsRelative Then
                If newValue Then
                    hasMoved = True
                End If
                relativeValue = newValue
                newValue = _Value + newValue
            Else
                ' An absolute target moves only when it differs from the current value;
                ' relativeValue is the signed distance, so going from 40 to 100 gives +60.
                If newValue <> oldValue Then
                    hasMoved = True
                    relativeValue = newValue - oldValue
                End If
            End If

            speed = 0
            ' A nonzero speed needs MaxSpeed above zero and a move in the same direction as the
            ' last one; a first move or a reversal gets 0. One tick is 100 ns, so 10,000,000 ticks
            ' make one second. With the defaults, moves 0.05 s apart give 500,000 ticks, 20
            ' changes per second and a ratio of 20/64 = 0.3125, so speed is 0.3125 × 63 ≈ 19.7,
            ' stored as 20; moves at most 1/64 s apart give 63.
            If hasMoved Then
                If _MaxSpeed > 0 _
                        AndAlso (relativeValue > 0 And _LastMoveIsUp) _
                        Or (relativeValue < 0 And _LastMoveIsDown) Then

                    Dim deltaTime As Double = Date.Now.Ticks - _DateOfLastChange.Ticks
                    Dim numberOfChange As Double
                    Dim ratio As Double

                    If deltaTime <= _MaxTimeCalculateSpeed * 10000000 Then
                        If deltaTime > 0 Then
                            numberOfChange = (10000000 / deltaTime)
                            ratio = numberOfChange / _NumberOfChangeForMaxSpeed

                            If ratio > 1 Then
                                speed = _MaxSpeed
                            Else
                                speed = ratio * _MaxSpeed
                            End If
                        ElseIf deltaTime = 0 Then
                            ' A zero gap gives full speed and a negative gap gives 0.
                            speed = _MaxSpeed
                        Else
                            speed = 0
                        End If
                    Else
                        speed = 0
                    End If
                Else
                    speed = 0
                End If
                ' The timestamp advances on every move, reversals included, so the next speed is
                ' measured from this move.
                _DateOfLastChange = Date.Now
            End If

            ' Runs on a real move, or with no move when forcedEvents asks for notifications.
            If hasMoved Or forcedEvents <> Composant.SendStateType.None Then
                ' eventsToSend And Start is nonzero only when Start is requested, and it becomes
                ' SetStart's Boolean withEvents; SetStart does nothing if the composant is already
                ' started.
                Me.SetStart(eventsToSend And Composant.SendStateType.Start)

                ' Positive deltas step up. Negative deltas, and the zero delta of a forced replay,
                ' go to DownValue with a non-negative count; in this class the forced calls never
                ' include Down in eventsToSend, so DownValue just assigns the unchanged value.
                If relativeValue > 0 Then
                    Me.UpValue(relativeValue, speed, eventsToSend And Composant.SendStateType.Up)
                Else
                    Me.DownValue(-relativeValue, speed, eventsToSend And Composant.SendStateType.Down)
                End If

                '------------CHANGE------------
                For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Change)
                    ' Change notes carry newValue - oldValue, the requested delta before any
                    ' wrapping or clamping; a request of +5 at 125 out of 127 reports 5.
                    If eventsToSend And Composant.SendStateType.Change _
                            Or forcedEvents And Composant.SendStateType.Change Then
                        SendChangeEvent(Me, n.ToMidiNote(Me, 0, 0), newValue - oldValue, speed)
                    End If
                Next

                '------------MAX------------
                If _Value = Me.MaxValue Then
                    ' Max is tested before Min, so when both bounds are equal only this branch
                    ' runs. Reaching a bound activates the child collection with the matching
                    ' name, or disables all children when no child has that name.
                    Dim c As ComposantCollection = Nothing

                    For Each coll As ComposantCollection In Me
                        If coll.Name = _StrComposantsOnMax Then
                            c = coll
                            Exit For
                        End If
                    Next

                    If c IsNot Nothing Then
                        ActiveComposants = c
                    Else
                        ActiveComposants = Nothing
                    End If

                    For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Max)
                        ' Max and Min notes report the delta actually applied, _Value - oldValue,
                        ' measured after UpValue or DownValue has run.
                        If (eventsToSend And Composant.SendStateType.Max) <> 0 _
                                Or forcedEvents And Composant.SendStateType.Max Then
                            SendMaxEvent(Me, n.ToMidiNote(Me, 0, 0), _Value - oldValue, speed)
                        End If
                    Next

                    '------------MIN------------
                ElseIf _Value = Me.MinValue Then
                    Dim c As ComposantCollection = Nothing

                    For Each coll As ComposantCollection In Me
                        If coll.Name = _StrComposantsOnMin Then
                            c = coll
                            Exit For
                        End If
                    Next

                    If c IsNot Nothing Then
                        ActiveComposants = c
                    Else
                        ActiveComposants = Nothing
                    End If

                    For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Min)
                        If (eventsToSend And Composant.SendStateType.Min) <> 0 _
                                Or forcedEvents And Composant.SendStateType.Min Then
                            SendMinEvent(Me, n.ToMidiNote(Me, 0, 0), _Value - oldValue, speed)
                        End If
                    Next

                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies an upward move of Nb. When withEvents is true it also handles direction
        ''' reversal, starting, and the per-step Up notes. With no Up notes the value jumps straight
        ''' to newValue; with Up notes it walks one resolution step at a time, so every step sends
        ''' its own note.
        ''' </summary>
        Private Sub UpValue(ByVal Nb As Byte, ByVal speed As Byte, Optional ByVal [withEvents] As Boolean = True)
            Dim oldValue As Byte = _Value
            Dim newValue As Integer

            If (Nb Mod _ValueResolution) <> 0 Then
                Throw New ValueIsNotAMultipleOfResolutionException(Nb, _ValueResolution)
            End If

            ' Verif que l'on ne depasse pas le max
            If CInt(_Value) + Nb > Me.MaxValue Then
                ' Past MaxValue, an endless composant wraps: on 0..127, value 126 plus 3 gives 126
                ' - 127 + 3 - 1 = 1 (126, 127, 0, 1). A bounded composant stops at MaxValue, and
                ' Nb shrinks to the distance covered, so 125 plus 5 ends at 127 with Nb 2.
                If _IsEndless Then
                    newValue = CInt(_Value) - (CInt(Me.MaxValue) - Me.MinValue) + Nb - 1
                Else
                    newValue = Me.MaxValue
                    Nb = Me.MaxValue - _Value
                End If
            Else
                newValue = _Value + Nb
            End If

            If [withEvents] Then
                ' Reversal from down to up: clears the down flag and, for both StopBefore options,
                ' sends Stop first; SetStop also clears _LastMoveIsUp.
                If _LastMoveIsDown Then
                    _LastMoveIsDown = False
                    Dim s As SendStateOnReverseType = _SendStateOnReverse
                    Select Case s
                        Case SendStateOnReverseType.None
                        Case SendStateOnReverseType.StopBeforeReverse
                            Me.SetStop([withEvents])
                        Case SendStateOnReverseType.StartOnReverse
                        Case SendStateOnReverseType.StopBeforeReverseAndStart
                            Me.SetStop([withEvents])
                    End Select
                End If

                ' A new upward run, whether it is the first move, a reversal or a move after a
                ' stop, sends Start for the two options that include StartOnReverse.
                If Not _LastMoveIsUp Then
                    Dim s As SendStateOnReverseType = _SendStateOnReverse
                    Select Case s
                        Case SendStateOnReverseType.None
                        Case SendStateOnReverseType.StopBeforeReverse
                        Case SendStateOnReverseType.StartOnReverse
                            Me.SetStart([withEvents])
                        Case SendStateOnReverseType.StopBeforeReverseAndStart
                            Me.SetStart([withEvents])
                    End Select
                End If
                _LastMoveIsUp = True

                ' Any move made with events starts a stopped composant; SetStart returns at once
                ' if the composant is already started.
                If Not _IsStart Then
                    Me.SetStart([withEvents])
                End If

                If _NotesOut.FindAll(NoteEvent.EventType.Up).Count > 0 Then
                    ' Each step wraps past MaxValue with the formula above, so 127 + 1 on 0..127
                    ' gives 0. Every Up note is sent on every step with the step size as its
                    ' delta, and each note sent also calls SetTimerRearm under the lock.
                    For i As Byte = 1 To Nb Step _ValueResolution
                        If CInt(_Value) + _ValueResolution > Me.MaxValue Then
                            _Value = _Value - (Me.MaxValue - Me.MinValue) + _ValueResolution - 1
                        Else
                            _Value += _ValueResolution
                        End If


                        For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Up)
                            SendUpEvent(Me, n.ToMidiNote(Me, _ValueResolution, speed), _ValueResolution, speed)

                            If _TimerOnStop IsNot Nothing Then
                                SyncLock _TimerOnStopLock
                                    _TimerOnStop.SetTimerRearm()
                                End SyncLock
                            End If
                        Next
                    Next
                Else
                    ' With no Up notes, SetTimerRearm is still called once and the value is set in
                    ' a single jump.
                    If _TimerOnStop IsNot Nothing Then
                        SyncLock _TimerOnStopLock
                            _TimerOnStop.SetTimerRearm()
                        End SyncLock
                    End If

                    _Value = newValue
                End If
            Else
                ' Without events only the value changes; the direction flags, started state and
                ' timer stay as they were.
                _Value = newValue
            End If
        End Sub

        ''' <summary>
        ''' Mirror of UpValue for downward moves; it uses Down notes and sends a negative delta on
        ''' each step.
        ''' </summary>
        Private Sub DownValue(ByVal Nb As Byte, ByVal speed As Byte, Optional ByVal [withEvents] As Boolean = True)
            Dim oldValue As Byte = _Value
            Dim newValue As Integer

            If (Nb Mod _ValueResolution) <> 0 Then
                Throw New ValueIsNotAMultipleOfResolutionException(Nb, _ValueResolution)
            End If

            ' Verif que l'on ne depasse pas le min
            If CInt(_Value) - Nb < Me.MinValue Then
                ' Below MinValue, an endless composant wraps: on 0..127, value 1 minus 3 gives 1 +
                ' 127 - 3 + 1 = 126 (1, 0, 127, 126). A bounded composant stops at MinValue, and
                ' Nb becomes the distance covered.
                If _IsEndless Then
                    newValue = CInt(_Value) + (CInt(Me.MaxValue) - Me.MinValue) - Nb + 1
                Else
                    newValue = Me.MinValue
                    Nb = _Value - Me.MinValue
                End If
            Else
                newValue = _Value - Nb
            End If

            If [withEvents] Then
                ' Reversal from up to down: clears the up flag and sends Stop first for both
                ' StopBefore options.
                If _LastMoveIsUp Then
                    _LastMoveIsUp = False
                    Dim s As SendStateOnReverseType = _SendStateOnReverse
                    Select Case s
                        Case SendStateOnReverseType.None
                        Case SendStateOnReverseType.StopBeforeReverse
                            Me.SetStop([withEvents])
                        Case SendStateOnReverseType.StartOnReverse
                        Case SendStateOnReverseType.StopBeforeReverseAndStart
                            Me.SetStop([withEvents])
                    End Select
                End If

                ' A new downward run sends Start for the two options that include StartOnReverse.
                If Not _LastMoveIsDown Then
                    Dim s As SendStateOnReverseType = _SendStateOnReverse
                    Select Case s
                        Case SendStateOnReverseType.None
                        Case SendStateOnReverseType.StopBeforeReverse
                        Case SendStateOnReverseType.StartOnReverse
                            Me.SetStart([withEvents])
                        Case SendStateOnReverseType.StopBeforeReverseAndStart
                            Me.SetStart([withEvents])
                    End Select
                End If
                _LastMoveIsDown = True

                If Not _IsStart Then
                    Me.SetStart([withEvents])
                End If

                If _NotesOut.FindAll(NoteEvent.EventType.Down).Count > 0 Then
                    ' Each step wraps below MinValue, so 0 - 1 on 0..127 gives 127; every Down
                    ' note is sent on every step.
                    For i As Byte = 1 To Nb Step _ValueResolution
                        If CInt(_Value) - _ValueResolution < Me.MinValue Then
                            _Value = _Value + (Me.MaxValue - Me.MinValue) - _ValueResolution + 1
                        Else
                            _Value -= _ValueResolution
                        End If

                        For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Down)
                            SendDownEvent(Me, n.ToMidiNote(Me, _ValueResolution, speed), -_ValueResolution, speed)

                            If _TimerOnStop IsNot Nothing Then
                                SyncLock _TimerOnStopLock
                                    _TimerOnStop.SetTimerRearm()
                                End SyncLock
                            End If
                        Next
                    Next
                Else
                    ' With no Down notes, SetTimerRearm is still called once and the value is set
                    ' in a single jump.
                    If _TimerOnStop IsNot Nothing Then
                        SyncLock _TimerOnStopLock
                            _TimerOnStop.SetTimerRearm()
                        End SyncLock
                    End If

                    _Value = newValue
                End If
            Else
                _Value = newValue
            End If

        End Sub

#End Region

#Region "Protected & Internals"
        ''' <summary>
        ''' Only the first child added starts enabled; later children stay disabled until
        ''' ActiveComposants selects them.
        ''' </summary>
        Public Overrides Sub Add(ByVal comp As ComposantCollection)
            comp.Enabled = (Count = 0)
            MyBase.Add(comp)
        End Sub

        ''' <summary>
        ''' The absolute target is checked against the bounds before ChangeValue runs, and an
        ''' out-of-range value throws a plain Exception.
        ''' </summary>
        Public Overridable Sub SetValue(ByVal NewValue As Byte, Optional ByVal EventsToSend As SendStateType = SendStateType.All, Optional ByVal forcedEvents As SendStateType = SendStateType.None)
            If NewValue < MinValue Or NewValue > MaxValue Then
                Throw New Exception("Value out of bounds.")
            End If

            ChangeValue(NewValue, False, EventsToSend, forcedEvents)
        End Sub

        ''' <summary>
        ''' Relative upward move of Nb; this path cannot force any notification.
        ''' </summary>
        Public Overridable Sub SetUp(ByVal Nb As Byte, Optional ByVal EventsToSend As SendStateType = SendStateType.All)
            ChangeValue(Nb, True, EventsToSend, SendStateType.None)
        End Sub

        ''' <summary>
        ''' Moves up by one resolution step.
        ''' </summary>
        Public Overridable Sub SetUp(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
            SetUp(_ValueResolution, EventsToSend)
        End Sub

        ''' <summary>
        ''' Passes a negative delta, so ChangeValue takes the DownValue path.
        ''' </summary>
        Public Overridable Sub SetDown(ByVal Nb As Byte, Optional ByVal EventsToSend As SendStateType = SendStateType.All)
            ChangeValue(-Nb, True, EventsToSend, SendStateType.None)
        End Sub

        Public Overridable Sub SetDown(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
            SetDown(_ValueResolution, EventsToSend)
        End Sub

        ''' <summary>
        ''' Returns without any events when the value is already at MaxValue.
        ''' </summary>
        Public Overridable Sub SetMax(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
            If _Value = Me.MaxValue Then
                Exit Sub
            End If

            ChangeValue(MaxValue, False, EventsToSend, SendStateType.None)
        End Sub

        ''' <summary>
        ''' Returns without any events when the value is already at MinValue.
        ''' </summary>
        Public Overridable Sub SetMin(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
            If _Value = Me.MinValue Then
                Exit Sub
            End If

            ChangeValue(MinValue, False, EventsToSend, SendStateType.None)
        End Sub

        Public Overridable Sub SetStart()
            Me.SetStart(True)
        End Sub

        ''' <summary>
        ''' Does nothing if already started. Otherwise, under the lock, it marks the composant
        ''' started, calls SetTimerRearm on the stop timer if there is one, and sends every Start
        ''' note when withEvents is true.
        ''' </summary>
        Public Overridable Sub SetStart(ByVal [withEvents] As Boolean)
            Dim n As NoteEvent

            SyncLock _TimerOnStopLock
                If _IsStart Then
                    Exit Sub
                Else
                    _IsStart = True
                    If _TimerOnStop IsNot Nothing Then
                        _TimerOnStop.SetTimerRearm()
                    End If

                    If [withEvents] Then
                        For Each n In _NotesOut.FindAll(NoteEvent.EventType.Start)
                            SendStartEvent(Me, n.ToMidiNote(Me, 0, 0), 0)
                        Next
                    End If
                End If
            End SyncLock
        End Sub

        Public Overridable Sub SetStop()
            SetStop(True)
        End Sub

        ''' <summary>
        ''' Always clears both direction flags, so the next move in either direction gets speed 0.
        ''' Only a started composant is actually stopped: SetTimerStop is called on the timer and
        ''' Stop notes are sent when withEvents is true.
        ''' </summary>
        Public Overridable Sub SetStop(ByVal [withEvents] As Boolean)
            Dim n As NoteEvent

            SyncLock _TimerOnStopLock
                _LastMoveIsUp = False
                _LastMoveIsDown = False

                If Not _IsStart Then
                    Exit Sub
                Else
                    _IsStart = False
                    If _TimerOnStop IsNot Nothing Then
                        _TimerOnStop.SetTimerStop()
                    End If

                    If [withEvents] Then
                        For Each n In _NotesOut.FindAll(NoteEvent.EventType.Stop)
                            SendStopEvent(Me, n.ToMidiNote(Me, 0, 0), 0)
                        Next
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Raises Change while Enabled. If linked, and this composant is an enabled output with at
        ''' least one Start note, it then copies its value into the linked composant with all
        ''' events.
        ''' </summary>
        Protected Sub SendChangeEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer, ByVal speed As Byte)
            If Enabled Then
                RaiseEvent Change(sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Start).Count > 0 Then

                    _LinkedComposant.SetValue(sender.Value, SendStateType.All, SendStateType.None)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The current value is pushed to the linked composant only when the two values differ and
        ''' this composant is not endless.
        ''' </summary>
        Protected Sub SendUpEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer, ByVal speed As Byte)
            If Enabled Then
                RaiseEvent Up(sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Up).Count > 0 Then

                    If _LinkedComposant.Value <> _Value Then
                        If Not _IsEndless Then
                            _LinkedComposant.SetValue(sender.Value, SendStateType.All, SendStateType.None)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same rules as SendUpEvent, gated on Down notes.
        ''' </summary>
        Protected Sub SendDownEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer, ByVal speed As Byte)
            If Enabled Then
                RaiseEvent Down(sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Down).Count > 0 Then

                    If _LinkedComposant.Value <> _Value Then
                        If Not _IsEndless Then
                            _LinkedComposant.SetValue(sender.Value, SendStateType.All, SendStateType.None)
                        End If
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Drives the linked composant to its own MaxValue rather than copying the number, so
        ''' linked composants with different ranges meet at their ends.
        ''' </summary>
        Protected Sub SendMaxEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer, ByVal speed As Byte)
            If Enabled Then
                RaiseEvent MaxValueEvent(sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Max).Count > 0 Then

                    _LinkedComposant.SetMax(SendStateType.All)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Drives the linked composant to its own MinValue, gated on Min notes.
        ''' </summary>
        Protected Sub SendMinEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer, ByVal speed As Byte)
            If Enabled Then
                RaiseEvent MinValueEvent(sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Min).Count > 0 Then

                    _LinkedComposant.SetMin(SendStateType.All)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Starts the linked composant only when it is stopped and this composant is an enabled
        ''' output with Start notes.
        ''' </summary>
        Protected Sub SendStartEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer)
            If Enabled Then
                RaiseEvent Start(sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Start).Count > 0 AndAlso _
                        _LinkedComposant.IsStopped Then

                    _LinkedComposant.SetStart()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stops the linked composant only when it is started and this composant is an enabled
        ''' output with Stop notes.
        ''' </summary>
        Protected Sub SendStopEvent(ByVal sender As Composant, ByVal Note As MidiNote, ByVal DeltaValue As Integer)
            If Enabled Then
                RaiseEvent [Stop](sender, New ComposantChangeEventArgs(Note, DeltaValue))
            End If

            If _LinkedComposant IsNot Nothing Then
                If Me.IsOutput AndAlso _
                        Enabled AndAlso _
                        _NotesOut.FindAll(NoteEvent.EventType.Stop).Count > 0 AndAlso _
                        _LinkedComposant.IsStarted Then

                    _LinkedComposant.SetStop()
                End If
            End If
        End Sub
#End Region

#Region "Privates"
#End Region
#End Region

#Region "Events Handlers"
#Region "Publics"
#End Region

#Region "Privates"
        Private Sub _LinkedComposant_Change(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Actionners.ComposantChangeEventArgs) Handles _LinkedComposant.Change
            ' Acts only while this composant is enabled and an input. If either side is endless,
            ' the delta is applied relatively so that wrapping carries over; otherwise the linked
            ' value is copied, which sends nothing when it already matches.
            If Me.Enabled And Me.IsInput Then
                ' Change la valeur interne
                If _IsEndless Then
                    ChangeValue(e.DeltaValue, True, SendStateType.All, SendStateType.None)
                ElseIf DirectCast(sender, Composant).IsEndless Then
                    ChangeValue(e.DeltaValue, True, SendStateType.All, SendStateType.None)
                Else
                    ChangeValue(DirectCast(sender, Composant).Value, False, SendStateType.All, SendStateType.None)
                End If
            End If
        End Sub

        ''' <summary>
        ''' When the timer expires, a started composant is stopped with Stop notes; a composant that
        ''' is already stopped is left alone.
        ''' </summary>
        Private Sub _TimerOnStop_OnStopEvent(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnStop.Stop
            If _IsStart Then
                Me.SetStop()
            End If
        End Sub

        ''' <summary>
        ''' Fires before the parent's enabled state changes, and only the disabling case acts. The
        ''' configured move is applied without events, then each flag in _SendStateOnDisabled
        ''' replays one state: Change through a forced SetValue, Max and Min only when the value
        ''' sits on that bound, Start only if started, and Stop through SetStop.
        ''' </summary>
        Private Sub _Parent_Enabled_Changing(ByVal sender As Object, ByVal e As ItemBaseEnabledChangingEventArgs) Handles _Parent.EnabledChanging
            If e.NewState = True Then
            Else
                Select Case _ChangeValueOnDisabled
                    Case ChangeValueType.Min
                        ' Min and Max are skipped when the value is already there, while Up and
                        ' Down always move one resolution step.
                        If Value <> Me.MinValue Then
                            Me.SetMin(SendStateType.None)
                        End If
                    Case ChangeValueType.Max
                        If Value <> Me.MaxValue Then
                            Me.SetMax(SendStateType.None)
                        End If
                    Case ChangeValueType.Up
                        Me.SetUp(ValueResolution, SendStateType.None)
                    Case ChangeValueType.Down
                        Me.SetDown(ValueResolution, SendStateType.None)
                End Select

                If _SendStateOnDisabled And SendStateType.Change Then
                    ' SetValue with the current value makes no move, so only the forced Change
                    ' notes go out.
                    Me.SetValue(_Value, SendStateType.Change, SendStateType.Change)
                End If

                If _SendStateOnDisabled And SendStateType.Max Then
                    If _Value = Me.MaxValue Then
                        ' A forced call with no move still passes through the Max branch of
                        ' ChangeValue, so the Max notes are sent and the Max child is reactivated.
                        ChangeValue(_Value, False, SendStateType.Max, SendStateType.Max)
                    End If
                End If

                If _SendStateOnDisabled And SendStateType.Min Then
                    If _Value = Me.MinValue Then
                        ChangeValue(_Value, False, SendStateType.Min, SendStateType.Min)
                    End If
                End If

                If _SendStateOnDisabled And SendStateType.Start Then
                    If _IsStart Then
                        For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Start)
                            SendStartEvent(Me, n.ToMidiNote(Me, 0, 0), 0)
                        Next
                    End If
                End If

                If _SendStateOnDisabled And SendStateType.Stop Then
                    Me.SetStop()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs after the parent's state changes, and acts only if this composant ends up enabled.
        ''' It follows the same sequence as the disabling handler but reads _ChangeValueOnEnabled
        ''' and _SendStateOnEnabled, and replays Start before Change.
        ''' </summary>
        Private Sub _Parent_Enabled_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles _Parent.EnabledChanged
            If Me.Enabled Then
                Select Case _ChangeValueOnEnabled
                    Case ChangeValueType.Min
                        If Value <> Me.MinValue Then
                            Me.SetMin(SendStateType.None)
                        End If
                    Case ChangeValueType.Max
                        If Value <> Me.MaxValue Then
                            Me.SetMax(SendStateType.None)
                        End If
                    Case ChangeValueType.Up
                        Me.SetUp(ValueResolution, SendStateType.None)
                    Case ChangeValueType.Down
                        Me.SetDown(ValueResolution, SendStateType.None)
                End Select

                If _SendStateOnEnabled And SendStateType.Start Then
                    If _IsStart Then
                        For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Start)
                            SendStartEvent(Me, n.ToMidiNote(Me, 0, 0), 0)
                        Next
                    End If
                End If

                If _SendStateOnEnabled And SendStateType.Change Then
                    Me.SetValue(_Value, SendStateType.Change, SendStateType.Change)
                End If

                If _SendStateOnEnabled And SendStateType.Max Then
                    If _Value = Me.MaxValue Then
                        ChangeValue(_Value, False, SendStateType.Max, SendStateType.Max)
                    End If
                End If

                If _SendStateOnEnabled And SendStateType.Min Then
                    If _Value = Me.MinValue Then
                        ChangeValue(_Value, False, SendStateType.Min, SendStateType.Min)
                    End If
                End If

                If _SendStateOnEnabled And SendStateType.Stop Then
                    Me.SetStop()
                End If
            End If
        End Sub

        ''' <summary>
        ''' On controller connection, the value move is applied whatever the IO mode, but states are
        ''' replayed only for an enabled output.
        ''' </summary>
        Private Sub _Parent_ControllerStateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) Handles _Parent.StateChanged
            If e.NewState = Types.StateType.Connected Then
                Select Case _ChangeValueOnControllerConnection
                    Case ChangeValueType.Min
                        If Value <> Me.MinValue Then
                            Me.SetMin(SendStateType.None)
                        End If
                    Case ChangeValueType.Max
                        If Value <> Me.MaxValue Then
                            Me.SetMax(SendStateType.None)
                        End If
                    Case ChangeValueType.Up
                        Me.SetUp(ValueResolution, SendStateType.None)
                    Case ChangeValueType.Down
                        Me.SetDown(ValueResolution, SendStateType.None)
                End Select

                If Me.IsOutput AndAlso _
                        Me.Enabled Then

                    If _SendStateOnControllerConnection And SendStateType.Change Then
                        Me.SetValue(_Value, SendStateType.Change, SendStateType.Change)
                    End If

                    If _SendStateOnControllerConnection And SendStateType.Max Then
                        If _Value = Me.MaxValue Then
                            ' Max and Min are raised once directly, with no note and a delta of 0,
                            ' and then again through a forced ChangeValue that sends the Max or
                            ' Min notes.
                            SendMaxEvent(Me, Nothing, 0, 1)
                            ChangeValue(_Value, False, SendStateType.Max, SendStateType.Max)
                        End If
                    End If

                    If _SendStateOnControllerConnection And SendStateType.Min Then
                        If _Value = Me.MinValue Then
                            SendMinEvent(Me, Nothing, 0, 1)
                            ChangeValue(_Value, False, SendStateType.Min, SendStateType.Min)
                        End If
                    End If

                    If _SendStateOnControllerConnection And SendStateType.Start Then
                        If _IsStart Then
                            For Each n As NoteEvent In _NotesOut.FindAll(NoteEvent.EventType.Start)
                                SendStartEvent(Me, n.ToMidiNote(Me, 0, 0), 0)
                            Next
                        End If
                    End If

                    If _SendStateOnControllerConnection And SendStateType.Stop Then
                        Me.SetStop()
                    End If

                End If

            End If
        End Sub
#End Region
#End Region

#Region "Implements"

#End Region

#Region "Surcharges"
#Region "Publiques"
        ''' <summary>
        ''' The timer stop and dispose and the disposal of child collections run only when disposing
        ''' is true. The clearing of children, links and note collections runs on any first call,
        ''' and disposedValue blocks every later call.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _TimerOnStop IsNot Nothing Then
                        _TimerOnStop.SetTimerStop()
                        _TimerOnStop.Dispose()
                    End If

                    For Each coll As ComposantCollection In Me
                        coll.Dispose()
                    Next

                    _TimerOnStop = Nothing
                End If

                ' Cleared after the children are disposed, so no disposed collection stays
                ' reachable from this composant.
                Me.Clear()

                If _ActiveComposants IsNot Nothing Then
                    _ActiveComposants = Nothing
                End If

                If _LinkedComposant IsNot Nothing Then
                    _LinkedComposant = Nothing
                End If


                _NotesIn.Clear()
                _NotesIn.Dispose()
                _NotesIn = Nothing

                _NotesOut.Clear()
                _NotesOut.Dispose()
                _NotesOut = Nothing

            End If

            Me.disposedValue = True
        End Sub
#End Region

#Region "Privates & Overrides"
        ''' <summary>
        ''' Writes Enabled from InternalEnabled as an extra property along with the child
        ''' collections, then NotesIn and NotesOut as separate elements.
        ''' </summary>
        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            Dim prop As New Dictionary(Of String, Object)
            prop.Add("Enabled", InternalEnabled)

            Serializer.CollectionsWriteXml(Me, "", writer, New String() {}, prop)
            Serializer.CollectionsWriteXml(Me.NotesIn, "NotesIn", writer)
            Serializer.CollectionsWriteXml(Me.NotesOut, "NotesOut", writer)
        End Sub

        ''' <summary>
        ''' Shows the value with a bound marker, for example "0 (Min)" or "127 (Max)" on 0..127. Min
        ''' is tested first here, unlike in ChangeValue, so equal bounds show "(Min)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As String = Value.ToString()

            If Value = Me.MinValue Then
                s &= " (Min)"
            ElseIf Value = Me.MaxValue Then
                s &= " (Max)"
            End If

            Return s
        End Function
#End Region
#End Region
#End Region

    End Class
End Namespace
