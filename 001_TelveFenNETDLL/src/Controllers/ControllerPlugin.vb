' Base type for controller plugins: a subclass lists the devices it detects, builds a Controller
' for a given unique identifier and supplies default options. Setting File reads the assembly
' version from that path before storing it, so Version stays Nothing until File is set. A failed
' read leaves File unchanged.
Imports System.Reflection
Imports System.IO

Namespace Controllers
    Public MustInherit Class ControllerPlugin
        Inherits ItemBase

        Private _File As FileInfo = Nothing
        Private _Version As Version = Nothing
        Public ReadOnly Property Version As Version
            Get
                Return Me._Version
            End Get
        End Property
        Friend Property File As FileInfo
            Get
                Return Me._File
            End Get
            Set(value As FileInfo)
                Me._Version = AssemblyName.GetAssemblyName(value.FullName).Version
                Me._File = value
            End Set
        End Property

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
        Public MustOverride Function GetDevices() As Generic.List(Of DetectedController)
        Public MustOverride Function CreateController(ByVal UniqueIdentifier As String) As Controller
        Public MustOverride Function GetDefaultOptions() As Options.ControllerOptionCollection
    End Class
End Namespace
