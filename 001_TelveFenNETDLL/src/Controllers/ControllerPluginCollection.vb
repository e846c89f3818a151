' Holds the loaded controller plugins and turns plugin assembly files into plugin instances.
' Add(FileInfo) derives a type name from the file name and creates that type from the assembly in
' the current application domain. It then attaches the file, which records the version, and adds
' the plugin through the base collection's Add. The collection's Name is fixed at construction.
Imports System.IO

Namespace Controllers
    Public Class ControllerPluginCollection
        Inherits ItemBaseCollection(Of ControllerPlugin)

        Public Sub New()
            Me.New("(ControllerPluginCollection)")
        End Sub
        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        <ComponentModel.ReadOnly(True)> _
        Public Overrides Property Name As String
            Get
                Return MyBase.Name
            End Get
            Set(value As String)
                ' The ReadOnly attribute only affects designers and property grids. This throw is
                ' what stops code from renaming the collection after construction.
                Throw New Exception("Plugin Name is readonly.")
            End Set
        End Property


        ''' <summary>
        ''' The name without its extension must split on "_" into exactly four parts, starting
        ''' "TelveFenNET" and "Plugin". For "TelveFenNET_Plugin_A_B.dll" the type created is
        ''' "A_B.Bs". Any other name throws ControllerPluginException.
        ''' </summary>
        Public Overloads Sub Add(ByVal file As FileInfo)
            Dim plugName() As String = Strings.Split(file.Name.Substring(0, file.Name.Length - file.Extension.Length), "_")
            ' A name with more or fewer than four parts goes to the outer Throw. For example,
            ' 'TelveFenNET_Plugin_Foo_Bar_Baz' splits into five parts.
            If plugName.Length = 4 Then
                Dim plugin As ControllerPlugin = Nothing
                If plugName(0) = "TelveFenNET" And plugName(1) = "Plugin" Then
                    ' The assembly is named here by its full path.
                    plugin = AppDomain.CurrentDomain.CreateInstanceFromAndUnwrap(file.FullName, plugName(2) & "_" & plugName(3) & "." & plugName(3) & "s")
                    ' The created object is converted to ControllerPlugin, so the named type must
                    ' derive from it. Setting File then loads the version from the same path.
                    plugin.File = file
                    Add(plugin)
                Else
                    Throw New ControllerPluginException("Unable to add plugin: '" & file.Name & "' is not a TelveFenNET plugin.")
                End If
            Else
                Throw New ControllerPluginException("Unable to add plugin: File Name '" & file.Name & "' doesn't start with 'TelveFenNET_Plugin_'.")
            End If

        End Sub

        Public Overrides Function Clone() As Object
            Dim cloned As ControllerPluginCollection = New ControllerPluginCollection()
            SyncLock SyncRoot()
                MyBase.CloneDataTo(cloned)
            End SyncLock
            Return cloned
        End Function

    End Class

End Namespace
