''' <summary>
''' Wraps one HIDP_LINK_COLLECTION_NODE structure and exposes its fields as read-only properties,
''' adding usage page and usage names looked up once through HIDUsage at construction. Index is
''' computed from the owning HIDLinkCollectionNodeCollection held in Parent, and ToString formats
''' every field into a multi-line text for display.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDLinkCollectionNode
    Implements IDisposable

    Friend Sub New(ByVal LinkCollectionNode As HIDClass.HIDP_LINK_COLLECTION_NODE)
        _LinkCollectionNode = LinkCollectionNode
        _LinkUsagePageString = HIDUsage.GetUsagePageString(_LinkCollectionNode.LinkUsagePage)
        _LinkUsageIDString = HIDUsage.GetUsageIDString(_LinkCollectionNode.LinkUsagePage, _LinkCollectionNode.LinkUsage)
    End Sub

    Private _LinkCollectionNode As HIDClass.HIDP_LINK_COLLECTION_NODE
    Private _LinkUsagePageString As String = "(unknown)"
    Private _LinkUsageIDString As String = "(unknown)"

    ''' <summary>
    ''' Position of this node in its owning collection, or 0 when no owner is set, which cannot be
    ''' told apart from the first position.
    ''' </summary>
    Public ReadOnly Property Index() As UInt16
        Get
            If _Parent Is Nothing Then Return 0
            Return CType(_Parent.IndexOf(Me), UInt16)
        End Get
    End Property

    Public ReadOnly Property LinkUsagePage() As UInt16
        Get
            Return _LinkCollectionNode.LinkUsagePage
        End Get
    End Property

    Public ReadOnly Property LinkUsagePageString() As String
        Get
            Return _LinkUsagePageString
        End Get
    End Property

    Public ReadOnly Property LinkUsage() As UInt16
        Get
            Return _LinkCollectionNode.LinkUsage
        End Get
    End Property

    Public ReadOnly Property LinkUsageString() As String
        Get
            Return _LinkUsageIDString
        End Get
    End Property

    ''' <summary>
    ''' Numbering follows the collection type codes of the HID report descriptor; a stored value
    ''' outside 0 to 6 passes through the cast as an unnamed number.
    ''' </summary>
    Public Enum CollectionType As Byte
        Physical = 0
        Application = 1
        Logical = 2
        Report = 3
        Array = 4
        Switch = 5
        Usage_Modifier = 6
    End Enum

    Public ReadOnly Property Type() As CollectionType
        Get
            Return _LinkCollectionNode.CollectionType
        End Get
    End Property

    ''' <summary>
    ''' NodeParent, NextSibling and FirstChild return the raw related-node values stored in the
    ''' structure, not node objects.
    ''' </summary>
    Public ReadOnly Property NodeParent() As UInt16
        Get
            Return _LinkCollectionNode.Parent
        End Get
    End Property

    Public ReadOnly Property NumberOfChildren() As UInt16
        Get
            Return _LinkCollectionNode.NumberOfChildren
        End Get
    End Property

    Public ReadOnly Property NextSibling() As UInt16
        Get
            Return _LinkCollectionNode.NextSibling
        End Get
    End Property

    Public ReadOnly Property FirstChild() As UInt16
        Get
            Return _LinkCollectionNode.FirstChild
        End Get
    End Property

    Public ReadOnly Property IsAlias() As Boolean
        Get
            Return _LinkCollectionNode.IsAlias
        End Get
    End Property

    Friend Property Parent() As HIDLinkCollectionNodeCollection

    Public Overrides Function ToString() As String
        Dim s As String = ""
        s += "Index: " + Index.ToString + vbCrLf
        s += "U_Page: 0x" + LinkUsagePage.ToString("X") + " - " + LinkUsagePageString + vbCrLf
        s += "U_ID: 0x" + LinkUsage.ToString("X") + " - " + LinkUsageString + vbCrLf
        ' The parent value is printed in hex and decimal, so 10 gives "Parent: 0xA (10)".
        s += "Parent: 0x" + NodeParent.ToString("X") + " (" + _LinkCollectionNode.Parent.ToString + ")" + vbCrLf
        s += "Childs: " + NumberOfChildren.ToString + vbCrLf
        s += "Next: 0x" + NextSibling.ToString("X") + vbCrLf
        s += "First: 0x" + FirstChild.ToString("X") + vbCrLf
        ' The "g" format prints the member name, or the number for a value with no name.
        s += "Type: " + Type.ToString("g") + vbCrLf
        s += "IsAlias: " + IsAlias.ToString + vbCrLf
        Return s.ToString
    End Function


    ''' <summary>
    ''' After disposal the name properties return Nothing and the structure field has been set to
    ''' Nothing; the flag makes later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                _LinkCollectionNode = Nothing
                _LinkUsagePageString = Nothing
                _LinkUsageIDString = Nothing
            End If
        End If
        disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
