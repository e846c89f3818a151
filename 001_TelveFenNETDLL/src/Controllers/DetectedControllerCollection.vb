' A list of detected controllers searchable by plugin name and unique identifier, optionally
' narrowed by display name. Each lookup walks the items in order under SyncRoot and stops at the
' first match, so when several entries share the keys the earliest one wins. The setters call
' Contains and IndexOf from inside their own lock. This works because SyncLock can be re-entered
' by the thread that already holds it.
Namespace Controllers
    Public Class DetectedControllerCollection
        Inherits ItemBaseCollection(Of DetectedController)

        Public Sub New()
            Me.New("(Detected Controllers)")
        End Sub
        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Overloads Function Contains(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String) As Boolean
            SyncLock SyncRoot()
                For Each Cont As DetectedController In Me
                    If Cont.PluginName = PluginName And Cont.Name = Name And Cont.UniqueIdentifier = UniqueIdentifier Then Return True
                Next
            End SyncLock
            Return False
        End Function
        Public Overloads Function Contains(ByVal PluginName As String, ByVal UniqueIdentifier As String) As Boolean
            SyncLock SyncRoot()
                For Each Cont As DetectedController In Me
                    If Cont.PluginName = PluginName And Cont.UniqueIdentifier = UniqueIdentifier Then Return True
                Next
            End SyncLock
            Return False
        End Function


        ''' <summary>
        ''' Finds the matching item, then asks the base IndexOf for its position. Returns -1 when
        ''' nothing matches, including when the collection is empty.
        ''' </summary>
        Public Overloads Function IndexOf(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String) As Integer
            SyncLock SyncRoot()
                For Each Cont As DetectedController In Me
                    If Cont.PluginName = PluginName And Cont.Name = Name And Cont.UniqueIdentifier = UniqueIdentifier Then Return IndexOf(Cont)
                Next
            End SyncLock
            Return -1
        End Function
        Public Overloads Function IndexOf(ByVal PluginName As String, ByVal UniqueIdentifier As String) As Integer
            SyncLock SyncRoot()
                For Each Cont As DetectedController In Me
                    If Cont.PluginName = PluginName And Cont.UniqueIdentifier = UniqueIdentifier Then Return IndexOf(Cont)
                Next
            End SyncLock
            Return -1
        End Function

        ''' <summary>
        ''' The getter returns Nothing on a miss rather than throwing, so callers must check the
        ''' result. The setter throws when no item matches and otherwise replaces the item at the
        ''' found position.
        ''' </summary>
        Default Public Overloads Property Item(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String) As DetectedController
            Get
                SyncLock SyncRoot()
                    For Each Cont As DetectedController In Me
                        If Cont.PluginName = PluginName And Cont.UniqueIdentifier = UniqueIdentifier And Cont.Name = Name Then
                            Return Cont
                        End If
                    Next
                End SyncLock
                Return Nothing
            End Get
            Set(value As DetectedController)
                SyncLock SyncRoot()
                    If Me.Contains(PluginName, Name, UniqueIdentifier) Then
                        MyBase.Item(Me.IndexOf(PluginName, Name, UniqueIdentifier)) = value
                    Else
                        Throw New Exception(String.Format("Detected Controller (PluginName:{0}, Name:{1},UniqueIdentifier:{2}) not found.", PluginName, Name, UniqueIdentifier))
                    End If
                End SyncLock
            End Set
        End Property
        ''' <summary>
        ''' Matches on plugin name and identifier only. For example, entries ('P', 'Pad 1', 'id7')
        ''' and ('P', 'Pad 2', 'id7') both match ('P', 'id7'), and the first one in the list is
        ''' returned or replaced.
        ''' </summary>
        Default Public Overloads Property Item(ByVal PluginName As String, ByVal UniqueIdentifier As String) As DetectedController
            Get
                SyncLock SyncRoot()
                    For Each Cont As DetectedController In Me
                        If Cont.PluginName = PluginName And Cont.UniqueIdentifier = UniqueIdentifier Then
                            Return Cont
                        End If
                    Next
                End SyncLock
                Return Nothing
            End Get
            Set(value As DetectedController)
                SyncLock SyncRoot()
                    If Me.Contains(PluginName, UniqueIdentifier) Then
                        MyBase.Item(Me.IndexOf(PluginName, UniqueIdentifier)) = value
                    Else
                        Throw New Exception(String.Format("Detected Controller (PluginName:{0}, UniqueIdentifier:{1}) not found.", PluginName, UniqueIdentifier))
                    End If
                End SyncLock
            End Set
        End Property
        ''' <summary>
        ''' Builds a new collection under the default name and copies the base data. It then adds a
        ''' Clone of each DetectedController, so the items added here are new objects, independent
        ''' of the originals.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim cloned As New DetectedControllerCollection()
            SyncLock SyncRoot
                MyBase.CloneDataTo(cloned)
                For Each cont As DetectedController In Me
                    cloned.Add(cont.Clone)
                Next
            End SyncLock
            Return cloned
        End Function
    End Class
End Namespace
