Namespace Controllers

''' <summary>
''' Argument for the EventHandeler ControllerOptions.Changed.
''' </summary>
''' <remarks></remarks>
Public Class ControllerOptionsChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set only by the constructor; handlers read it through ModifiedOption.
    ''' </summary>
    Private _modifiedOption As ControllerOption

    ''' <summary>
    ''' Argument for the EventHandeler ControllerOptions.Changed.
    ''' </summary>
    ''' <param name="modifiedOption">Modified ControllerOption object.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal modifiedOption As ControllerOption)
        ' Keeps the reference it is given, so handlers see the same option object.
        _modifiedOption = modifiedOption
    End Sub

    ''' <summary>
    ''' Returns the modified ControllerOption object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ModifiedOption() As ControllerOption
        Get
            Return _modifiedOption
        End Get
    End Property

End Class
End Namespace
