Namespace Controllers

''' <summary>
''' Argument for the EventHandeler ControllerOptions.Changing.
''' </summary>
''' <remarks></remarks>
Public Class ControllerOptionsChangingEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Starts False. The collection applies the replacement only if this is still False after
    ''' ItemChanging handlers run.
    ''' </summary>
    Private _Cancel As Boolean = False
    Private _OldOption As ControllerOption
    Private _NewOption As ControllerOption

    ''' <summary>
    ''' Argument for the EventHandeler ControllerOptions.Changing.
    ''' </summary>
    ''' <param name="oldOption">Old ControllerOption to be modified.</param>
    ''' <param name="newOption">New ControllerOption to be insert.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal oldOption As ControllerOption, ByVal newOption As ControllerOption)
        ' Both are references, so handlers can inspect the option in place and its intended
        ' replacement.
        _OldOption = oldOption
        _NewOption = newOption
    End Sub

    ''' <summary>
    ''' Old ControllerOption to be modified.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OldOption() As ControllerOption
        Get
            Return _OldOption
        End Get
    End Property

    ''' <summary>
    ''' New ControllerOption to be insert.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NewOption() As ControllerOption
        Get
            Return _NewOption
        End Get
    End Property

    ''' <summary>
    ''' If set to true the modification will not be done.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

End Class
End Namespace
