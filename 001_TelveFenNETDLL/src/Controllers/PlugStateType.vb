' Two-state flag where IsUnplug is 0 and IsPlug is 1.
Namespace Controllers
    Public Enum PlugStateType
        IsUnplug
        IsPlug
    End Enum
End Namespace
