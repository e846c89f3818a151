Imports TelveFenNET_DLL.Controllers

Public NotInheritable Partial Class AboutBox

    ''' <summary>
    ''' Stays Nothing when the form is built with Nothing, and Load then prints a "no plugin" line
    ''' instead of the plugin list.
    ''' </summary>
    Private _Conts As ControllerCollection = Nothing
    '*****************************
    '* C O N S T R U C T E U R S *
    '*****************************
    '----------------
    ' Constructeur
    '----------------
    Public Sub New(ByVal Conts As ControllerCollection)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Initialisations suite à l'appel du constructeur
        _Conts = Conts

    End Sub


    ''' <summary>
    ''' Accumulates the version suffix and description in local strings and assigns them to the
    ''' controls only at the end.
    ''' </summary>
    Private Sub AboutBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '--
        ' Déclaration des variables
        '--
        Dim sAppTitle As String ' Titre de l'appli
        Dim sDescription As String ' Description
        Dim sVersion As String
        Dim sAssemblies As List(Of System.Reflection.Assembly)
        '--
        ' Titre applicatif et fenètre
        '--
        If My.Application.Info.Title <> "" Then
            sAppTitle = My.Application.Info.Title
        Else
            ' Used when Title is empty. For an assembly name such as "TelveFen.exe" the window
            ' title becomes "About TelveFen".
            sAppTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("About {0}", sAppTitle)
        '--
        ' Titre
        '--
        Me.LabelProductName.Text = My.Application.Info.ProductName
        '--
        ' Version
        '--
        Me.LabelVersion.Text = String.Format("Version {0} ", My.Application.Info.Version.ToString)
        sVersion = ""
        sDescription = ""
        sVersion = sVersion & " - Release "
        sVersion = sVersion & "[AnyCPU] "
        sVersion = sVersion & " for Microsoft Windows "
        '--
        ' Description
        '--
        ' Affiche la description de l'appli
        sDescription = sDescription & My.Application.Info.Description & vbCrLf
        ' Affiche les infos concernant l'OS utilisé
        sDescription = sDescription & "OS Informations: " & My.Computer.Info.OSFullName & ", " & My.Computer.Info.OSVersion & ", [" & My.Computer.Info.OSPlatform & "]" & vbCrLf
        sDescription = sDescription & vbCrLf
        ' Affiche combien de bits etc..
        sDescription = sDescription & "TelveFen.NET works in "
        ' IntPtr.Size gives the pointer width of the running process, not of the OS. A 32-bit
        ' process on 64-bit Windows reports 32Bits.
        If IntPtr.Size = 4 Then
            sDescription = sDescription & "32Bits"
        ElseIf IntPtr.Size = 8 Then
            sDescription = sDescription & "64Bits"
        Else
            sDescription = sDescription & "[unknown]Bits (intptr.size=" & IntPtr.Size.ToString & ")"
        End If
        ' WorkingSet is in bytes, and Fix truncates the division. For example, 52,430,900 bytes
        ' gives 51,202 Ko.
        sDescription = sDescription & " and use " & Fix(My.Application.Info.WorkingSet / 1024).ToString & "Ko of memory" & vbCrLf

        sDescription = sDescription & vbCrLf
        '--
        ' Plugins
        '--
        If _Conts IsNot Nothing Then

            ' Holding SyncRoot keeps the count and the listed plugins consistent with each other,
            ' as long as code that changes Plugins takes the same lock.
            SyncLock _Conts.Plugins.SyncRoot
                sDescription = sDescription & "Plugins loaded [" & _Conts.Plugins.Count.ToString & "]"
                sDescription = sDescription & vbCrLf
                For Each p As ControllerPlugin In _Conts.Plugins
                    sDescription = sDescription & vbTab & p.Name & " (vers. " & p.Version.ToString & ")"
                    sDescription = sDescription & vbCrLf
                Next
            End SyncLock

        Else
            sDescription = sDescription & "No Controller Collection!, No plugin loaded"
        End If

        sDescription = sDescription & vbCrLf
        '--
        ' Assemblies
        '--
        sAssemblies = New List(Of System.Reflection.Assembly)
        ' Copying into one list makes the printed count and the enumerated names come from the
        ' same set.
        sAssemblies.AddRange(My.Application.Info.LoadedAssemblies)
        sDescription = sDescription & "Assemblies loaded [" & sAssemblies.Count.ToString & "]"
        sDescription = sDescription & vbCrLf
        For Each asm As System.Reflection.Assembly In sAssemblies
            sDescription = sDescription & vbTab & asm.GetName.Name
            sDescription = sDescription & vbCrLf
        Next

        sDescription = sDescription & vbCrLf
        '
        'Ajout de l'info
        '
        Me.LabelVersion.Text &= sVersion

        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = My.Application.Info.CompanyName
        Me.TextBoxDescription.Text = sDescription

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        ' Closes the dialog; no state is saved.
        Me.Close()
    End Sub

End Class
