Namespace Controllers

''' <summary>
''' Argument for the EventHandeler OptionsAdded.
''' </summary>
''' <remarks></remarks>
Public Class ControllerOptionsAddedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set only by the constructor; handlers read it through NewOption.
    ''' </summary>
    Private _option As ControllerOption

    ''' <summary>
    ''' Argument for the EventHandeler OptionsAdded.
    ''' </summary>
    ''' <param name="newOption">New option added in the ControllerOptionCollection.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal newOption As ControllerOption)
        ' Keeps the reference it is given, so handlers see the same option object.
        _option = newOption
    End Sub

    ''' <summary>
    ''' Returns the new ControllerOption object added in the ControllerOptionCollection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NewOption() As ControllerOption
        Get
            Return _option
        End Get
    End Property

End Class
End Namespace
