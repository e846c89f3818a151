Imports TelveFenNET_DLL 
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated(), _
 System.CLSCompliant(True)> _
Partial Class SelectCont
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectCont))
        Me.ComboBox = New System.Windows.Forms.ComboBox()
        Me.GBxController = New System.Windows.Forms.GroupBox()
        Me.TbCtrl = New System.Windows.Forms.TabControl()
        Me.TabControllers = New System.Windows.Forms.TabPage()
        Me.ListBoxInfos = New System.Windows.Forms.ListBox()
        Me.TabEvents = New System.Windows.Forms.TabPage()
        Me.ListBoxCurrentCont = New System.Windows.Forms.ListBox()
        Me.TabMidi = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.LblMidiIn = New System.Windows.Forms.Label()
        Me.ListBoxMidiIn = New System.Windows.Forms.ListBox()
        Me.LblMidiOut = New System.Windows.Forms.Label()
        Me.ListBoxMidiOut = New System.Windows.Forms.ListBox()
        Me.LblCurrentState = New System.Windows.Forms.Label()
        Me.LblState = New System.Windows.Forms.Label()
        Me.Btn_Connect = New System.Windows.Forms.Button()
        Me.GBxMidi = New System.Windows.Forms.GroupBox()
        Me.BtnMidiOutConnect = New System.Windows.Forms.Button()
        Me.BtnMidiInConnect = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CBxMidiOut = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CBxMidiIn = New System.Windows.Forms.ComboBox()
        Me.SStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLblConts = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TStrpPBarEvents = New System.Windows.Forms.ToolStripProgressBar()
        Me.TStrpPBarMidiIn = New System.Windows.Forms.ToolStripProgressBar()
        Me.TStrpPBarMidiOut = New System.Windows.Forms.ToolStripProgressBar()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.OptionsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Menu_ControllerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Controller_ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.Menu_PresetsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Menu_PresetsToolStripComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.Menu_OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.AdvancedOptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiIn_ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MidiOut_ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutTelveFenNETToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GBxController.SuspendLayout()
        Me.TbCtrl.SuspendLayout()
        Me.TabControllers.SuspendLayout()
        Me.TabEvents.SuspendLayout()
        Me.TabMidi.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.GBxMidi.SuspendLayout()
        Me.SStrip.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComboBox
        '
        Me.ComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox.DisplayMember = "NameAndSerialNumber"
        Me.ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox.Enabled = False
        Me.ComboBox.FormattingEnabled = True
        Me.ComboBox.Location = New System.Drawing.Point(12, 27)
        Me.ComboBox.Name = "ComboBox"
        Me.ComboBox.Size = New System.Drawing.Size(368, 21)
        Me.ComboBox.TabIndex = 0
        Me.ComboBox.ValueMember = "NameAndSerialNumber"
        '
        'GBxController
        '
        Me.GBxController.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GBxController.Controls.Add(Me.TbCtrl)
        Me.GBxController.Controls.Add(Me.LblCurrentState)
        Me.GBxController.Controls.Add(Me.LblState)
        Me.GBxController.Controls.Add(Me.Btn_Connect)
        Me.GBxController.Location = New System.Drawing.Point(12, 136)
        Me.GBxController.Name = "GBxController"
        Me.GBxController.Size = New System.Drawing.Size(368, 205)
        Me.GBxController.TabIndex = 2
        Me.GBxController.TabStop = False
        Me.GBxController.Text = "Controller"
        '
        'TbCtrl
        '
        Me.TbCtrl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TbCtrl.Controls.Add(Me.TabControllers)
        Me.TbCtrl.Controls.Add(Me.TabEvents)
        Me.TbCtrl.Controls.Add(Me.TabMidi)
        Me.TbCtrl.Location = New System.Drawing.Point(6, 44)
        Me.TbCtrl.Name = "TbCtrl"
        Me.TbCtrl.SelectedIndex = 0
        Me.TbCtrl.Size = New System.Drawing.Size(356, 155)
        Me.TbCtrl.TabIndex = 7
        '
        'TabControllers
        '
        Me.TabControllers.Controls.Add(Me.ListBoxInfos)
        Me.TabControllers.Location = New System.Drawing.Point(4, 22)
        Me.TabControllers.Name = "TabControllers"
        Me.TabControllers.Padding = New System.Windows.Forms.Padding(3)
        Me.TabControllers.Size = New System.Drawing.Size(348, 129)
        Me.TabControllers.TabIndex = 0
        Me.TabControllers.Text = "Controllers"
        Me.TabControllers.UseVisualStyleBackColor = True
        '
        'ListBoxInfos
        '
        Me.ListBoxInfos.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBoxInfos.FormattingEnabled = True
        Me.ListBoxInfos.HorizontalScrollbar = True
        Me.ListBoxInfos.IntegralHeight = False
        Me.ListBoxInfos.Location = New System.Drawing.Point(6, 6)
        Me.ListBoxInfos.Name = "ListBoxInfos"
        Me.ListBoxInfos.Size = New System.Drawing.Size(336, 117)
        Me.ListBoxInfos.TabIndex = 4
        '
        'TabEvents
        '
        Me.TabEvents.Controls.Add(Me.ListBoxCurrentCont)
        Me.TabEvents.Location = New System.Drawing.Point(4, 22)
        Me.TabEvents.Name = "TabEvents"
        Me.TabEvents.Padding = New System.Windows.Forms.Padding(3)
        Me.TabEvents.Size = New System.Drawing.Size(348, 129)
        Me.TabEvents.TabIndex = 1
        Me.TabEvents.Text = "Events"
        Me.TabEvents.UseVisualStyleBackColor = True
        '
        'ListBoxCurrentCont
        '
        Me.ListBoxCurrentCont.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBoxCurrentCont.FormattingEnabled = True
        Me.ListBoxCurrentCont.IntegralHeight = False
        Me.ListBoxCurrentCont.Location = New System.Drawing.Point(6, 6)
        Me.ListBoxCurrentCont.Name = "ListBoxCurrentCont"
        Me.ListBoxCurrentCont.Size = New System.Drawing.Size(336, 117)
        Me.ListBoxCurrentCont.TabIndex = 3
        '
        'TabMidi
        '
        Me.TabMidi.Controls.Add(Me.SplitContainer1)
        Me.TabMidi.Location = New System.Drawing.Point(4, 22)
        Me.TabMidi.Name = "TabMidi"
        Me.TabMidi.Size = New System.Drawing.Size(348, 129)
        Me.TabMidi.TabIndex = 2
        Me.TabMidi.Text = "Midi"
        Me.TabMidi.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.LblMidiIn)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ListBoxMidiIn)
        Me.SplitContainer1.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.No
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.LblMidiOut)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ListBoxMidiOut)
        Me.SplitContainer1.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SplitContainer1.Size = New System.Drawing.Size(348, 129)
        Me.SplitContainer1.SplitterDistance = 61
        Me.SplitContainer1.TabIndex = 0
        '
        'LblMidiIn
        '
        Me.LblMidiIn.AutoSize = True
        Me.LblMidiIn.Location = New System.Drawing.Point(3, 3)
        Me.LblMidiIn.Name = "LblMidiIn"
        Me.LblMidiIn.Size = New System.Drawing.Size(16, 13)
        Me.LblMidiIn.TabIndex = 5
        Me.LblMidiIn.Text = "In"
        '
        'ListBoxMidiIn
        '
        Me.ListBoxMidiIn.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBoxMidiIn.FormattingEnabled = True
        Me.ListBoxMidiIn.IntegralHeight = False
        Me.ListBoxMidiIn.Location = New System.Drawing.Point(33, 3)
        Me.ListBoxMidiIn.Name = "ListBoxMidiIn"
        Me.ListBoxMidiIn.Size = New System.Drawing.Size(312, 55)
        Me.ListBoxMidiIn.TabIndex = 4
        '
        'LblMidiOut
        '
        Me.LblMidiOut.AutoSize = True
        Me.LblMidiOut.Location = New System.Drawing.Point(3, 3)
        Me.LblMidiOut.Name = "LblMidiOut"
        Me.LblMidiOut.Size = New System.Drawing.Size(24, 13)
        Me.LblMidiOut.TabIndex = 6
        Me.LblMidiOut.Text = "Out"
        '
        'ListBoxMidiOut
        '
        Me.ListBoxMidiOut.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBoxMidiOut.FormattingEnabled = True
        Me.ListBoxMidiOut.IntegralHeight = False
        Me.ListBoxMidiOut.Location = New System.Drawing.Point(33, 3)
        Me.ListBoxMidiOut.Name = "ListBoxMidiOut"
        Me.ListBoxMidiOut.Size = New System.Drawing.Size(312, 58)
        Me.ListBoxMidiOut.TabIndex = 4
        '
        'LblCurrentState
        '
        Me.LblCurrentState.Location = New System.Drawing.Point(50, 20)
        Me.LblCurrentState.Name = "LblCurrentState"
        Me.LblCurrentState.Size = New System.Drawing.Size(186, 21)
        Me.LblCurrentState.TabIndex = 5
        Me.LblCurrentState.Text = "No controller selected"
        '
        'LblState
        '
        Me.LblState.AutoSize = True
        Me.LblState.Location = New System.Drawing.Point(9, 20)
        Me.LblState.Name = "LblState"
        Me.LblState.Size = New System.Drawing.Size(35, 13)
        Me.LblState.TabIndex = 4
        Me.LblState.Text = "State:"
        '
        'Btn_Connect
        '
        Me.Btn_Connect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Btn_Connect.Enabled = False
        Me.Btn_Connect.Location = New System.Drawing.Point(242, 15)
        Me.Btn_Connect.Name = "Btn_Connect"
        Me.Btn_Connect.Size = New System.Drawing.Size(120, 23)
        Me.Btn_Connect.TabIndex = 1
        Me.Btn_Connect.Text = "Connect/Disconnect"
        Me.Btn_Connect.UseVisualStyleBackColor = True
        '
        'GBxMidi
        '
        Me.GBxMidi.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GBxMidi.Controls.Add(Me.BtnMidiOutConnect)
        Me.GBxMidi.Controls.Add(Me.BtnMidiInConnect)
        Me.GBxMidi.Controls.Add(Me.Label2)
        Me.GBxMidi.Controls.Add(Me.CBxMidiOut)
        Me.GBxMidi.Controls.Add(Me.Label1)
        Me.GBxMidi.Controls.Add(Me.CBxMidiIn)
        Me.GBxMidi.Location = New System.Drawing.Point(12, 54)
        Me.GBxMidi.Name = "GBxMidi"
        Me.GBxMidi.Size = New System.Drawing.Size(368, 76)
        Me.GBxMidi.TabIndex = 3
        Me.GBxMidi.TabStop = False
        Me.GBxMidi.Text = "Midi"
        '
        'BtnMidiOutConnect
        '
        Me.BtnMidiOutConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnMidiOutConnect.Enabled = False
        Me.BtnMidiOutConnect.Location = New System.Drawing.Point(242, 45)
        Me.BtnMidiOutConnect.Name = "BtnMidiOutConnect"
        Me.BtnMidiOutConnect.Size = New System.Drawing.Size(120, 23)
        Me.BtnMidiOutConnect.TabIndex = 5
        Me.BtnMidiOutConnect.Text = "Connect/Disconnect"
        Me.BtnMidiOutConnect.UseVisualStyleBackColor = True
        '
        'BtnMidiInConnect
        '
        Me.BtnMidiInConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnMidiInConnect.Enabled = False
        Me.BtnMidiInConnect.Location = New System.Drawing.Point(242, 18)
        Me.BtnMidiInConnect.Name = "BtnMidiInConnect"
        Me.BtnMidiInConnect.Size = New System.Drawing.Size(120, 23)
        Me.BtnMidiInConnect.TabIndex = 4
        Me.BtnMidiInConnect.Text = "Connect/Disconnect"
        Me.BtnMidiInConnect.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Port Out"
        '
        'CBxMidiOut
        '
        Me.CBxMidiOut.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CBxMidiOut.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBxMidiOut.Enabled = False
        Me.CBxMidiOut.FormattingEnabled = True
        Me.CBxMidiOut.Location = New System.Drawing.Point(53, 47)
        Me.CBxMidiOut.Name = "CBxMidiOut"
        Me.CBxMidiOut.Size = New System.Drawing.Size(183, 21)
        Me.CBxMidiOut.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Port In"
        '
        'CBxMidiIn
        '
        Me.CBxMidiIn.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CBxMidiIn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CBxMidiIn.Enabled = False
        Me.CBxMidiIn.FormattingEnabled = True
        Me.CBxMidiIn.Location = New System.Drawing.Point(53, 20)
        Me.CBxMidiIn.Name = "CBxMidiIn"
        Me.CBxMidiIn.Size = New System.Drawing.Size(183, 21)
        Me.CBxMidiIn.TabIndex = 0
        '
        'SStrip
        '
        Me.SStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLblConts, Me.TStrpPBarEvents, Me.TStrpPBarMidiIn, Me.TStrpPBarMidiOut})
        Me.SStrip.Location = New System.Drawing.Point(0, 344)
        Me.SStrip.Name = "SStrip"
        Me.SStrip.ShowItemToolTips = True
        Me.SStrip.Size = New System.Drawing.Size(392, 22)
        Me.SStrip.TabIndex = 4
        Me.SStrip.Text = "StatusStrip1"
        '
        'ToolStripStatusLblConts
        '
        Me.ToolStripStatusLblConts.AutoSize = False
        Me.ToolStripStatusLblConts.Name = "ToolStripStatusLblConts"
        Me.ToolStripStatusLblConts.Size = New System.Drawing.Size(71, 17)
        Me.ToolStripStatusLblConts.Text = "[Conts Infos]"
        Me.ToolStripStatusLblConts.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TStrpPBarEvents
        '
        Me.TStrpPBarEvents.AutoSize = False
        Me.TStrpPBarEvents.MarqueeAnimationSpeed = 16
        Me.TStrpPBarEvents.Maximum = 16
        Me.TStrpPBarEvents.Name = "TStrpPBarEvents"
        Me.TStrpPBarEvents.Size = New System.Drawing.Size(16, 16)
        Me.TStrpPBarEvents.Step = 1
        Me.TStrpPBarEvents.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.TStrpPBarEvents.ToolTipText = "Events"
        '
        'TStrpPBarMidiIn
        '
        Me.TStrpPBarMidiIn.AutoSize = False
        Me.TStrpPBarMidiIn.MarqueeAnimationSpeed = 16
        Me.TStrpPBarMidiIn.Maximum = 16
        Me.TStrpPBarMidiIn.Name = "TStrpPBarMidiIn"
        Me.TStrpPBarMidiIn.Size = New System.Drawing.Size(16, 16)
        Me.TStrpPBarMidiIn.Step = 1
        Me.TStrpPBarMidiIn.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.TStrpPBarMidiIn.ToolTipText = "Midi In"
        '
        'TStrpPBarMidiOut
        '
        Me.TStrpPBarMidiOut.AutoSize = False
        Me.TStrpPBarMidiOut.MarqueeAnimationSpeed = 16
        Me.TStrpPBarMidiOut.Maximum = 16
        Me.TStrpPBarMidiOut.Name = "TStrpPBarMidiOut"
        Me.TStrpPBarMidiOut.Size = New System.Drawing.Size(16, 16)
        Me.TStrpPBarMidiOut.Step = 1
        Me.TStrpPBarMidiOut.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.TStrpPBarMidiOut.ToolTipText = "Midi Out"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.Menu_ControllerToolStripMenuItem, Me.MidiToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.MenuStrip1.Size = New System.Drawing.Size(392, 24)
        Me.MenuStrip1.TabIndex = 5
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadToolStripMenuItem, Me.SaveToolStripMenuItem, Me.SaveAsToolStripMenuItem, Me.ToolStripSeparator3, Me.OptionsToolStripMenuItem1, Me.ToolStripSeparator4, Me.QuitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'LoadToolStripMenuItem
        '
        Me.LoadToolStripMenuItem.Enabled = False
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.LoadToolStripMenuItem.Text = "Load"
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Enabled = False
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.SaveToolStripMenuItem.Text = "Save"
        '
        'SaveAsToolStripMenuItem
        '
        Me.SaveAsToolStripMenuItem.Enabled = False
        Me.SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        Me.SaveAsToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.SaveAsToolStripMenuItem.Text = "Save As..."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(122, 6)
        '
        'OptionsToolStripMenuItem1
        '
        Me.OptionsToolStripMenuItem1.Enabled = False
        Me.OptionsToolStripMenuItem1.Name = "OptionsToolStripMenuItem1"
        Me.OptionsToolStripMenuItem1.Size = New System.Drawing.Size(125, 22)
        Me.OptionsToolStripMenuItem1.Text = "Options"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(122, 6)
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.QuitToolStripMenuItem.Text = "Quit"
        '
        'Menu_ControllerToolStripMenuItem
        '
        Me.Menu_ControllerToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Controller_ConnectToolStripMenuItem, Me.ToolStripSeparator1, Me.Menu_PresetsToolStripMenuItem, Me.Menu_OptionsToolStripMenuItem, Me.AutConnectToolStripMenuItem})
        Me.Menu_ControllerToolStripMenuItem.Enabled = False
        Me.Menu_ControllerToolStripMenuItem.Name = "Menu_ControllerToolStripMenuItem"
        Me.Menu_ControllerToolStripMenuItem.Size = New System.Drawing.Size(66, 20)
        Me.Menu_ControllerToolStripMenuItem.Text = "Controller"
        '
        'Controller_ConnectToolStripMenuItem
        '
        Me.Controller_ConnectToolStripMenuItem.Name = "Controller_ConnectToolStripMenuItem"
        Me.Controller_ConnectToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.Controller_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(167, 6)
        '
        'Menu_PresetsToolStripMenuItem
        '
        Me.Menu_PresetsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Menu_PresetsToolStripComboBox})
        Me.Menu_PresetsToolStripMenuItem.Name = "Menu_PresetsToolStripMenuItem"
        Me.Menu_PresetsToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.Menu_PresetsToolStripMenuItem.Text = "Presets"
        '
        'Menu_PresetsToolStripComboBox
        '
        Me.Menu_PresetsToolStripComboBox.Name = "Menu_PresetsToolStripComboBox"
        Me.Menu_PresetsToolStripComboBox.Size = New System.Drawing.Size(121, 21)
        '
        'Menu_OptionsToolStripMenuItem
        '
        Me.Menu_OptionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OptionsToolStripMenuItem, Me.ToolStripSeparator2, Me.AdvancedOptionsToolStripMenuItem})
        Me.Menu_OptionsToolStripMenuItem.Name = "Menu_OptionsToolStripMenuItem"
        Me.Menu_OptionsToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.Menu_OptionsToolStripMenuItem.Text = "Options"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.OptionsToolStripMenuItem.Text = "Options"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(159, 6)
        '
        'AdvancedOptionsToolStripMenuItem
        '
        Me.AdvancedOptionsToolStripMenuItem.Name = "AdvancedOptionsToolStripMenuItem"
        Me.AdvancedOptionsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.AdvancedOptionsToolStripMenuItem.Text = "Advanced Options"
        '
        'AutConnectToolStripMenuItem
        '
        Me.AutConnectToolStripMenuItem.Name = "AutConnectToolStripMenuItem"
        Me.AutConnectToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.AutConnectToolStripMenuItem.Text = "Auto-connect"
        '
        'MidiToolStripMenuItem
        '
        Me.MidiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiInToolStripMenuItem, Me.MidiOutToolStripMenuItem})
        Me.MidiToolStripMenuItem.Name = "MidiToolStripMenuItem"
        Me.MidiToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.MidiToolStripMenuItem.Text = "Midi"
        '
        'MidiInToolStripMenuItem
        '
        Me.MidiInToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiIn_ConnectToolStripMenuItem})
        Me.MidiInToolStripMenuItem.Enabled = False
        Me.MidiInToolStripMenuItem.Name = "MidiInToolStripMenuItem"
        Me.MidiInToolStripMenuItem.Size = New System.Drawing.Size(92, 22)
        Me.MidiInToolStripMenuItem.Text = "In"
        '
        'MidiIn_ConnectToolStripMenuItem
        '
        Me.MidiIn_ConnectToolStripMenuItem.Name = "MidiIn_ConnectToolStripMenuItem"
        Me.MidiIn_ConnectToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.MidiIn_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
        '
        'MidiOutToolStripMenuItem
        '
        Me.MidiOutToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiOut_ConnectToolStripMenuItem})
        Me.MidiOutToolStripMenuItem.Enabled = False
        Me.MidiOutToolStripMenuItem.Name = "MidiOutToolStripMenuItem"
        Me.MidiOutToolStripMenuItem.Size = New System.Drawing.Size(92, 22)
        Me.MidiOutToolStripMenuItem.Text = "Out"
        '
        'MidiOut_ConnectToolStripMenuItem
        '
        Me.MidiOut_ConnectToolStripMenuItem.Name = "MidiOut_ConnectToolStripMenuItem"
        Me.MidiOut_ConnectToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.MidiOut_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutTelveFenNETToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutTelveFenNETToolStripMenuItem
        '
        Me.AboutTelveFenNETToolStripMenuItem.Image = CType(resources.GetObject("AboutTelveFenNETToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AboutTelveFenNETToolStripMenuItem.Name = "AboutTelveFenNETToolStripMenuItem"
        Me.AboutTelveFenNETToolStripMenuItem.Size = New System.Drawing.Size(175, 22)
        Me.AboutTelveFenNETToolStripMenuItem.Text = "About TelveFen.NET"
        '
        'SelectCont
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 366)
        Me.Controls.Add(Me.SStrip)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.GBxMidi)
        Me.Controls.Add(Me.GBxController)
        Me.Controls.Add(Me.ComboBox)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(400, 400)
        Me.Name = "SelectCont"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "TelveFen.NET"
        Me.GBxController.ResumeLayout(False)
        Me.GBxController.PerformLayout()
        Me.TbCtrl.ResumeLayout(False)
        Me.TabControllers.ResumeLayout(False)
        Me.TabEvents.ResumeLayout(False)
        Me.TabMidi.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.GBxMidi.ResumeLayout(False)
        Me.GBxMidi.PerformLayout()
        Me.SStrip.ResumeLayout(False)
        Me.SStrip.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Controller_ConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Menu_OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdvancedOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Menu_PresetsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Menu_PresetsToolStripComboBox As System.Windows.Forms.ToolStripComboBox

End Class
