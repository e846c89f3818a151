Namespace Controllers

''' <summary>
''' Argument for the EventHandeler ControllerOptions.Removed.
''' </summary>
''' <remarks></remarks>
Public Class ControllerOptionsRemovedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set only by the constructor; handlers read it through RemovedOption.
    ''' </summary>
    Private _option As ControllerOption

    ''' <summary>
    ''' Argument for the EventHandeler ControllerOptions.Removed.
    ''' </summary>
    ''' <param name="removedOption">Removed ControllerOption object.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal removedOption As ControllerOption)
        ' Keeps the reference it is given, so handlers see the removed option object itself.
        _option = removedOption
    End Sub

    ''' <summary>
    ''' Returns the removed ControllerOption object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RemovedOption() As ControllerOption
        Get
            Return _option
        End Get
    End Property

End Class
End Namespace
