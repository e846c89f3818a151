Namespace Actionners.Types

''' <summary>
''' Define if Composant is Push/Up or Bistable.
''' </summary>
''' <remarks></remarks>
Public Enum PressReleaseType As Byte
    ''' <summary>
    ''' Push and up button.
    ''' </summary>
    ''' <remarks></remarks>
    PressRelease = 0
    ''' <summary>
    ''' Bistable button. Change on Press.
    ''' </summary>
    ''' <remarks></remarks>
    Bistable_ChangeOnPress = 1 'Change on PRESS
    ''' <summary>
    ''' Bistable button. Change on Release.
    ''' </summary>
    ''' <remarks></remarks>
    Bistable_ChangeOnRelease = 2 'Change on RELEASE
End Enum

End Namespace
