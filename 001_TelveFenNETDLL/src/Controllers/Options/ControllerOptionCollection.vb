' Named, enabled collection of controller options addressed by option name. Replacing an option
' through the name indexer is a cancellable two-step change. ItemChanging is raised with the
' current and proposed option, and only if no handler cancels is the slot replaced and ItemChanged
' raised. Both events are raised while SyncRoot is held, so handlers run inside that lock.
Namespace Controllers.Options
    <Serializable()> _
    Public Class ControllerOptionCollection
        Inherits ItemBaseCollection(Of ControllerOption)

        Public Sub New()
            Me.New("(Options)")
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
            Me.Enabled = True
        End Sub

        Public Event ItemChanging As EventHandler(Of ControllerOptionsChangingEventArgs)
        Public Event ItemChanged As EventHandler(Of ControllerOptionsChangedEventArgs)

        ''' <summary>
        ''' The getter returns the first option with that name and throws when none exists, unlike
        ''' DetectedControllerCollection's lookups, which return Nothing.
        ''' </summary>
        Default Public Overloads Property Item(ByVal name As String) As ControllerOption
            Get
                SyncLock SyncRoot()
                    For Each opt As ControllerOption In Me
                        If opt.Name = name Then
                            Return opt
                        End If
                    Next
                End SyncLock
                Throw New Exception("Option '" & name & "' not found.")
            End Get
            Set(value As ControllerOption)
                Dim old As ControllerOption = Nothing
                Dim Changing As ControllerOptionsChangingEventArgs

                SyncLock SyncRoot()
                    ' The slot is found by value.Name, but ItemChanging's sender and ItemChanged's
                    ' option are looked up by the indexer's name argument. The two names are
                    ' therefore expected to match; otherwise those lookups hit a different entry
                    ' or throw.
                    If Me.Contains(value.Name) Then
                        old = Me(value.Name)
                        Changing = New ControllerOptionsChangingEventArgs(old, value)
                        RaiseEvent ItemChanging(Me(name), Changing)
                        If Changing.Cancel = False Then
                            Me(Me.IndexOf(old)) = value
                            RaiseEvent ItemChanged(Me, New ControllerOptionsChangedEventArgs(Me(name)))
                        End If
                    Else
                        Throw New Exception("Option '" & value.Name & "' not found.")
                    End If

                End SyncLock
            End Set
        End Property
        ''' <summary>
        ''' Each option's overridable Copy keeps its subclass, so Boolean and Integer options come
        ''' back with their typed behaviour, and integer options keep their bounds. The result is
        ''' attached to the given parent.
        ''' </summary>
        Public Overridable Function Copy(ByVal parent As ItemBase) As ControllerOptionCollection
            Dim cloned As New ControllerOptionCollection(MyBase.Name())
            cloned.Parent = parent
            Dim options As IEnumerator(Of ControllerOption) = Me.GetEnumerator()
            Dim option_i As ControllerOption
            Using options
                While options.MoveNext()
                    option_i = options.Current
                    cloned.Add(option_i.Copy())
                End While
            End Using
            Return cloned
        End Function
        Public Overrides Function Clone() As Object
            Dim cloned As New ControllerOptionCollection()
            SyncLock SyncRoot()
                MyBase.CloneDataTo(cloned)
                For Each opt As ControllerOption In Me
                    cloned.Add(opt.Clone)
                Next
            End SyncLock
            Return cloned
        End Function
    End Class

End Namespace
