Namespace Actionners.Composants
<Serializable()> _
Public Class Folder
    Inherits Composant

#Region "Propriétés"
    ''' <summary>
    ''' Récupère ou attribut la valeur maximum du Value (non supporté dans un Folder)
    ''' </summary>
    ''' <value>Nouvelle valeur maximum</value>
    ''' <returns>Valeur maximum actuelle</returns>
    ''' <remarks>Les valeurs sont comprises dans l'interval [<see cref="MinValue">MinValue</see> .. 255]. Si MaxValue est inferieur à <see cref="MinValue">MinValue</see> alors MaxValue prends la valeur de <see cref="MinValue">MinValue</see> auquel on ajoute un.<br />Cette propriété n'est pas accessible en écriture dans les <see cref="Folder">Folder</see>.</remarks>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Overrides Property MaxValue() As Byte
        Get
            ' MaxValue follows Count instead of a stored value.
            Return Count
        End Get
        Set(ByVal value As Byte)
            Throw New System.NotSupportedException("Unable to set MaxValue of Folders.")
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps deserialization from calling setters that always throw.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Overrides Property MinValue() As Byte
        Get
            Return MyBase.MinValue
        End Get
        Set(ByVal value As Byte)
            Throw New System.NotSupportedException("Unable to set MinValue of Folders.")
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public Overrides Property ValueResolution() As Byte
        Get
            Return MyBase.ValueResolution
        End Get
        Set(ByVal value As Byte)
            Throw New System.NotSupportedException("Unable to set ValueResolution of Folders.")
        End Set
    End Property
#End Region

#Region "Constructeurs"
    Public Sub New()
        Me.New("(Folder)")
    End Sub
    Public Sub New(ByVal name As String)
        MyBase.New(name)
        ' A folder only groups sub-components; its own value range stays fixed.
        _IOMode = IOType.Both
        _Value = 0
        _MinValue = 0
        _MaxValue = 0
        _ValueResolution = 1
        _IsEndless = False
    End Sub
#End Region

#Region "Méthodes de Composant"
    ''' <summary>
    ''' Ajoute un <see cref="ComposantCollection">ComposantCollection</see> à cet objet.
    ''' </summary>
    ''' <param name="comp"><see cref="ComposantCollection">ComposantCollection</see> à ajouter</param>
    ''' <remarks>L'état Enabled précedent est conservé.</remarks>
    Public Overloads Overrides Sub Add(ByVal comp As ComposantCollection)
        SyncLock SyncRoot
            SyncLock comp.SyncRoot
                ' The base Add may change comp.Enabled, so the previous state is saved and
                ' restored. Locks are taken as folder, then collection.
                Dim Enabled As Boolean = comp.Enabled
                MyBase.Add(comp)
                If comp.Enabled <> Enabled Then comp.Enabled = Enabled
            End SyncLock
        End SyncLock
    End Sub
#End Region

#Region "Dispose"
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            MyBase.Dispose(disposing)
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ceci a été rajouté par Visual Basic pour implémenter correctement le modèle Disposable.
    Public Overrides Sub Dispose()
        ' Ne changez pas ce code. Mettez le code nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region "Méthodes de ItemBase"
    ''' <summary>
    ''' Écrit l'objet Composant dans XML
    ''' </summary>
    ''' <param name="writer">Objet Writer</param>
    ''' <remarks></remarks>
    Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
        ' Holding SyncRoot keeps other locked writers from changing the folder while it is
        ' written.
        SyncLock SyncRoot
            MyBase.WriteXml(writer)
        End SyncLock
    End Sub
    Public Overrides Function Clone() As Object
        Dim New_Folder As New Folder()
        SyncLock SyncRoot
            ' Folder stores no data of its own, so CloneDataTo carries everything.
            CloneDataTo(New_Folder)
            With New_Folder
            End With
        End SyncLock
        Return New_Folder
    End Function
#End Region
End Class
End Namespace
