' Presents an ItemBase hierarchy as a lazily built tree beside an editor control that shows
' whichever node is selected. Setting ItemBase or changing ShowOptions clears the tree and
' rebuilds it from the root through Init_Nodes, which recurses with Expand_Nodes to fill the first
' two levels and leaves placeholder children deeper down. Expanding a placeholder node builds its
' children on demand, and collapsing throws them away again. Clicks and key releases route the
' selected node's Tag through SetComposant, which keeps the editor and the path label in step.
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Controllers
Public Class AdvancedOptions

#Region "Enum"

    ''' <summary>
    ''' Normal shows only a controller's Options under it; Advanced and any other value also show
    ''' its real and virtual components and presets.
    ''' </summary>
    Enum ShowOptionsType
        Normal
        Advanced
    End Enum

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Root of the displayed hierarchy; Nothing leaves the tree empty.
    ''' </summary>
    Dim WithEvents _ItemBase As ItemBase = Nothing

    Dim WithEvents _UC_Composant As New UC_Composant

    Private _ShowOptions As ShowOptionsType = ShowOptionsType.Normal

#End Region

#Region "Constructors"

    Public Sub New()

        Me.InitializeComponent()

        Me.SplitContainer1.Panel2.Controls.Add(_UC_Composant)
        _UC_Composant.Dock = DockStyle.Fill

        ' Puts the label into its "No selection" state before any item is assigned.
        SetComposant(Nothing)

    End Sub

#End Region

#Region "Public Properties"

    Public Property ItemBase() As ItemBase
        Get
            Return _ItemBase
        End Get
        <System.Security.Permissions.EnvironmentPermission(System.Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
        Set(ByVal value As ItemBase)

            _ItemBase = value
            ' Assigning any value, even the current one, discards the whole tree and rebuilds it
            ' from scratch.
            Me.TV.Nodes.Clear()

            If _ItemBase IsNot Nothing Then
                Init_Nodes(_ItemBase)
            End If

        End Set
    End Property

    Public Property ShowOptions() As ShowOptionsType
        Get
            Return _ShowOptions
        End Get
        Set(ByVal value As ShowOptionsType)
            ' Only a real change triggers a rebuild, since which child nodes appear depends on the
            ' mode.
            If value <> _ShowOptions Then
                _ShowOptions = value
                Me.TV.Nodes.Clear()

                If _ItemBase IsNot Nothing Then
                    Init_Nodes(_ItemBase)
                End If
            End If
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Adds one node for IB, as the root when Node is Nothing or otherwise under Node. Depth sets
    ''' how eagerly children are built: the root is level 0, its children at level 1 are filled at
    ''' once, and grandchildren at level 2 only get a placeholder.
    ''' </summary>
    Private Sub Init_Nodes(ByVal IB As ItemBase, Optional ByVal Node As TreeNode = Nothing)
        ' BeginUpdate and EndUpdate calls nest across the recursion and stay paired, so repainting
        ' resumes only when the outermost call ends.
        Me.TV.BeginUpdate()
        Dim NewNode As New TreeNode(IB.Name)
        NewNode.Tag = IB
        If Node Is Nothing Then
            Me.TV.Nodes.Add(NewNode)
            Me.TV.SelectedNode = NewNode
            NewNode.Expand()
            Expand_Nodes(NewNode)

            SetComposant(Me.TV.SelectedNode.Tag)
        Else
            Node.Nodes.Add(NewNode)
            If NewNode.Level <= 1 Then
                Expand_Nodes(NewNode)
            Else
                ' A child with no Tag marks the node as not yet built; TV_BeforeExpand looks for
                ' exactly this.
                NewNode.Nodes.Add("Wait expand")
            End If

        End If

        Try
            ' This throws when IB is not a ControllerOptionCollection, and Item(0) throws when the
            ' node has no children; both are swallowed, so the node stays as built.
            Dim Controller As ControllerOptionCollection = IB
            Select Case _ShowOptions
                Case ShowOptionsType.Normal
                    ' In Normal mode an option collection is opened and its first entry selected,
                    ' which moves the highlight without updating the editor.
                    NewNode.Expand()
                    NewNode.Nodes.Item(0).EnsureVisible()
                    TV.SelectedNode = NewNode.Nodes.Item(0)
                Case ShowOptionsType.Advanced
                Case Else
            End Select

        Catch ex As Exception
        End Try

        Me.TV.EndUpdate()
    End Sub

    ''' <summary>
    ''' Rebuilds Node's children from its Tag: each ItemBase of a list tag, then the collections of
    ''' a controller tag chosen by _ShowOptions. A tag that is neither leaves the node childless,
    ''' because the placeholder is cleared first.
    ''' </summary>
    Private Sub Expand_Nodes(ByVal Node As TreeNode)
        Me.TV.BeginUpdate()
        Node.Nodes.Clear()

        Try
            ' A tag that is not an IList, or an element that is not an ItemBase, ends this loop
            ' silently; children already added remain.
            For Each Obj As ItemBase In CType(Node.Tag, IList)
                Dim TN1 As New TreeNode(Obj.Name)
                TN1.Tag = Obj
                Init_Nodes(Obj, Node)
            Next
        Catch ex As Exception
        End Try

        Try
            Dim Ctl As Controller = Node.Tag
            Select Case _ShowOptions
                Case ShowOptionsType.Normal
                    Init_Nodes(Ctl.Options, Node)
                Case ShowOptionsType.Advanced
                    Init_Nodes(Ctl.Options, Node)
                    Init_Nodes(Ctl.RealComposants, Node)
                    Init_Nodes(Ctl.VirtualComposants, Node)
                    Init_Nodes(Ctl.Presets, Node)
                Case Else
                    Init_Nodes(Ctl.Options, Node)
                    Init_Nodes(Ctl.RealComposants, Node)
                    Init_Nodes(Ctl.VirtualComposants, Node)
                    Init_Nodes(Ctl.Presets, Node)
            End Select

        Catch ex As Exception
        End Try

        Me.TV.EndUpdate()
    End Sub

    ''' <summary>
    ''' Dropping the children on collapse means the next expand rebuilds them from the current data.
    ''' </summary>
    Private Sub Collapse_Nodes(ByVal Node As TreeNode)
        Me.TV.BeginUpdate()
        Node.Nodes.Clear()
        Node.Nodes.Add("Wait expand")
        Me.TV.EndUpdate()
    End Sub

#End Region

#Region "Event Private"

#Region "collapse / Expand"
    Private Sub TV_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TV.AfterCollapse
        Collapse_Nodes(e.Node)
    End Sub

    Private Sub TV_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TV.BeforeExpand
        ' Exactly one child with no Tag is the placeholder; any other shape means the children are
        ' already built.
        If e.Node.Nodes.Count = 1 AndAlso e.Node.Nodes.Item(0).Tag Is Nothing Then
            Expand_Nodes(e.Node)
        End If
    End Sub
#End Region

#Region "TreeView Selection"

    ''' <summary>
    ''' Keyboard navigation changes the selection without a click, so the editor is resynchronised
    ''' on key release.
    ''' </summary>
    Private Sub TV_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TV.KeyUp
        If TV.SelectedNode Is Nothing Then
            SetComposant(Nothing)
        Else
            SetComposant(Me.TV.SelectedNode.Tag)
        End If
    End Sub

    Private Sub TV_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TV.NodeMouseClick
        SetComposant(e.Node.Tag)
        TV.SelectedNode = e.Node
    End Sub

#End Region

#Region "UC_Composant"

    Private Sub Btn_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_OK.Click
        _UC_Composant.ItemBase = Nothing
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Me.Close()
    End Sub

    ''' <summary>
    ''' Reassigns the editor only when obj differs from what it already shows. If the editor rejects
    ''' obj with an InvalidCastException, it is cleared and the label emptied instead of showing a
    ''' path.
    ''' </summary>
    Private Sub SetComposant(ByVal obj As Object)
        If obj Is Nothing Then
            _UC_Composant.ItemBase = Nothing
            Lbl_Path.Text = "No selection"
        Else
            If Not obj.Equals(_UC_Composant.ItemBase) Then
                Try
                    _UC_Composant.ItemBase = obj
                Catch ex As InvalidCastException
                    _UC_Composant.ItemBase = Nothing
                    Lbl_Path.Text = ""
                    Exit Sub
                End Try
                Lbl_Path.Text = CType(obj, ItemBase).Path
            End If
        End If

    End Sub

    Private Sub Frm_Composants_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' DialogResult is set to OK on every close, including closes not started by Btn_OK.
        _UC_Composant.ItemBase = Nothing
        Me.Controls.Remove(_UC_Composant)
        _UC_Composant.Dispose()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

#End Region

#End Region

End Class
