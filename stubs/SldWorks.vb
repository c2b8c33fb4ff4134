' Stand-in for SolidWorks (not SolidWorks itself): the application object that loads an add-in,
' holds its menu items and opens a part from the stand-in's text format (see PartDoc.vb).
Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
        Inherits ComBase

        Shared Sub New()
            ComObject.Register()
        End Sub

        Private ReadOnly _revision As String
        Private _activeDoc As ModelDoc2
        Private _callbackObject As Object
        ''' <summary>Each menu item as "item@menu" and the name of its callback method.</summary>
        Private ReadOnly _menuItems As New List(Of KeyValuePair(Of String, String))
        Private ReadOnly _frame As Frame

        Public Sub New(Optional ByVal revision As String = "31.0.0")
            _revision = revision
            _frame = New Frame(_menuItems)
        End Sub

        Public Function RevisionNumber() As String
            Return _revision
        End Function

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return _activeDoc
            End Get
        End Property

        ''' <summary>Opens a part file and makes it the active document.</summary>
        Public Function OpenDoc(ByVal fileName As String) As ModelDoc2
            _activeDoc = New PartDoc(fileName)
            Return _activeDoc
        End Function

        Public Function SetAddinCallbackInfo(ByVal ModuleHandle As Long, ByVal CallbackObject As Object, ByVal Cookie As Integer) As Boolean
            _callbackObject = CallbackObject
            Return True
        End Function

        Public Function AddMenuItem4(ByVal DocumentType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer,
                                     ByVal CallbackFunction As String, ByVal EnableMethod As String, ByVal HintString As String, ByVal BitmapFileName As String) As Integer
            _menuItems.Add(New KeyValuePair(Of String, String)(MenuItem, CallbackFunction))
            Return _menuItems.Count - 1
        End Function

        Public Function AddMenuItem3(ByVal DocumentType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer,
                                     ByVal CallbackFunction As String, ByVal EnableMethod As String, ByVal HintString As String, ByVal BitmapFileName As String) As Integer
            Return AddMenuItem4(DocumentType, Cookie, MenuItem, Position, CallbackFunction, EnableMethod, HintString, BitmapFileName)
        End Function

        Public Function RemoveMenu(ByVal DocType As Integer, ByVal MenuItemString As String, ByVal CallbackFcnAndModule As String) As Boolean
            Return _menuItems.RemoveAll(Function(item) item.Key = MenuItemString) > 0
        End Function

        Public Function Frame() As Frame
            Return _frame
        End Function

        ''' <summary>
        ''' Does what a click on the menu item does: calls its callback method on the object given to
        ''' SetAddinCallbackInfo. False when no such item is on the menu.
        ''' </summary>
        Public Function RunMenuItem(ByVal MenuItem As String) As Boolean
            Dim index As Integer = _menuItems.FindIndex(Function(item) item.Key = MenuItem)
            If index < 0 Then
                Return False
            End If
            CallByName(_callbackObject, _menuItems(index).Value, CallType.Method)
            Return True
        End Function
    End Class

    ''' <summary>The main window's menus, as far as an add-in reads them.</summary>
    Public Class Frame
        Private ReadOnly _menuItems As List(Of KeyValuePair(Of String, String))

        Friend Sub New(ByVal menuItems As List(Of KeyValuePair(Of String, String)))
            _menuItems = menuItems
        End Sub

        Public Function GetSubMenuCount(ByVal DocType As Integer, ByVal MenuName As String) As Integer
            Return SubMenus(MenuName).Count
        End Function

        ''' <summary>The names of the items on a menu, as an array.</summary>
        Public Function GetSubMenus(ByVal DocType As Integer, ByVal MenuName As String) As Object
            Return SubMenus(MenuName).ToArray()
        End Function

        Private Function SubMenus(ByVal MenuName As String) As List(Of String)
            Dim names As New List(Of String)
            For Each item As KeyValuePair(Of String, String) In _menuItems
                Dim at As Integer = item.Key.IndexOf("@"c)
                If at >= 0 AndAlso item.Key.Substring(at + 1) = MenuName Then
                    names.Add(item.Key.Substring(0, at))
                End If
            Next
            Return names
        End Function
    End Class

End Namespace
