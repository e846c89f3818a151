Namespace Controllers

''' <summary>
''' IControllers interface extention.
''' </summary>
''' <remarks></remarks>
Public Interface IControllers

    ''' <summary>
    ''' Name of this plugin.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Name() As String

    ''' <summary>
    ''' Get a compatible detected controller list.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property GetDevices() As DetectedControllerCollection

    ''' <summary>
    ''' Create a controller object (not yet connected).
    ''' </summary>
    ''' <param name="serialNumber">Serial number of the controller device.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CreateController(ByVal serialNumber As String) As IController

    ''' <summary>
    ''' Get a list of default ControllerOption object to be added in the document contoller options. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetDefaultOptions() As ControllerOptionCollection

    ''' <summary>
    ''' Will be called when application close.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Dispose()

    ''' <summary>
    ''' Will be called when application close.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Sub Dispose(ByVal disposing As Boolean)

End Interface
End Namespace
