<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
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
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectCont))
        Me.ComboBox = New System.Windows.Forms.ComboBox
        Me.GBxController = New System.Windows.Forms.GroupBox
        Me.TbCtrl = New System.Windows.Forms.TabControl
        Me.TabControllers = New System.Windows.Forms.TabPage
        Me.ListBoxInfos = New System.Windows.Forms.ListBox
        Me.TabEvents = New System.Windows.Forms.TabPage
        Me.ListBoxCurrentCont = New System.Windows.Forms.ListBox
        Me.TabMidi = New System.Windows.Forms.TabPage
        Me.SplitContainerMidi = New System.Windows.Forms.SplitContainer
        Me.LblMidiIn = New System.Windows.Forms.Label
        Me.ListBoxMidiIn = New System.Windows.Forms.ListBox
        Me.LblMidiOut = New System.Windows.Forms.Label
        Me.ListBoxMidiOut = New System.Windows.Forms.ListBox
        Me.LblCurrentState = New System.Windows.Forms.Label
        Me.LblState = New System.Windows.Forms.Label
        Me.Btn_Connect = New System.Windows.Forms.Button
        Me.GBxMidi = New System.Windows.Forms.GroupBox
        Me.BtnMidiOutConnect = New System.Windows.Forms.Button
        Me.BtnMidiInConnect = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.CBxMidiOut = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.CBxMidiIn = New System.Windows.Forms.ComboBox
        Me.SStrip = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLblConts = New System.Windows.Forms.ToolStripStatusLabel
        Me.TStrpPBarEvents = New System.Windows.Forms.ToolStripProgressBar
        Me.TStrpPBarMidiIn = New System.Windows.Forms.ToolStripProgressBar
        Me.TStrpPBarMidiOut = New System.Windows.Forms.ToolStripProgressBar
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.LoadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Menu_ControllerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ControllerConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ControllerPresetsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NoPresetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ControllerOptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ControllerNormalOptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ControllerAdvancedOptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ControllerAutoConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.ControllerInformationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MidiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MidiInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MidiIn_ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MidiOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MidiOut_ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutTelveFenNETToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.GBxController.SuspendLayout()
        Me.TbCtrl.SuspendLayout()
        Me.TabControllers.SuspendLayout()
        Me.TabEvents.SuspendLayout()
        Me.TabMidi.SuspendLayout()
        Me.SplitContainerMidi.Panel1.SuspendLayout()
        Me.SplitContainerMidi.Panel2.SuspendLayout()
        Me.SplitContainerMidi.SuspendLayout()
        Me.GBxMidi.SuspendLayout()
        Me.SStrip.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComboBox
        '
        Me.ComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox.DisplayMember = "NameAndUniqueIdentifier"
        Me.ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox.Enabled = False
        Me.ComboBox.FormattingEnabled = True
        Me.ComboBox.Location = New System.Drawing.Point(12, 27)
        Me.ComboBox.Name = "ComboBox"
        Me.ComboBox.Size = New System.Drawing.Size(368, 21)
        Me.ComboBox.TabIndex = 0
        Me.ComboBox.ValueMember = "NameAndUniqueIdentifier"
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
        Me.TabMidi.Controls.Add(Me.SplitContainerMidi)
        Me.TabMidi.Location = New System.Drawing.Point(4, 22)
        Me.TabMidi.Name = "TabMidi"
        Me.TabMidi.Size = New System.Drawing.Size(348, 129)
        Me.TabMidi.TabIndex = 2
        Me.TabMidi.Text = "Midi"
        Me.TabMidi.UseVisualStyleBackColor = True
        '
        'SplitContainerMidi
        '
        Me.SplitContainerMidi.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerMidi.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerMidi.Name = "SplitContainerMidi"
        Me.SplitContainerMidi.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainerMidi.Panel1
        '
        Me.SplitContainerMidi.Panel1.Controls.Add(Me.LblMidiIn)
        Me.SplitContainerMidi.Panel1.Controls.Add(Me.ListBoxMidiIn)
        Me.SplitContainerMidi.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.No
        '
        'SplitContainerMidi.Panel2
        '
        Me.SplitContainerMidi.Panel2.Controls.Add(Me.LblMidiOut)
        Me.SplitContainerMidi.Panel2.Controls.Add(Me.ListBoxMidiOut)
        Me.SplitContainerMidi.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SplitContainerMidi.Size = New System.Drawing.Size(348, 129)
        Me.SplitContainerMidi.SplitterDistance = 61
        Me.SplitContainerMidi.TabIndex = 0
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
        Me.LblCurrentState.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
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
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadToolStripMenuItem, Me.SaveToolStripMenuItem, Me.SaveAsToolStripMenuItem, Me.ToolStripSeparator3, Me.OptionsToolStripMenuItem, Me.ToolStripSeparator4, Me.QuitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'LoadToolStripMenuItem
        '
        Me.LoadToolStripMenuItem.Enabled = False
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.LoadToolStripMenuItem.Text = "Load"
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Enabled = False
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SaveToolStripMenuItem.Text = "Save"
        '
        'SaveAsToolStripMenuItem
        '
        Me.SaveAsToolStripMenuItem.Enabled = False
        Me.SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        Me.SaveAsToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SaveAsToolStripMenuItem.Text = "Save As..."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(149, 6)
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Enabled = False
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.OptionsToolStripMenuItem.Text = "Options"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(149, 6)
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.QuitToolStripMenuItem.Text = "Quit"
        '
        'Menu_ControllerToolStripMenuItem
        '
        Me.Menu_ControllerToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ControllerConnectToolStripMenuItem, Me.ToolStripSeparator1, Me.ControllerPresetsToolStripMenuItem, Me.ControllerOptionsToolStripMenuItem, Me.ControllerAutoConnectToolStripMenuItem, Me.ToolStripSeparator5, Me.ControllerInformationsToolStripMenuItem})
        Me.Menu_ControllerToolStripMenuItem.Enabled = False
        Me.Menu_ControllerToolStripMenuItem.Name = "Menu_ControllerToolStripMenuItem"
        Me.Menu_ControllerToolStripMenuItem.Size = New System.Drawing.Size(72, 20)
        Me.Menu_ControllerToolStripMenuItem.Text = "Controller"
        '
        'ControllerConnectToolStripMenuItem
        '
        Me.ControllerConnectToolStripMenuItem.Name = "ControllerConnectToolStripMenuItem"
        Me.ControllerConnectToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.ControllerConnectToolStripMenuItem.Text = "Connect/Disconnect"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(180, 6)
        '
        'ControllerPresetsToolStripMenuItem
        '
        Me.ControllerPresetsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NoPresetToolStripMenuItem})
        Me.ControllerPresetsToolStripMenuItem.Name = "ControllerPresetsToolStripMenuItem"
        Me.ControllerPresetsToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.ControllerPresetsToolStripMenuItem.Text = "Presets"
        '
        'NoPresetToolStripMenuItem
        '
        Me.NoPresetToolStripMenuItem.Name = "NoPresetToolStripMenuItem"
        Me.NoPresetToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.NoPresetToolStripMenuItem.Text = "No Preset"
        '
        'ControllerOptionsToolStripMenuItem
        '
        Me.ControllerOptionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ControllerNormalOptionsToolStripMenuItem, Me.ToolStripSeparator2, Me.ControllerAdvancedOptionsToolStripMenuItem})
        Me.ControllerOptionsToolStripMenuItem.Name = "ControllerOptionsToolStripMenuItem"
        Me.ControllerOptionsToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.ControllerOptionsToolStripMenuItem.Text = "Options"
        '
        'ControllerNormalOptionsToolStripMenuItem
        '
        Me.ControllerNormalOptionsToolStripMenuItem.Name = "ControllerNormalOptionsToolStripMenuItem"
        Me.ControllerNormalOptionsToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.ControllerNormalOptionsToolStripMenuItem.Text = "Options"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(169, 6)
        '
        'ControllerAdvancedOptionsToolStripMenuItem
        '
        Me.ControllerAdvancedOptionsToolStripMenuItem.Name = "ControllerAdvancedOptionsToolStripMenuItem"
        Me.ControllerAdvancedOptionsToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.ControllerAdvancedOptionsToolStripMenuItem.Text = "Advanced Options"
        '
        'ControllerAutoConnectToolStripMenuItem
        '
        Me.ControllerAutoConnectToolStripMenuItem.Name = "ControllerAutoConnectToolStripMenuItem"
        Me.ControllerAutoConnectToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.ControllerAutoConnectToolStripMenuItem.Text = "Auto-connect"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(180, 6)
        '
        'ControllerInformationsToolStripMenuItem
        '
        Me.ControllerInformationsToolStripMenuItem.Name = "ControllerInformationsToolStripMenuItem"
        Me.ControllerInformationsToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.ControllerInformationsToolStripMenuItem.Text = "Informations"
        '
        'MidiToolStripMenuItem
        '
        Me.MidiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiInToolStripMenuItem, Me.MidiOutToolStripMenuItem})
        Me.MidiToolStripMenuItem.Name = "MidiToolStripMenuItem"
        Me.MidiToolStripMenuItem.Size = New System.Drawing.Size(43, 20)
        Me.MidiToolStripMenuItem.Text = "Midi"
        '
        'MidiInToolStripMenuItem
        '
        Me.MidiInToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiIn_ConnectToolStripMenuItem})
        Me.MidiInToolStripMenuItem.Enabled = False
        Me.MidiInToolStripMenuItem.Name = "MidiInToolStripMenuItem"
        Me.MidiInToolStripMenuItem.Size = New System.Drawing.Size(94, 22)
        Me.MidiInToolStripMenuItem.Text = "In"
        '
        'MidiIn_ConnectToolStripMenuItem
        '
        Me.MidiIn_ConnectToolStripMenuItem.Name = "MidiIn_ConnectToolStripMenuItem"
        Me.MidiIn_ConnectToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.MidiIn_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
        '
        'MidiOutToolStripMenuItem
        '
        Me.MidiOutToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MidiOut_ConnectToolStripMenuItem})
        Me.MidiOutToolStripMenuItem.Enabled = False
        Me.MidiOutToolStripMenuItem.Name = "MidiOutToolStripMenuItem"
        Me.MidiOutToolStripMenuItem.Size = New System.Drawing.Size(94, 22)
        Me.MidiOutToolStripMenuItem.Text = "Out"
        '
        'MidiOut_ConnectToolStripMenuItem
        '
        Me.MidiOut_ConnectToolStripMenuItem.Name = "MidiOut_ConnectToolStripMenuItem"
        Me.MidiOut_ConnectToolStripMenuItem.Size = New System.Drawing.Size(183, 22)
        Me.MidiOut_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutTelveFenNETToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutTelveFenNETToolStripMenuItem
        '
        Me.AboutTelveFenNETToolStripMenuItem.Image = CType(resources.GetObject("AboutTelveFenNETToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AboutTelveFenNETToolStripMenuItem.Name = "AboutTelveFenNETToolStripMenuItem"
        Me.AboutTelveFenNETToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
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
        Me.SplitContainerMidi.Panel1.ResumeLayout(False)
        Me.SplitContainerMidi.Panel1.PerformLayout()
        Me.SplitContainerMidi.Panel2.ResumeLayout(False)
        Me.SplitContainerMidi.Panel2.PerformLayout()
        Me.SplitContainerMidi.ResumeLayout(False)
        Me.GBxMidi.ResumeLayout(False)
        Me.GBxMidi.PerformLayout()
        Me.SStrip.ResumeLayout(False)
        Me.SStrip.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents GBxController As System.Windows.Forms.GroupBox
    Friend WithEvents GBxMidi As System.Windows.Forms.GroupBox
    Friend WithEvents BtnMidiOutConnect As System.Windows.Forms.Button
    Friend WithEvents BtnMidiInConnect As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CBxMidiOut As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CBxMidiIn As System.Windows.Forms.ComboBox
    Friend WithEvents LblCurrentState As System.Windows.Forms.Label
    Friend WithEvents LblState As System.Windows.Forms.Label
    Friend WithEvents Btn_Connect As System.Windows.Forms.Button
    Friend WithEvents SStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents TStrpPBarEvents As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TStrpPBarMidiIn As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TStrpPBarMidiOut As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStripStatusLblConts As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Menu_ControllerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ControllerConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ControllerOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutTelveFenNETToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiInToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiIn_ConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiOutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MidiOut_ConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ControllerAutoConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ControllerNormalOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ControllerAdvancedOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ControllerPresetsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NoPresetToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TbCtrl As System.Windows.Forms.TabControl
    Friend WithEvents TabControllers As System.Windows.Forms.TabPage
    Friend WithEvents ListBoxInfos As System.Windows.Forms.ListBox
    Friend WithEvents TabEvents As System.Windows.Forms.TabPage
    Friend WithEvents ListBoxCurrentCont As System.Windows.Forms.ListBox
    Friend WithEvents TabMidi As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainerMidi As System.Windows.Forms.SplitContainer
    Friend WithEvents LblMidiIn As System.Windows.Forms.Label
    Friend WithEvents ListBoxMidiIn As System.Windows.Forms.ListBox
    Friend WithEvents LblMidiOut As System.Windows.Forms.Label
    Friend WithEvents ListBoxMidiOut As System.Windows.Forms.ListBox
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ControllerInformationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
