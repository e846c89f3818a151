' Shows an ItemBase hierarchy in a TreeView and edits the selected item in a UC_Composant panel
' docked in the properties tab. For a Composant, it also lists the incoming and outgoing note
' events as readable sentences. Setting ItemBase, or changing ShowOptions, clears the tree and
' rebuilds it through Init_Nodes and Expand_Nodes, which call each other recursively. The root and
' its direct children are filled at once; deeper nodes get a tagless placeholder that
' TV_BeforeExpand replaces on demand, and collapsing puts the placeholder back. Clicks and key
' presses pass the selected item to SetItemBase, which fills the editor, the path label and the
' two MIDI list boxes. Each item's SyncRoot is locked while it is read.
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Controllers.Options

Public Class AdvancedOptions

    ''' <summary>
    ''' Root item of the tree; while it is Nothing the tree stays empty.
    ''' </summary>
    Private WithEvents _ItemBase As TelveFenNET_DLL.ItemBase = Nothing
    ''' <summary>
    ''' Editor panel created with the form, placed in TabProperties by the constructor and disposed
    ''' in FormClosing.
    ''' </summary>
    Private WithEvents _UC_Composant As New UC_Composant
    ''' <summary>
    ''' Decides which extra children Expand_Nodes adds; starts as Normal.
    ''' </summary>
    Private _ShowOptions As ShowOptionsType = ShowOptionsType.Normal

    ''' <summary>
    ''' Normal adds a Controller's Options under it; Advanced adds collection and linked-composant
    ''' properties found by reflection.
    ''' </summary>
    Enum ShowOptionsType
        Normal
        Advanced
    End Enum

    Public Sub New()

        ' Cette méthode est requise par le Concepteur Windows Form.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        TabProperties.Controls.Add(_UC_Composant)
        _UC_Composant.Dock = DockStyle.Fill

        ' Starts in the empty selection state: no item in the editor, "No selection" in the label
        ' and both lists empty.
        SetItemBase(Nothing)

    End Sub

    Property ItemBase() As TelveFenNET_DLL.ItemBase
        Get
            Return _ItemBase

        End Get
        <System.Security.Permissions.EnvironmentPermission(System.Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
        Set(ByVal value As TelveFenNET_DLL.ItemBase)
            ' Immediate callers must hold unrestricted EnvironmentPermission, checked when the
            ' call is linked. Unlike ShowOptions, assigning always rebuilds the tree, even with
            ' the same item.
            _ItemBase = value
            ' Clearing first means Init_Nodes, called without a parent, adds the root to an empty
            ' tree.
            TV.Nodes.Clear()
            If _ItemBase IsNot Nothing Then
                Init_Nodes(_ItemBase)
            End If
        End Set
    End Property

    Property ShowOptions() As ShowOptionsType
        Get
            Return _ShowOptions
        End Get
        Set(ByVal value As ShowOptionsType)
            ' Returns early, so setting the current mode again keeps the tree and its expansion
            ' state.
            If value = _ShowOptions Then Exit Property
            _ShowOptions = value
            TV.Nodes.Clear()
            If _ItemBase IsNot Nothing Then
                Init_Nodes(_ItemBase)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds Item as a node whose Tag is the item. Without a parent, the node becomes the root, is
    ''' selected and its item goes to the editor. Under a parent, nodes at level 0 or 1 are filled
    ''' at once through Expand_Nodes, which calls back here for each child; deeper nodes get a
    ''' placeholder. Example: root at level 0, its children at level 1 filled, grandchildren at
    ''' level 2 showing "Wait expand". Item must not be Nothing, since its SyncRoot is locked.
    ''' </summary>
    Private Sub Init_Nodes(ByVal Item As TelveFenNET_DLL.ItemBase, Optional ByVal Node As TreeNode = Nothing)
        ' BeginUpdate and EndUpdate pairs nest as this method recurses through Expand_Nodes;
        ' drawing resumes when the outermost pair ends.
        TV.BeginUpdate()
        SyncLock Item.SyncRoot
            Dim NewNode As New TreeNode(Item.Name)
            NewNode.Tag = Item
            If Node Is Nothing Then
                TV.Nodes.Add(NewNode)
                TV.SelectedNode = NewNode
                NewNode.Expand()
                Expand_Nodes(NewNode)
                ' Reads the item back through the selected node's Tag, which at this point is the
                ' new root.
                SetItemBase(CType(TV.SelectedNode.Tag, ItemBase))
            Else
                Node.Nodes.Add(NewNode)
                ' Level is read after the node joins its parent, so a direct child of the root is
                ' 1 and gets its own children now.
                If NewNode.Level <= 1 Then
                    Expand_Nodes(NewNode)
                Else
                    ' Placeholder with no Tag; TV_BeforeExpand recognises it as the single tagless
                    ' child and swaps it for the real children.
                    NewNode.Nodes.Add("Wait expand")

                End If
            End If
            Dim ControllerOptionColl As ControllerOptionCollection = TryCast(Item, ControllerOptionCollection)
            ' In normal mode an options collection is opened and its first child selected. This
            ' is skipped when the node has no child node at this point.
            If ControllerOptionColl IsNot Nothing AndAlso _ShowOptions = ShowOptionsType.Normal AndAlso NewNode.Nodes.Count > 0 Then
                NewNode.Expand()
                ' Changing TV.SelectedNode moves only the tree highlight; the editor is not
                ' updated, because only clicks and key presses call SetItemBase.
                NewNode.Nodes(0).EnsureVisible()
                TV.SelectedNode = NewNode.Nodes(0)
            End If
        End SyncLock
        TV.EndUpdate()
    End Sub

    ''' <summary>
    ''' Replaces Node's children with nodes built from Node.Tag. First, when the tag is a list, each
    ''' element becomes a child through Init_Nodes. Then the mode adds more: Normal adds a
    ''' Controller's Options, and Advanced adds properties that hold item collections or linked
    ''' composants.
    ''' </summary>
    Private Sub Expand_Nodes(ByVal Node As TreeNode)
        TV.BeginUpdate()
        ' Removes the placeholder, or any earlier children, before the real children are added.
        Node.Nodes.Clear()
        Try
            ' A tag that isn't an IList, or an element that isn't an ItemBase, throws here. The
            ' empty Catch swallows it, so the mode-specific children below are still added, but
            ' elements after a failing one are skipped.
            For Each Item As TelveFenNET_DLL.ItemBase In CType(Node.Tag, IList)
                SyncLock Item.SyncRoot
                    Dim NewNode As New TreeNode(Item.Name)
                    NewNode.Tag = Item
                    Init_Nodes(Item, Node)
                End SyncLock
            Next
        Catch ex As Exception
        End Try
        Select Case _ShowOptions
            Case ShowOptionsType.Normal
                ' Only a Controller gets its Options collection as an extra child; other items
                ' keep just their list elements.
                Dim Controller As Controller = TryCast(Node.Tag, Controller)
                If Controller IsNot Nothing Then
                    SyncLock Controller.SyncRoot
                        Init_Nodes(Controller.Options, Node)
                    End SyncLock
                End If

            Case ShowOptionsType.Advanced
                ' Walks the tag's properties by reflection; each one becomes a child only if one
                ' of the two tests below passes.
                For Each PropDesc As System.ComponentModel.PropertyDescriptor In System.ComponentModel.TypeDescriptor.GetProperties(Node.Tag)
                    ' Hidden properties marked with exactly XmlArrayAttribute are candidates for
                    ' collection children; subclasses of that attribute fail the exact type test
                    ' in ContainsAttributes.
                    If PropDesc.IsBrowsable = False And ContainsAttributes(PropDesc.Attributes, GetType(System.Xml.Serialization.XmlArrayAttribute)) Then
                        Dim isCollection As Boolean = False
                        Dim typ As Type = PropDesc.PropertyType
                        ' Climbs from the property type through its bases, stopping before Object,
                        ' and matches by name prefix. A generic name such as ItemBaseCollection`1
                        ' therefore counts, as does any type deriving from a class whose name
                        ' starts that way.
                        Do Until typ.BaseType Is Nothing
                            If typ.Name.StartsWith(GetType(ItemBaseCollection).Name) Then
                                isCollection = True
                                Exit Do
                            End If
                            typ = typ.BaseType
                        Loop
                        ' GetValue is read twice; a Nothing value adds no node, since Init_Nodes
                        ' would lock it.
                        If isCollection AndAlso PropDesc.GetValue(Node.Tag) IsNot Nothing Then
                            Init_Nodes(CType(PropDesc.GetValue(Node.Tag), TelveFenNET_DLL.ItemBase), Node)
                        End If
                    ElseIf PropDesc.IsBrowsable Then
                        Dim isLinked As Boolean = False
                        Dim typ As Type = PropDesc.PropertyType
                        Do Until typ.BaseType Is Nothing
                            If typ.Name.StartsWith(GetType(LinkedComposant).Name) Then
                                isLinked = True
                                Exit Do
                            End If
                            typ = typ.BaseType
                        Loop
                        If isLinked AndAlso PropDesc.GetValue(Node.Tag) IsNot Nothing Then
                            Init_Nodes(CType(PropDesc.GetValue(Node.Tag), TelveFenNET_DLL.ItemBase), Node)
                        End If

                    End If
                Next

        End Select

        TV.EndUpdate()
    End Sub

    ''' <summary>
    ''' True only when an attribute's runtime type equals AttributeType exactly; derived attribute
    ''' types don't match, and an empty collection gives False.
    ''' </summary>
    Private Function ContainsAttributes(ByVal AttribCol As System.ComponentModel.AttributeCollection, ByVal AttributeType As System.Type) As Boolean
        For Each CurrentAttrib As System.Attribute In AttribCol
            If CurrentAttrib.GetType.Equals(AttributeType) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Drops the loaded children and restores the placeholder, so the next expansion rebuilds them
    ''' from the current data; the expansion state of descendants is lost.
    ''' </summary>
    Private Sub Collapse_Nodes(ByVal Node As TreeNode)
        TV.BeginUpdate()
        Node.Nodes.Clear()
        Node.Nodes.Add("Wait expand")
        TV.EndUpdate()
    End Sub

    Private Sub TV_AfterCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TV.AfterCollapse
        ' Runs for every collapse, the root included.
        Collapse_Nodes(e.Node)
    End Sub

    Private Sub TV_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TV.BeforeExpand
        ' Real nodes always carry their item in Tag, so a single tagless child can only be the
        ' placeholder; nodes that are already loaded expand without being rebuilt.
        If e.Node.Nodes.Count = 1 AndAlso e.Node.Nodes(0).Tag Is Nothing Then
            Expand_Nodes(e.Node)
        End If
    End Sub

    ''' <summary>
    ''' Follows keyboard navigation. After any key is released, the editor shows the selected node's
    ''' item; a placeholder node has no Tag and so clears the editor.
    ''' </summary>
    Private Sub TV_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TV.KeyUp
        If TV.SelectedNode Is Nothing Then
            SetItemBase(Nothing)
        Else
            SetItemBase(CType(TV.SelectedNode.Tag, ItemBase))
        End If
    End Sub

    Private Sub TV_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TV.NodeMouseClick
        ' The editor is updated before the clicked node becomes selected; clicking a placeholder
        ' passes Nothing and clears the view.
        SetItemBase(CType(e.Node.Tag, ItemBase))
        TV.SelectedNode = e.Node
    End Sub

    Private Sub Btn_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_OK.Click
        ' Detaches the item from the editor before closing; FormClosing repeats this and then
        ' disposes the panel.
        _UC_Composant.ItemBase = Nothing
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shows Item in the editor, its Path in the label and, for a Composant, its NotesIn and
    ''' NotesOut as sentences in the MIDI In and MIDI Out lists. Nothing clears everything and shows
    ''' "No selection". Selecting the item already in the editor changes nothing, so the lists are
    ''' not refreshed.
    ''' </summary>
    Private Sub SetItemBase(ByVal Item As TelveFenNET_DLL.ItemBase)
        If Item Is Nothing Then
            _UC_Composant.ItemBase = Nothing
            Lbl_Path.Text = "No selection"
            ListBoxMidiIn.Items.Clear()
            ListBoxMidiOut.Items.Clear()

        ElseIf Item IsNot Nothing Then
            SyncLock Item.SyncRoot
                ' Comparing with the editor's current item skips reloading on repeated clicks or
                ' key presses.
                If Not Item.Equals(_UC_Composant.ItemBase) Then
                    Try
                        _UC_Composant.ItemBase = Item
                    Catch ex As System.InvalidCastException
                        _UC_Composant.ItemBase = Nothing
                        Lbl_Path.Text = ""
                        ListBoxMidiIn.Items.Clear()
                        ListBoxMidiOut.Items.Clear()
                        Exit Sub
                    End Try
                    ' The path is shown only after the editor has accepted the item.
                    Lbl_Path.Text = Item.Path
                    ListBoxMidiIn.Items.Clear()
                    ListBoxMidiOut.Items.Clear()
                    Dim Comp As Composant = TryCast(Item, Composant)
                    If Comp IsNot Nothing Then
                        SyncLock Comp.SyncRoot
                            ' Incoming events use the condition sentence (NoteOnly False) and
                            ' outgoing events use the send sentence (True).
                            For Each StrNote As String In ParseNoteEvent(Comp.NotesIn, False)
                                ListBoxMidiIn.Items.Add(StrNote)
                            Next
                            For Each StrNote As String In ParseNoteEvent(Comp.NotesOut, True)
                                ListBoxMidiOut.Items.Add(StrNote)
                            Next
                        End SyncLock

                    End If
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Turns each NoteEvent into one line of text, in collection order, locking the collection and
    ''' each event while reading them. An empty collection gives an empty list.
    ''' </summary>
    Private Function ParseNoteEvent(ByVal NoteEventCol As NoteEventCollection, ByVal NoteOnly As Boolean) As List(Of String)

        Dim Lst As New List(Of String)
        Lst.Clear()
        SyncLock NoteEventCol.SyncRoot
            For Each NoteEv As NoteEvent In NoteEventCol
                SyncLock NoteEv.SyncRoot
                    Dim StrNote As String = ""
                    With NoteEv
                        ' NoteOnly is True for the outgoing list. For example, a Note On with key
                        ' 60 and source A ComposantValue reads "When Event=<mode> send Note On Key=60
                        ' <channel> Velocity:ComposantValue Channel=<channel>", with the channel
                        ' appearing twice. With NoteFunc NoMidiNote the sentence ends after the
                        ' bracketed text.
                        If NoteOnly Then
                            ' The event mode opens the outgoing sentence. ToString("g") prints an
                            ' enum's name, or its number when the value has no name.
                            StrNote &= "When Event=" + .EventMode.ToString("g") & " send "
                            Select Case .NoteFunc
                                Case NoteEvent.NoteFuncType.NoMidiNote
                                    StrNote &= "[Event only with no midi note]"
                                Case NoteEvent.NoteFuncType.NoteOn
                                    StrNote &= "Note On"
                                    StrNote &= " Key=" & .KeyOrControlNumber.ToString
                                    StrNote &= " " + .Channel.ToString("g")
                                    StrNote &= " Velocity:"
                                Case NoteEvent.NoteFuncType.NoteOff
                                    ' The text ends with a space before " Key=" is added, so Note
                                    ' Off lines have two spaces there.
                                    StrNote &= "Note Off "
                                    StrNote &= " Key=" & .KeyOrControlNumber.ToString
                                    StrNote &= " " + .Channel.ToString("g")
                                    StrNote &= " Velocity:"
                                Case NoteEvent.NoteFuncType.ControlChange
                                    StrNote &= "ControlChange="
                                    StrNote &= .KeyOrControlNumber.ToString()
                                    StrNote &= " " + .Channel.ToString("g")
                                    StrNote &= " Value="
                            End Select
                            Select Case .NoteFunc
                                Case NoteEvent.NoteFuncType.NoMidiNote
                                Case Else
                                    ' Every named source prints its own name; only Value prints
                                    ' the event's number. An undefined source value, say 99,
                                    ' prints "[Unknown: 99]".
                                    Select Case .CompareSourceA
                                        Case Is = NoteEvent.CompareSourceType.ComposantValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantMinValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantMiddleValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantMaxValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantDeltaValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiNoteVelocity
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiMinValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiMiddleValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiMaxValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.Value
                                            StrNote &= .Value.ToString & "(Direct Value)"
                                        Case Else
                                            StrNote &= "[Unknown: " & .CompareSourceA.ToString("g") & "]"
                                    End Select
                                    ' None adds nothing, AddSpeed and SoustractSpeed each append a
                                    ' phrase, and any other value prints its number in brackets.
                                    Select Case .SpeedUseModeSourceA
                                        Case NoteEvent.SpeedUseType.None
                                        Case NoteEvent.SpeedUseType.AddSpeed
                                            StrNote &= " and add composant speed to value"
                                        Case NoteEvent.SpeedUseType.SoustractSpeed
                                            StrNote &= " and soustract composant speed to value"
                                        Case Else
                                            StrNote &= " [Use Speed Unknown Mode: " & .SpeedUseModeSourceA.ToString("g") & "]"
                                    End Select
                                    ' This channel text is added only for MIDI notes and follows
                                    ' the source and speed text.
                                    StrNote &= " Channel=" + .Channel.ToString("g")
                            End Select

                        Else
                            ' For example, an incoming line reads "When receive Note (Note On
                            ' Key=60 Channel=<channel>), if ComposantValue>=MidiMaxValue then Event=<mode>".
                            ' Value on either side prints the event's Value followed by
                            ' "(Direct Value)".
                            StrNote &= "When receive Note ("
                            Select Case .NoteFunc
                                Case NoteEvent.NoteFuncType.NoMidiNote
                                    StrNote &= "[Event only with no midi note]"
                                Case NoteEvent.NoteFuncType.NoteOn
                                    StrNote &= "Note On"
                                    StrNote &= " Key=" & .KeyOrControlNumber.ToString
                                    StrNote &= " Channel=" + .Channel.ToString("g")
                                    StrNote &= "),"
                                    StrNote &= " if "
                                Case NoteEvent.NoteFuncType.NoteOff
                                    StrNote &= "Note Off "
                                    StrNote &= " Key=" & .KeyOrControlNumber.ToString
                                    StrNote &= " Channel=" + .Channel.ToString("g")
                                    ' Note Off closes the bracket without the comma that Note On
                                    ' and ControlChange add.
                                    StrNote &= ")"
                                    StrNote &= " if "
                                Case NoteEvent.NoteFuncType.ControlChange
                                    StrNote &= "ControlChange="
                                    StrNote &= .KeyOrControlNumber.ToString()
                                    StrNote &= " Channel=" + .Channel.ToString("g")
                                    StrNote &= "),"
                                    StrNote &= " if "
                            End Select
                            ' For NoMidiNote, "[No Midi Note]" takes the place of source A, but
                            ' the operator, source B and event below are still appended. Example:
                            ' "When receive Note ([Event only with no midi note][No Midi
                            ' Note]=ComposantValue then Event=<mode>".
                            Select Case .NoteFunc
                                Case NoteEvent.NoteFuncType.NoMidiNote
                                    StrNote &= "[No Midi Note]"
                                Case Else
                                    Select Case .CompareSourceA
                                        Case Is = NoteEvent.CompareSourceType.ComposantValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantMinValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantMiddleValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantMaxValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.ComposantDeltaValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiNoteVelocity
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiMinValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiMiddleValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.MidiMaxValue
                                            StrNote &= .CompareSourceA.ToString("g")
                                        Case Is = NoteEvent.CompareSourceType.Value
                                            StrNote &= .Value.ToString & "(Direct Value)"
                                        Case Else
                                            StrNote &= "[Unknown: " & .CompareSourceA.ToString("g") & "]"
                                    End Select
                            End Select
                            ' The six known operators print as symbols; any other value prints
                            ' "(?)" followed by its name or number.
                            Select Case .Operation
                                Case Is = NoteEvent.OperationType.AEqualB
                                    StrNote &= "="
                                Case Is = NoteEvent.OperationType.AGreaterOrEqualThanB
                                    StrNote &= ">="
                                Case Is = NoteEvent.OperationType.AGreaterThanB
                                    StrNote &= ">"
                                Case Is = NoteEvent.OperationType.ALessOrEqualThanB
                                    StrNote &= "<="
                                Case Is = NoteEvent.OperationType.ALessThanB
                                    StrNote &= "<"
                                Case Is = NoteEvent.OperationType.AIsDifferentFromB
                                    StrNote &= "<>"
                                Case Else
                                    StrNote &= "(?)" & .Operation.ToString("g")
                            End Select
                            ' Source B is printed by the same rule as source A; if both are Value,
                            ' both sides print the same event Value.
                            Select Case .CompareSourceB
                                Case Is = NoteEvent.CompareSourceType.ComposantValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.ComposantMinValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.ComposantMiddleValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.ComposantMaxValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.ComposantDeltaValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.MidiNoteVelocity
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.MidiMinValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.MidiMiddleValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.MidiMaxValue
                                    StrNote &= .CompareSourceB.ToString("g")
                                Case Is = NoteEvent.CompareSourceType.Value
                                    StrNote &= .Value.ToString & "(Direct Value)"
                                Case Else
                                    StrNote &= "[Unknown: " & .CompareSourceB.ToString("g") & "]"
                            End Select
                            ' The event mode ends the incoming sentence, whereas it opens the
                            ' outgoing one.
                            StrNote &= " then Event=" & .EventMode.ToString("g")
                        End If
                    End With
                    Lst.Add(StrNote)
                End SyncLock
            Next
        End SyncLock
        Return Lst

    End Function

    ''' <summary>
    ''' Runs for every close, through Btn_OK or the window's close box. The editor is detached,
    ''' removed and disposed here, and DialogResult is set to OK whichever way the form closes.
    ''' </summary>
    Private Sub Frm_Composants_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        _UC_Composant.ItemBase = Nothing
        Me.Controls.Remove(_UC_Composant)
        _UC_Composant.Dispose()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
