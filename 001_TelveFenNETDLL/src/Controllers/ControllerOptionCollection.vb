Namespace Controllers

''' <summary>
''' Collection of ControllerOption.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ControllerOptionCollection
    Inherits ItemBaseCollection(Of ControllerOption)

    ''' <summary>
    ''' Content of a ControllerOption will be changed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ItemChanging As EventHandler(Of ControllerOptionsChangingEventArgs)

    ''' <summary>
    ''' Content of a ControllerOption changed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ItemChanged As EventHandler(Of ControllerOptionsChangedEventArgs)

    Sub New()
        Me.New("(Options)")
    End Sub

    Sub New(ByVal name As String)
        MyBase.New(name)
        Enabled = True
    End Sub

    ''' <summary>
    ''' Get a ControllerOption object.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Shadows Property Item(ByVal name As String) As ControllerOption
        Get
            ' Linear search by exact name. The first match wins, so a duplicate name hides later
            ' entries.
            For Each opt As ControllerOption In Me
                If opt.Name = name Then
                    Return opt
                End If
            Next
            ' A missing name throws rather than returning Nothing.
            Throw New Exception("Option not found.")
        End Get
        Set(ByVal value As ControllerOption)
            ' Only replaces an option already present, found by the new option's name; this setter
            ' never adds.
            If Me.Contains(value.Name) Then
                Dim e As New ControllerOptionsChangingEventArgs(Me.Item(value.Name), value)
                RaiseEvent ItemChanging(Me.Item(name), e)
                ' An ItemChanging handler can stop the replacement by setting Cancel to True.
                If e.Cancel = False Then
                    MyBase.Item(MyBase.IndexOf(Me.Item(value.Name))) = value
                    RaiseEvent ItemChanged(Me, New ControllerOptionsChangedEventArgs(Me.Item(name)))
                End If
            Else
                Throw New Exception("Option '" & value.Name & "' not found.")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copy existing ControllerOptionCollection to a new object.
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Copy(ByVal parent As ItemBase) As ControllerOptionCollection
        ' Each option copies itself through its own Copy, so typed subclasses keep their type and
        ' limits. The new collection hangs under the given parent.
        Dim x As New ControllerOptionCollection(Me.Name)
        x.Parent = parent
        For Each y As ControllerOption In Me
            x.Add(y.Copy)
        Next
        Return x
    End Function

End Class


End Namespace
