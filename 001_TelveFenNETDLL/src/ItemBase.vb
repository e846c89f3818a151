' Keeps items in a named tree in which each item's path is its parent's path plus "\" and its
' name, and the root of each tree holds a sorted registry from path to item that the lookup
' methods search. Enabled, state and the virtual flag flow downward: each item handles the events
' of its WithEvents parent, updates its cached copy, and raises a matching event for its own
' children. Root, controller and lock object are recomputed the same way when a parent moves.
' Changes run in two phases: first a cancellable Changing event that children can veto through
' Cancel and CancelException, then the Changed event after the fields are updated. Renames and
' moves re-key the item in its root's registry through handlers on its own and its parent's
' events, so the registry follows the tree.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel

''' <summary>
''' An item that is itself a Controllers.Controller acts as its own controller and lock owner. Every
''' other item takes both from the nearest such ancestor, or from its root when there is none.
''' </summary>
<Serializable()> _
Public Class ItemBase
    Implements System.Xml.Serialization.IXmlSerializable, _
               System.ComponentModel.ICustomTypeDescriptor, _
               IDisposable, _
               ICloneable


#Region "Attributes"

#Region "with getters / setters..."
    ''' <summary>
    ''' Parent path of a parentless item, so a root's Path comes out as "\\" followed by its name,
    ''' e.g. "\\Main".
    ''' </summary>
    Private Const _RootPath As String = "\"
    ''' <summary>
    ''' RelativePath puts this prefix in place of the controller's path, e.g. "~\A\B" for
    ''' "\\Ctrl\A\B" under a controller at "\\Ctrl".
    ''' </summary>
    Private Const _RelativePathStart As String = "~"

    ''' <summary>
    ''' The constructor first registers the item under this default name, before SetName applies the
    ''' requested one.
    ''' </summary>
    Private _Name As String = "(ItemBase)"                  ' Name of the object
    ''' <summary>
    ''' The item's own setting. _Enabled is the effective value, True only when both this and
    ''' _ParentEnabled are True.
    ''' </summary>
    Private _InternalEnabled As Boolean = True
    Private _Enabled As Boolean = True
    ''' <summary>
    ''' Cached effective Enabled of the parent, refreshed by the Parent setter and by the parent's
    ''' EnabledChanged event; True when there is no parent.
    ''' </summary>
    Private _ParentEnabled As Boolean = True
    ''' <summary>
    ''' Path is built from this and _Name, so it must follow the parent's renames and moves through
    ''' OnParent_ParentAndPathChanged.
    ''' </summary>
    Private _ParentPath As String = _RootPath
    ''' <summary>
    ''' Cached state of the parent, which State returns as this item's own; Disconnected while the
    ''' item has no parent.
    ''' </summary>
    Private _ParentState As Controllers.Controller.StateType = Controllers.Controller.StateType.Disconnected
    ''' <summary>
    ''' Top of the tree this item belongs to. Registration and path lookups go through this object's
    ''' _AllItems.
    ''' </summary>
    Private _RootItemBase As ItemBase = Me
    ''' <summary>
    ''' Declared WithEvents, so assigning this field moves every Handles _Parent handler below from
    ''' the old parent to the new one.
    ''' </summary>
    Private WithEvents _Parent As ItemBase
    ''' <summary>
    ''' Me for a Controllers.Controller, otherwise inherited from the parent; Nothing when no
    ''' ancestor is a controller.
    ''' </summary>
    Private _Controller As Controllers.Controller = Nothing
    Private _Description As String = ""
#End Region


    ''' <summary>
    ''' Lock used while this item is a root or a controller itself; other items lock their
    ''' controller's or their root's object instead.
    ''' </summary>
    Private _LockObject As Object = New Object
    ''' <summary>
    ''' Returned by SyncRoot, so every item under one controller, or under one root without a
    ''' controller, locks the same object.
    ''' </summary>
    Private _SyncRootObject As Object = _LockObject
    ''' <summary>
    ''' True when the item is, or lies below, the object its controller's VirtualComposants returns.
    ''' </summary>
    Private _IsVirtual As Boolean = False

#End Region


#Region "Events"
    ''' <summary>
    ''' Raised before the effective Enabled value flips. A handler can set Cancel and
    ''' CancelException to stop the change.
    ''' </summary>
    Public Event EnabledChanging As EventHandler(Of ItemBaseEnabledChangingEventArgs)
    Public Event EnabledChanged As EventHandler(Of ItemBaseEnabledChangedEventArgs)
    ''' <summary>
    ''' Relayed down the tree with the original sender, so children see the item that first raised
    ''' it.
    ''' </summary>
    Public Event StateChanged As EventHandler(Of ItemBaseStateChangedEventArgs)

    Public Event NameChanging As EventHandler(Of ItemBaseNameChangingEventArgs)
    Public Event NameChanged As EventHandler(Of ItemBaseNameChangedEventArgs)
    ''' <summary>
    ''' NewPath is the sender's own would-be path and NewParent its new parent. Children veto
    ''' through Cancel, as with EnabledChanging.
    ''' </summary>
    Public Event ParentAndPathChanging As EventHandler(Of ItemBaseParentAndPathChangingEventArgs)
    ''' <summary>
    ''' Children rebuild _ParentPath, root, controller and lock from this event, and the raising
    ''' item re-keys itself in the registry on its own raise.
    ''' </summary>
    Public Event ParentAndPathChanged As EventHandler(Of ItemBaseParentAndPathChangedEventArgs)
    ''' <summary>
    ''' Raised when IsVirtual flips, either after a move or when the parent's flag changes.
    ''' </summary>
    Public Event VirtualSateChanged As EventHandler(Of ItemBaseVirtualStateChangedEventArgs)

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Passes the default field name, so SetName finds no change and the item stays registered
    ''' under "\\(ItemBase)".
    ''' </summary>
    Public Sub New()
        MyClass.New("(ItemBase)")
    End Sub

    ''' <summary>
    ''' Each new item starts as a root of its own and registers in its own registry before it is
    ''' named.
    ''' </summary>
    Public Sub New(ByVal name As String)

        ' TryCast makes a Controllers.Controller its own controller and leaves Nothing for other
        ' types.
        _Controller = TryCast(Me, Controllers.Controller)

        ' Records where AddItem puts the item, so the first rename or move can remove that key
        ' before adding the new one.
        _OldRootItemBaseForItem = Me
        _OldPathForItem = Me.Path

        ' _RootItemBase is still Me here, so the entry goes into this item's own registry under
        ' the default path, e.g. "\\(ItemBase)".
        _RootItemBase.AddItem(Me)
        '----
        If name.Length = 0 Then

            ' An empty name becomes the runtime type name in parentheses, e.g. "(Sensor)" for a
            ' subclass named Sensor.
            Me.SetName("(" & MyClass.GetType.Name & ")")

        Else

            ' SetName validates the name and, when it differs from the default, re-keys the
            ' registry entry.
            Me.SetName(name)

        End If

    End Sub

#End Region


#Region "Properties"

    ''' <summary>
    ''' Returns or sets a value that specifies internal enabled state of the current object.
    ''' </summary>
    <XmlAttribute()> _
    <DefaultValue(GetType(Boolean), "True")> _
    <Category("Behavior")> _
    Public Overridable Property Enabled() As Boolean
        Get
            ' Effective value: False whenever the parent is disabled, whatever the item's own
            ' setting is.
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)

            ' The early exit compares against the internal setting, not the effective one.
            ' Example: internal True under a disabled parent, set to False.
            ' SetEnabledChanging(False, False) sees Enabled already False and raises nothing, so
            ' only the internal flag changes.
            SyncLock SyncRoot

                If _InternalEnabled = value Then

                    Exit Property

                End If

                ' Set only when SetEnabledChanging finds that the effective value will flip and no
                ' handler cancels.
                Dim RaiseEvents As Boolean = False

                ' The cached parent state is refreshed first. A veto from any handler or child
                ' surfaces here and is wrapped, leaving every field untouched.
                Try

                    If _Parent Is Nothing Then
                        _ParentEnabled = True
                        RaiseEvents = SetEnabledChanging(value, True)
                    Else
                        _ParentEnabled = _Parent.Enabled
                        RaiseEvents = SetEnabledChanging(value, _ParentEnabled)
                    End If

                Catch ex As Exception
                    Throw New System.NotSupportedException("Unable to change Enabled State.", ex)
                End Try

                ' The fields change only after the Changing phase has passed, so a cancelled
                ' change leaves the item as it was.
                _InternalEnabled = value

                If _Parent Is Nothing Then
                    _Enabled = _InternalEnabled
                Else
                    If _ParentEnabled Then
                        _Enabled = _InternalEnabled
                    Else
                        _Enabled = False
                    End If
                End If

                ' EnabledChanged goes out after the fields are set, so handlers and children read
                ' the new Enabled.
                If RaiseEvents Then
                    Me.SetEnabledChanged()
                End If

            End SyncLock

        End Set
    End Property

    ''' <summary>
    ''' Returns a value that specifies internal enabled state of the current object.
    ''' </summary>
    <Category("Behavior")> _
    Public ReadOnly Property InternalEnabled() As Boolean
        Get
            Return _InternalEnabled
        End Get
    End Property

    ''' <summary>
    ''' Returns or sets the specified name of the current object.
    ''' </summary>
    <XmlAttribute()> _
    <Category("Composant")> _
    Public Overridable Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' All name checks and the registry re-keying happen in SetName.
            SetName(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the custom description of the current object.
    ''' </summary>
    <XmlAttribute()> _
    <DefaultValue(GetType(String), "")> _
    <Category("Composant")> _
    Public Overridable Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            ' Unlike Name, no validation, lock or event is involved.
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the parent of the current object.
    ''' </summary>
    <Browsable(False)> _
    <XmlIgnore()> _
    Public Overridable Property Parent() As ItemBase
        Get
            Return _Parent
        End Get
        Friend Set(ByVal value As ItemBase)

            ' Friend only. It moves the item under value, or makes it a root when value is
            ' Nothing. Cancellable Changing events run first; field updates and Changed events
            ' follow.
            SyncLock SyncRoot

                ' Kept so that VirtualSateChanged is raised only if the move flips the flag.
                Dim OldIsVirtual As Boolean = _IsVirtual

                Dim NewPath As String
                ' Without a parent, the new path is "\\" plus the name, the same form the
                ' constructor gives a root.
                If value Is Nothing Then
                    NewPath = _RootPath & "\" & _Name
                Else
                    NewPath = value.Path & "\" & _Name
                End If

                ' Children handle this and raise their own Changing with their new path, so a veto
                ' anywhere below stops the move before any field changes.
                Dim ParentAndPathChangingEventArgs As New ItemBaseParentAndPathChangingEventArgs(NewPath, value)
                RaiseEvent ParentAndPathChanging(Me, ParentAndPathChangingEventArgs)
                If ParentAndPathChangingEventArgs.Cancel = True Then
                    Throw New System.NotSupportedException("Unable to change parent (ParentAndPathChanging event cancelled).", ParentAndPathChangingEventArgs.CancelException)
                End If

                Dim RaiseEnabledChanged As Boolean = False

                If value Is Nothing Then

                    Try
                        ' A parentless item counts its parent as enabled, so only the internal
                        ' setting decides the new effective value.
                        RaiseEnabledChanged = SetEnabledChanging(_InternalEnabled, True)
                    Catch ex As Exception
                        Throw New System.NotSupportedException("Unable to change parent (ParentEnabledChanging event cancelled).", ex)
                    End Try

                    ' The item becomes its own root and lock owner, and its own controller if it
                    ' is one. The ParentAndPathChanged raised below moves its registry entry.
                    _RootItemBase = Me
                    _SyncRootObject = _LockObject
                    _ParentEnabled = True
                    _Enabled = _InternalEnabled
                    _ParentPath = _RootPath
                    _ParentState = Controllers.Controller.StateType.Disconnected
                    _Parent = Nothing
                    _Controller = TryCast(Me, Controllers.Controller)
                    _IsVirtual = False

                    If RaiseEnabledChanged Then
                        Me.SetEnabledChanged()
                    End If
                Else

                    Dim NewParent = value

                    Try
                        ' The new parent's effective value decides: a disabled parent disables
                        ' this item whatever _InternalEnabled is.
                        RaiseEnabledChanged = SetEnabledChanging(_InternalEnabled, value.Enabled)
                    Catch ex As Exception
                        Throw New System.NotSupportedException("Unable to change parent (ParentEnabledChanging event cancelled).", ex)
                    End Try

                    ' Adopts the parent's root, so the re-registration triggered below adds the
                    ' item to that root's registry.
                    _RootItemBase = value.RootItemBase
                    _ParentEnabled = NewParent.Enabled
                    _ParentPath = NewParent.Path
                    _ParentState = NewParent.State

                    If _ParentEnabled Then
                        _Enabled = _InternalEnabled
                    Else
                        _Enabled = False
                    End If

                    ' Assigning the WithEvents field hooks the handlers to the new parent's
                    ' events.
                    _Parent = value
                    _Controller = TryCast(Me, Controllers.Controller)
                    ' A non-controller item inherits the parent's controller, which is the parent
                    ' itself when the parent is a controller.
                    If _Controller Is Nothing AndAlso _Parent IsNot Nothing Then
                        _Controller = _Parent.Controller
                    End If

                    ' Only items under a controller can be virtual. A direct child is virtual when
                    ' it is the controller's VirtualComposants object; a deeper item copies its
                    ' parent's flag.
                    If _Controller Is Nothing Then
                        _IsVirtual = False
                    ElseIf Me._Parent.Equals(_Controller) Then
                        _IsVirtual = _Controller.VirtualComposants.Equals(Me)
                    Else
                        _IsVirtual = _Parent.IsVirtual
                    End If

                    ' Picks the item's own lock for a controller or root, the controller's lock
                    ' when there is a controller, and the root's lock otherwise.
                    If _Controller Is Nothing Then
                        If _RootItemBase.Equals(Me) Then
                            _SyncRootObject = _LockObject
                        Else
                            _SyncRootObject = _RootItemBase.SyncRoot
                        End If
                    Else
                        If _Controller.Equals(Me) Then
                            _SyncRootObject = _LockObject
                        Else
                            _SyncRootObject = _Controller.SyncRoot
                        End If
                    End If

                    NewParent = Nothing

                    If RaiseEnabledChanged Then
                        Me.SetEnabledChanged()
                    End If

                End If

                ' NewPath here is this item's own path. OnItemBase_ParentAndPathChanged re-keys
                ' the item, and children take this path as their new _ParentPath.
                Dim ParentAndPathChangedEventArgs As New ItemBaseParentAndPathChangedEventArgs(NewPath, value)
                RaiseEvent ParentAndPathChanged(Me, ParentAndPathChangedEventArgs)

                If (OldIsVirtual <> _IsVirtual) Then
                    RaiseEvent VirtualSateChanged(Me, New ItemBaseVirtualStateChangedEventArgs(_IsVirtual))
                End If

            End SyncLock

        End Set
    End Property

    ''' <summary>
    ''' Returns the controller of the current object.
    ''' </summary>
    <Browsable(False)> _
    <XmlIgnore()> _
    Public Overridable ReadOnly Property Controller() As Controllers.Controller
        Get
            Return _Controller
        End Get
    End Property

    ''' <summary>
    ''' Returns the root parent (or Me if not exists).
    ''' </summary>
    <Browsable(False)> _
    <XmlIgnore()> _
    Public ReadOnly Property RootItemBase() As ItemBase
        Get
            Return _RootItemBase
        End Get
    End Property


    ''' <summary>
    ''' Returns the full path of the current object (readonly).
    ''' </summary>
    <XmlIgnore()> _
    <Category("Behavior")> _
    Public ReadOnly Property Path() As String
        Get

            ' Built on each call from the cached parent path, e.g. _ParentPath "\\Main" and name
            ' "A" give "\\Main\A".
            SyncLock SyncRoot

                Return _ParentPath & "\" & _Name

            End SyncLock

        End Get
    End Property

    ''' <summary>
    ''' Returns the relative path of the current object (readonly).
    ''' </summary>
    <XmlIgnore()> _
    <Category("Behavior")> _
    Public ReadOnly Property RelativePath() As String
        Get

            ' Strips the controller's path from the full path; an item with a parent but no
            ' controller gets its full path.
            SyncLock SyncRoot

                If _Parent Is Nothing Then
                    ' A parentless item gets a single backslash, e.g. "\Main", unlike its Path
                    ' "\\Main".
                    Return _RootPath & Name
                Else
                    If _Controller Is Nothing Then
                        Return Path
                    Else
                        ' Example: controller path "\\Ctrl" and Path "\\Ctrl\A\B". The first 6
                        ' characters are removed, giving "~\A\B".
                        Return _RelativePathStart & Me.Path.Remove(0, _Controller.Path.Length)
                    End If
                End If
            End SyncLock

        End Get
    End Property

    ''' <summary>
    ''' Returns the state of the current object.
    ''' </summary>
    <Category("Behavior")> _
    Public Overridable ReadOnly Property State() As Controllers.Controller.StateType
        Get
            ' The parent's state as last relayed through StateChanged; Disconnected for a
            ' parentless item.
            Return _ParentState
        End Get
    End Property

    ''' <summary>
    ''' Always True; callers synchronise on SyncRoot.
    ''' </summary>
    <XmlIgnore()> _
    <Browsable(False)> _
    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return True
        End Get
    End Property

    <XmlIgnore()> _
    <Browsable(False)> _
    Public Overridable ReadOnly Property SyncRoot() As Object
        Get
            Return _SyncRootObject
        End Get
    End Property


    ''' <summary>
    ''' Kept in step by the Parent setter and by the parent's VirtualSateChanged event.
    ''' </summary>
    <Category("Behavior")> _
    Public ReadOnly Property IsVirtual() As Boolean
        Get
            Return _IsVirtual
        End Get
    End Property

#End Region


#Region "Read only functions"


    ''' <summary>
    ''' Must run on the root, whose _AllItems it reads. It walks the ancestors' paths from nearest
    ''' to farthest and returns the first registered one whose type, or a base type, equals the
    ''' given type.
    ''' </summary>
    Private Function GetFirstParentWithTypeFrom(ByVal type As System.Type, ByVal CompPath As String) As ItemBase

        ' Example: "\\Root\A\B" becomes "Root\A\B", which splits into Root, A and B.
        Dim tmpPath As String = CompPath.Remove(0, 2) 'retire la chaîne "\\"

        Dim Tab() As String = tmpPath.Split(New Char() {"\"c})
        Dim TabLen As Integer = Tab.Length

        SyncLock _AllItemsLock

            ' A root path has one segment and no ancestors, so Nothing is returned.
            If (TabLen >= 2) Then

                Dim Path As String
                ' Starts at the parent. With three segments, i runs 1 then 0, trying "\\Root\A"
                ' and then "\\Root"; the item's own path is never tried.
                For i As Integer = (TabLen - 2) To 0 Step -1

                    Path = "\"
                    For x As Integer = 0 To i
                        Path = Path & "\" & Tab(x)
                    Next

                    If (_AllItems.ContainsKey(Path)) Then

                        Dim tmpComp As ItemBase = Me._AllItems(Path)

                        Dim myType As System.Type = tmpComp.GetType

                        ' Compares exact types up the inheritance chain. The loop stops before
                        ' Object, so passing Object never matches.
                        Do While myType.BaseType IsNot Nothing

                            If (myType.Equals(type)) Then
                                Return tmpComp
                            End If

                            myType = myType.BaseType
                        Loop

                    End If

                Next

            End If

        End SyncLock

        Return Nothing
    End Function

    Public Function GetFirstParentWithType(ByVal type As System.Type) As ItemBase

        ' Delegated to the root, because the root's registry holds the paths.
        Return _RootItemBase.GetFirstParentWithTypeFrom(type, Me.Path)

    End Function


    ''' <summary>
    ''' On the root, this is an exact lookup by full path, e.g. "\\Main\A". Below the root, it scans
    ''' the root's registry in key order and returns the first entry whose key starts with both this
    ''' item's path and the argument.
    ''' </summary>
    Public Overridable Function GetChildItemBase(ByVal path As String) As ItemBase

        SyncLock Me._AllItemsLock

            If Me.Equals(_RootItemBase) Then

                If (_AllItems.ContainsKey(path)) Then

                    Return _AllItems(path)

                End If

            Else

                For Each KeyValue As KeyValuePair(Of String, ItemBase) In _RootItemBase.GetAllChildsItemBase

                    If (KeyValue.Key.StartsWith(Me.Path) And KeyValue.Key.StartsWith(path)) Then

                        Return KeyValue.Value

                    End If

                Next

            End If

            ' Nothing when no key matches.
            Return Nothing

        End SyncLock

    End Function

    ''' <summary>
    ''' The root returns its own registry object, not a copy, so later changes to it show through.
    ''' Other items get a new dictionary of the entries under their path, their own entry included.
    ''' </summary>
    Public Overridable Function GetAllChildsItemBase() As SortedDictionary(Of String, ItemBase)

        SyncLock _RootItemBase._AllItemsLock

            If Me.Equals(_RootItemBase) Then

                Return _AllItems

            Else

                Dim tmpSortedDict As New SortedDictionary(Of String, ItemBase)

                For Each KeyValue As KeyValuePair(Of String, ItemBase) In _RootItemBase._AllItems

                    If (KeyValue.Key.StartsWith(Me.Path) And KeyValue.Key.StartsWith(Me.Path)) Then

                        tmpSortedDict.Add(KeyValue.Key, KeyValue.Value)

                    End If

                Next

                Return tmpSortedDict

            End If

        End SyncLock

    End Function


#End Region


#Region "Access / Manage functions"

    ''' <summary>
    ''' The checks run before the lock. The rename then goes through NameChanging (cancellable), the
    ''' field update, NameChanged and ParentAndPathChanged, in that order.
    ''' </summary>
    Private Sub SetName(ByVal newName As String)

        If newName.Length = 0 Then
            Throw New System.NotSupportedException("Name can't be empty.")
        End If

        ' "\" separates path segments and "~" starts a relative path, so neither may appear in a
        ' name.
        Dim forbiddenChar As String = "\~"

        For Each c As Char In forbiddenChar.ToCharArray
            If newName.Contains(c) Then
                Throw New System.NotSupportedException("Illegal character '" & c & " ' in name.")
            End If
        Next

        ' A name may not equal a property of this type whose types, as Helper.GetAllType reports
        ' them, include one named from ItemBaseCollection; the Parent property is skipped.
        For Each minfo As System.Reflection.PropertyInfo In Me.GetType.GetProperties

            If (minfo.Name.Equals("Parent")) Then

            ElseIf (minfo.Name.Equals(newName)) Then

                Dim allTypes As List(Of System.Type) = Helper.GetAllType(minfo.PropertyType)

                For Each tmpType As System.Type In allTypes

                    If (tmpType.Name.StartsWith("ItemBaseCollection")) Then

                        Throw New System.NotSupportedException("Illegal name '" & minfo.Name & " '. This name is reserved.")

                    End If

                Next

            End If

        Next

        SyncLock SyncRoot

            ' The same name means no events and no registry change.
            If Not newName = Me.Name Then

                Dim oldName As String = Me.Name

                Dim e As New ItemBaseNameChangingEventArgs(newName, oldName)
                RaiseEvent NameChanging(Me, e)

                ' A vetoed rename throws with the handler's exception inside, before _Name
                ' changes.
                If e.Cancel Then
                    Throw New System.NotSupportedException("Unable to set name.", e.CancelException)
                End If

                ' Set before NameChanged, so Path already gives the new key when the handler
                ' re-registers the item.
                Me._Name = newName

                ' ItemBase_NameChanged re-keys the item in its root's registry. AddItem throws
                ' if another item already has that path, and the old name is put back.
                RaiseEvent NameChanged(Me, New ItemBaseNameChangedEventArgs(newName, oldName))
                ' The children take the new path through their _Parent handlers, as after a move.
                RaiseEvent ParentAndPathChanged(Me, New ItemBaseParentAndPathChangedEventArgs(Me.Path, _Parent))

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns True only when the effective value would flip. Example: Enabled True, new internal
    ''' True, new parent False gives True and raises EnabledChanging with NewState False. When
    ''' Enabled is False, both new values must be True.
    ''' </summary>
    Private Function SetEnabledChanging(ByVal NewInternalState As Boolean, ByVal NewParentState As Boolean) As Boolean

        Dim RaiseEvents As Boolean = False

        If Me.Enabled Then
            If (NewInternalState = False) Or (NewParentState = False) Then
                RaiseEvents = True
            End If
        Else
            If (NewInternalState = True) And (NewParentState = True) Then
                RaiseEvents = True
            End If
        End If

        If RaiseEvents Then

            ' NewState is the effective value the item would have, which children combine with
            ' their own settings.
            Dim e As New ItemBaseEnabledChangingEventArgs(NewInternalState And NewParentState)
            RaiseEvent EnabledChanging(Me, e)

            ' Throws the handler's exception as is, or a plain one when none was given. The
            ' Enabled and Parent setters wrap either.
            If e.Cancel Then
                If e.CancelException Is Nothing Then
                    Throw New System.Exception("Unable to change state (cancel=true).")
                Else
                    Throw e.CancelException
                End If
            End If

        End If

        Return RaiseEvents

    End Function

    Private Sub SetEnabledChanged()

        ' Reads Enabled after the fields are updated, so the event reports the new effective
        ' value.
        RaiseEvent EnabledChanged(Me, New ItemBaseEnabledChangedEventArgs(Me.Enabled))

    End Sub

    Public Overrides Function ToString() As String

        ' Example: "ItemBase[Main]".
        Return Me.GetType.Name & "[" & _Name & "]"

    End Function

#End Region


#Region "Event Handlers"

    ''' <summary>
    ''' Each child runs the same check for its own state. A child whose effective value would flip
    ''' can veto; its exception is handed back through e, so the parent's SetEnabledChanging throws
    ''' it.
    ''' </summary>
    Private Sub OnParent_EnabledChanging(ByVal sender As Object, ByVal e As ItemBaseEnabledChangingEventArgs) _
            Handles _Parent.EnabledChanging

        SyncLock SyncRoot

            Dim RaiseEvents As Boolean = False

            Try
                RaiseEvents = SetEnabledChanging(_InternalEnabled, e.NewState)
            Catch ex As Exception
                e.Cancel = True
                e.CancelException = ex
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Applies the parent's new effective value. A parent turning off disables an enabled item, and
    ''' a parent turning on enables an item whose own setting is on. Both cases raise EnabledChanged
    ''' so the change goes further down.
    ''' </summary>
    Private Sub OnParent_EnabledChanged(ByVal sender As Object, ByVal e As ItemBaseEnabledChangedEventArgs) _
            Handles _Parent.EnabledChanged

        SyncLock SyncRoot

            If Me.Enabled And Not e.NewState Then

                _ParentEnabled = e.NewState

                If _ParentEnabled Then
                    _Enabled = _InternalEnabled
                Else
                    _Enabled = False
                End If

                SetEnabledChanged()

            ElseIf (_InternalEnabled = True) And (e.NewState = True) Then

                _ParentEnabled = e.NewState

                If _ParentEnabled Then
                    _Enabled = _InternalEnabled
                Else
                    _Enabled = False
                End If

                SetEnabledChanged()

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Keeps the parent's state as this item's State and relays the event, with the original
    ''' sender, only when the value changes.
    ''' </summary>
    Private Sub OnParent_StateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) _
            Handles _Parent.StateChanged

        SyncLock SyncRoot

            If Not (_ParentState = e.NewState) Then

                _ParentState = e.NewState
                RaiseEvent StateChanged(sender, e)

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Passes the veto chance down the tree. This item raises its own Changing with its would-be
    ''' path; a parent moving to "\\X\P" gives "\\X\P\Name". A cancel below is reported back as a
    ''' cancel of the parent's change.
    ''' </summary>
    Private Sub OnParent_ParentAndPathChanging(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangingEventArgs) _
          Handles _Parent.ParentAndPathChanging

        SyncLock SyncRoot

            ' Nothing to check when the parent's new path equals the cached one.
            If Not e.NewPath = _ParentPath Then

                Dim ParentAndPathChangingEventArgs As New ItemBaseParentAndPathChangingEventArgs(e.NewPath & "\" & _Name, e.NewParent)
                RaiseEvent ParentAndPathChanging(Me, ParentAndPathChangingEventArgs)

                If ParentAndPathChangingEventArgs.Cancel = True Then
                    e.Cancel = True
                    e.CancelException = New System.NotSupportedException("Unable to change path.", ParentAndPathChangingEventArgs.CancelException)
                    Exit Sub
                End If

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Runs after the parent has moved or been renamed. e.NewPath is the parent's new Path, which
    ''' becomes this item's _ParentPath.
    ''' </summary>
    Private Sub OnParent_ParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) _
            Handles _Parent.ParentAndPathChanged

        SyncLock SyncRoot

            ' Static in an instance method, so each item keeps its own last-seen parent between
            ' calls.
            Static LastParent As ItemBase = Nothing

            Dim OldParentPath As String = _ParentPath
            Dim OldParentState As Controllers.Controller.StateType = _ParentState
            Dim OldRootItemBase As ItemBase = _RootItemBase

            _ParentPath = e.NewPath

            ' The parent became a root, so its RootItemBase is now the parent itself, and
            ' Disconnected is used as the state.
            If (e.NewParent Is Nothing) Then

                _ParentState = Controllers.Controller.StateType.Disconnected
                _RootItemBase = _Parent.RootItemBase
                _SyncRootObject = _LockObject
            Else

                _ParentState = e.NewParent.State
                _RootItemBase = e.NewParent.RootItemBase
                _SyncRootObject = _RootItemBase.SyncRoot
            End If

            ' Controller and lock are recomputed with the same rules as in the Parent setter,
            ' since the parent may now sit under another controller or root.
            _Controller = TryCast(Me, Controllers.Controller)
            If _Controller Is Nothing AndAlso _Parent IsNot Nothing Then
                _Controller = _Parent.Controller
            End If

            If _Controller Is Nothing Then
                If _RootItemBase.Equals(Me) Then
                    _SyncRootObject = _LockObject
                Else
                    _SyncRootObject = _RootItemBase.SyncRoot
                End If
            Else
                If _Controller.Equals(Me) Then
                    _SyncRootObject = _LockObject
                Else
                    _SyncRootObject = _Controller.SyncRoot
                End If
            End If

            ' Raised again only when something the children depend on has changed, or on the first
            ' call, while LastParent is still Nothing. The raise also re-keys this item through
            ' OnItemBase_ParentAndPathChanged.
            If (Not OldParentPath = _ParentPath) Or _
               (Not OldParentState = _ParentState) Or _
               (Not OldRootItemBase.Equals(_RootItemBase)) Or _
               (LastParent IsNot Nothing AndAlso Not LastParent.Equals(_Parent)) Or _
               (_Parent IsNot Nothing AndAlso Not _Parent.Equals(LastParent)) Then
                RaiseEvent ParentAndPathChanged(Me, New ItemBaseParentAndPathChangedEventArgs(Me.Path, Me._Parent))
            End If

            LastParent = _Parent

        End SyncLock

    End Sub

    ''' <summary>
    ''' Copies the parent's new flag and passes it on only when it differs.
    ''' </summary>
    Private Sub OnParent_VirtualSateChanged(ByVal sender As Object, ByVal e As ItemBaseVirtualStateChangedEventArgs) _
            Handles _Parent.VirtualSateChanged

        SyncLock SyncRoot

            If (_IsVirtual <> e.IsVirtual) Then
                _IsVirtual = e.IsVirtual
                RaiseEvent VirtualSateChanged(Me, New ItemBaseVirtualStateChangedEventArgs(_IsVirtual))
            End If

        End SyncLock

    End Sub

#End Region


#Region "Read/Write XML access"

    ''' <summary>
    ''' Nothing is the value IXmlSerializable.GetSchema implementations return.
    ''' </summary>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema

        Return Nothing

    End Function

    Public Overridable Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

    End Sub

    ''' <summary>
    ''' Writing is delegated to XMLHelper.Serializer.PropertiesWriteXml with this item.
    ''' </summary>
    Public Overridable Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml

        XMLHelper.Serializer.PropertiesWriteXml(Me, writer)

    End Sub

#End Region


#Region "Send event"

    ''' <summary>
    ''' Raised with the given sender under this item's lock. Children relay it through
    ''' OnParent_StateChanged and update their State.
    ''' </summary>
    Protected Sub SendState(ByVal sender As ItemBase, ByVal newState As Controllers.Controller.StateType)

        SyncLock SyncRoot
            RaiseEvent StateChanged(sender, New ItemBaseStateChangedEventArgs(newState))
        End SyncLock

    End Sub

#End Region


#Region "Path management"

    ''' <summary>
    ''' Registry of the tree this item roots; the other items register in their root's dictionary,
    ''' not their own.
    ''' </summary>
    Private _AllItemsLock As New Object
    Private _AllItems As New SortedDictionary(Of String, ItemBase)

    ''' <summary>
    ''' A second item with the same path makes Add throw, and the error is rethrown with the path in
    ''' the message.
    ''' </summary>
    Friend Sub AddItem(ByVal item As ItemBase)

        SyncLock Me._AllItemsLock
            Try
                Me._AllItems.Add(item.Path, item)
            Catch ex As Exception
                Throw New System.Exception(String.Format("key '{0}' already exits in Internal Composants Collection.", item.Path))
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Throws when the path is not registered, so callers must pass the key the item was last added
    ''' under.
    ''' </summary>
    Friend Sub RemoveItem(ByVal ItemPath As String)

        Dim ItemFound As Boolean = False

        SyncLock Me._AllItemsLock
            ItemFound = Me._AllItems.Remove(ItemPath)
            If Not (ItemFound) Then Throw New System.Exception(String.Format("'{0}' not found from Internal ItemBase Collection.", ItemPath))
        End SyncLock

    End Sub

    ''' <summary>
    ''' Root and path under which this item is currently registered. The handlers below move
    ''' the item from that key to its current path in its current root, and record both.
    ''' </summary>
    Private _OldRootItemBaseForItem As ItemBase = Nothing
    Private _OldPathForItem As String = _RootPath

    ''' <summary>
    ''' Adds the new key before removing the old one. A duplicate path therefore leaves the old
    ''' entry in place, restores _Name and rethrows into SetName.
    ''' </summary>
    Private Sub ItemBase_NameChanged(ByVal sender As Object, ByVal e As ItemBaseNameChangedEventArgs) Handles Me.NameChanged

        Try
            _RootItemBase.AddItem(Me)
        Catch
            _Name = e.OldName
            Throw
        End Try
        ' The old key is read from the fields, not from e, because the item may have moved to
        ' another root since it was registered.
        _OldRootItemBaseForItem.RemoveItem(_OldPathForItem)
        _OldPathForItem = Me.Path
        _OldRootItemBaseForItem = _RootItemBase

    End Sub

    ''' <summary>
    ''' Moves the entry after the parent has moved or been renamed. Removal uses the recorded key,
    ''' so a run after the key is already up to date removes and re-adds the same entry.
    ''' </summary>
    Private Sub OnParent_ParentAndPathChanged_ReRegister(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles _Parent.ParentAndPathChanged

        _OldRootItemBaseForItem.RemoveItem(_OldPathForItem)
        _RootItemBase.AddItem(Me)
        _OldPathForItem = Me.Path
        _OldRootItemBaseForItem = _RootItemBase

    End Sub
    ''' <summary>
    ''' Runs for every raise of this item's own ParentAndPathChanged, including the one SetName
    ''' raises after NameChanged has already re-keyed. The recorded key then equals Path, and the
    ''' entry is removed and added back.
    ''' </summary>
    Private Sub OnItemBase_ParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles Me.ParentAndPathChanged

        _OldRootItemBaseForItem.RemoveItem(_OldPathForItem)
        _RootItemBase.AddItem(Me)
        _OldPathForItem = Me.Path
        _OldRootItemBaseForItem = _RootItemBase

    End Sub

#End Region


#Region "ICustomTypeDescriptor Membres"

    ''' <summary>
    ''' The True argument makes TypeDescriptor ignore this ICustomTypeDescriptor, so these methods
    ''' are not called back into.
    ''' </summary>
    Public Overridable Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes

        Return TypeDescriptor.GetAttributes(Me, True)

    End Function

    Public Overridable Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName

        Return TypeDescriptor.GetClassName(Me, True)

    End Function

    Public Overridable Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName

        Return TypeDescriptor.GetComponentName(Me, True)

    End Function

    Public Overridable Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter

        Return TypeDescriptor.GetConverter(Me, True)

    End Function

    Public Overridable Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent

        Return TypeDescriptor.GetDefaultEvent(Me, True)

    End Function

    Public Overridable Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty

        Return TypeDescriptor.GetDefaultProperty(Me, True)

    End Function

    Public Overridable Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor

        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)

    End Function

    Public Overridable Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents

        Return TypeDescriptor.GetEvents(Me, True)

    End Function

    Public Overridable Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents

        Return TypeDescriptor.GetEvents(Me, attributes, True)

    End Function

    ''' <summary>
    ''' Copies the reflected properties into a new, separate collection.
    ''' </summary>
    Public Overridable Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties

        Dim propCollection As New PropertyDescriptorCollection(Nothing)
        Dim propDesc As PropertyDescriptor

        For Each propDesc In TypeDescriptor.GetProperties(Me, True)

            propCollection.Add(propDesc)

        Next propDesc
        Return propCollection

    End Function

    ''' <summary>
    ''' The attribute filter is not applied; the result is the full set from GetProperties().
    ''' </summary>
    Public Overridable Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties

        Return GetProperties()

    End Function

    ''' <summary>
    ''' Every property reported here belongs to this object itself.
    ''' </summary>
    Public Overridable Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner

        Return Me

    End Function

#End Region


#Region "IDisposable Membres"

    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then

            ' Clearing the WithEvents parent unhooks the parent's event handlers. On a root,
            ' clearing _AllItems empties the registry for the whole tree.
            If disposing Then

                _Parent = Nothing
                _RootItemBase = Nothing
                _Controller = Nothing

                _AllItemsLock = Nothing
                _AllItems.Clear()
                _AllItems = Nothing

                _LockObject = Nothing
                _SyncRootObject = Nothing

            End If

        End If
        Me.disposedValue = True

    End Sub

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region


#Region "Clone management"

    ''' <summary>
    ''' Unless a subclass overrides this, it builds a plain ItemBase with no parent, so the copy is
    ''' a root of its own.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone

        Dim clonedItemBase As New ItemBase

        SyncLock SyncRoot
            ' Copies inside this item's lock, so name and flags are read together.
            CloneDataTo(clonedItemBase)
            Return clonedItemBase
        End SyncLock

    End Function

    Friend Overridable Sub CloneDataTo(ByVal item As ItemBase)

        SyncLock SyncRoot

            With item
                ' Goes through SetName, so the copy's name is validated and re-keyed in the
                ' target's own registry, and can throw there.
                .Name = Me._Name
                ._InternalEnabled = Me._InternalEnabled
                ' The target keeps its own parent state; a parentless copy ends up with Enabled
                ' equal to the copied internal setting.
                ._Enabled = ._InternalEnabled And ._ParentEnabled
                ' The description is copied, but the parent, controller and virtual flag are not.
                .Description = Me._Description
            End With

        End SyncLock

    End Sub

#End Region

End Class
