' Runs a numbered console menu over the items of an ItemBase collection and returns the user's
' choice as a SelectedItemBase holding the item, a message and a SelectErrorType. The constructor
' and properties set the menu's options: an optional "0" entry for no selection, shown
' descriptions, a default index, and whether a refresh request goes back to the caller. Select
' reads these at call time and loops through its Refresh label until it gets valid input, a quit
' or a caller-handled refresh.
Imports System.Collections.Generic

Imports TelveFenNET_DLL

#Region "Imports"

Imports TelveFenNET_DLL.Controllers

#End Region

''' <summary>
''' Negative values mean the user left the menu (quit or refresh), zero means an item was chosen,
''' and positive values mean nothing was returned although the menu did not end early.
''' </summary>
Public Enum SelectErrorType
    ExternalRefreshRequested = -2
    Cancelled = -1
    None = 0
    NoItemInCollection = 1
    NoItemSelected = 2
End Enum
Public Structure SelectedItemBase
    Public itemBase As ItemBase
    Public Message As String
    Public [Error] As SelectErrorType
End Structure
Public Class SelectItemBase

#Region "Constructors"
    ''' <summary>
    ''' The text is stored directly here, so an empty string passed in is kept rather than replaced
    ''' by the default as the property setter does.
    ''' </summary>
    Public Sub New(ByVal itembaseCollection As ItemBase, Optional ByVal CanNoSelect As Boolean = False, Optional ByVal CanNoSelect_Text As String = _CanNoSelect_DefaultText)
        _itembaseCollection = itembaseCollection
        _CanNoselect = CanNoSelect
        _CanNoSelectText = CanNoSelect_Text
    End Sub
#End Region

#Region "Properties"

#Region "ItemBaseCollection"
    Private _itembaseCollection As ItemBase

    Public Property ItemBaseCollection() As ItemBase
        Get
            Return _itembaseCollection
        End Get
        Set(ByVal value As TelveFenNET_DLL.ItemBase)
            _itembaseCollection = value
        End Set
    End Property
#End Region

#Region "CanNoSelect"
    Private _CanNoselect As Boolean

    Public Property CanNoSelect() As Boolean
        Get
            Return _CanNoselect
        End Get
        Set(ByVal value As Boolean)
            _CanNoselect = value
        End Set
    End Property
#End Region

#Region "CanNoSelect_Text"
    Private Const _CanNoSelect_DefaultText As String = "No Selection"
    Private _CanNoSelectText As String = _CanNoSelect_DefaultText
#End Region
    Public Property CanNoSelect_Text() As String
        Get
            Return _CanNoSelectText
        End Get
        Set(ByVal value As String)
            _CanNoSelectText = value
            ' Blank text would leave the "0)" entry with no label, so an empty value falls back to
            ' "No Selection".
            If _CanNoSelectText = "" Then _CanNoSelectText = _CanNoSelect_DefaultText
        End Set
    End Property

#Region "DescriptionVisible"
    Private _DescriptionVisible As Boolean = False

    Public Property DescriptionVisible() As Boolean
        Get
            Return _DescriptionVisible
        End Get
        Set(ByVal value As Boolean)
            _DescriptionVisible = value
        End Set
    End Property
#End Region

#Region "DefaultIndex"
    Public Const NoDeFaultIndex As Integer = -1
    Private _DefaultIndex As Integer = NoDeFaultIndex

    Public Property DefaultIndex() As Integer
        Get
            Return _DefaultIndex
        End Get
        Set(ByVal value As Integer)
            ' Only -1 or non-negative values are accepted, so -5 throws while -1 clears the
            ' default.
            If value >= 0 Or value = NoDeFaultIndex Then
                _DefaultIndex = value
            Else
                Throw New Exception("Unable to set DefaultIndex")
            End If
        End Set
    End Property
#End Region

#Region "ExternalRefresh"
    Private _ExternalRefresh As Boolean = False

    Public Property ExternalRefresh() As Boolean
        Get
            Return _ExternalRefresh
        End Get
        Set(ByVal value As Boolean)
            _ExternalRefresh = value
        End Set
    End Property

#End Region

#End Region

    Public Function [Select]() As SelectedItemBase
        Dim ret As New SelectedItemBase
        ' The collection is treated as an IList and read again on every pass through Refresh, so a
        ' redraw shows the list's current count and items.
        Dim myList As IList = ItemBaseCollection

Refresh:

        ' An empty list returns at once, before any prompt is written, and this check also runs
        ' after each redraw.
        If myList.Count = 0 Then
            ret.itemBase = Nothing
            ret.Message = "No Item Found!"
            ret.Error = SelectErrorType.NoItemInCollection
            Return ret
        End If

        Console.WriteLine("Choose a/an " & ItemBaseCollection.Name & ":")

        If _CanNoselect Then
            Console.WriteLine("0) " & _CanNoSelectText)
        End If
        Dim loop1 As Integer
        For loop1 = 0 To myList.Count - 1
            Dim val As ItemBase = myList.Item(loop1)
            ' Menu numbers start at 1 because 0 is kept for the optional no-selection entry.
            Dim res As String = (loop1 + 1).ToString & ") " & val.Name


            Dim detectedcontroller As DetectedController = TryCast(myList.Item(loop1), DetectedController)

            If (_DescriptionVisible) AndAlso val.Description.Length > 0 Then
                res = res & " (" & val.Description & ")"
            End If

            Console.WriteLine(res)

        Next

        ' One item without no-select gives the prompt "(1)"; three items with no-select give
        ' "(0-3)".
        If myList.Count = 1 Then
            Select Case _CanNoselect
                Case True : Console.Write("Enter a number (0-" & myList.Count.ToString & ")")
                Case False : Console.Write("Enter a number (1)")
            End Select
        Else
            Console.Write("Enter a number (" & CStr(IIf(_CanNoselect, "0", "1")).ToString & "-" & myList.Count.ToString & ")")
        End If

        ' The default is offered only when it is set and not above the item count, so a default of
        ' 4 with three items is not shown.
        If _DefaultIndex <> NoDeFaultIndex AndAlso _DefaultIndex <= myList.Count Then
            Console.Write(" 'Q' to Quit, 'R' to Refresh or [Enter] to select [" & _DefaultIndex.ToString & "]:")
        Else
            Console.Write(" 'Q' to Quit or 'R' to Refresh:")
        End If

        Dim strSelection As String = Console.ReadLine


        Dim Selection As Integer

        ' Pressing Enter on a blank line is turned into the default's text, which then goes
        ' through the same checks as typed input.
        If strSelection = "" Then

            If _DefaultIndex <> NoDeFaultIndex AndAlso _DefaultIndex <= myList.Count Then

                strSelection = _DefaultIndex.ToString

            End If
        End If

        ' ReadLine returns Nothing when input has ended, and that is handled as a quit.
        If strSelection Is Nothing OrElse strSelection.ToLower = "q" Then 'quit
            ret.Error = SelectErrorType.Cancelled
            ret.itemBase = Nothing
            ret.Message = "Exit by User"
            Return ret
        ElseIf strSelection.ToLower = "r" Then 'refresh
            ' With ExternalRefresh set, the caller rebuilds the list itself; otherwise the menu is
            ' simply drawn again.
            If _ExternalRefresh Then
                ret.itemBase = Nothing
                ret.Error = SelectErrorType.ExternalRefreshRequested
                ret.Message = "Refresh"
                Return ret
            Else
                GoTo Refresh
            End If
        ElseIf IsNumeric(strSelection) Then 'select
            Try
                ' IsNumeric accepts decimals, so "2.6" becomes 3; very large numbers overflow and
                ' cause a redraw.
                Selection = CInt(strSelection)
            Catch ex As OverflowException
                Console.WriteLine("Error!")
                GoTo Refresh
            End Try

            'selection is right?
            If _CanNoselect Then   '0 is ok
                If Selection < 0 Or Selection > myList.Count Then
                    Console.WriteLine("Error!")
                    GoTo Refresh
                End If
            Else            'list starts from 1
                If Selection < 1 Or Selection > myList.Count Then
                    Console.WriteLine("Error!")
                    GoTo Refresh
                End If
            End If
            If Selection = 0 Then
                'can noselect is true
                ret.itemBase = Nothing
                ret.Error = SelectErrorType.NoItemSelected
                ret.Message = "No Item selected"
                Return ret
            End If


            ' Menu number 3 maps to list index 2.
            ret.itemBase = myList.Item(Selection - 1)
            ret.Error = SelectErrorType.None
            ret.Message = "Item selected: " & ret.itemBase.Name
            Return ret
        Else
            Console.WriteLine("Error!")
            GoTo Refresh
        End If
    End Function
End Class
