' Stand-in for Office's CommandBars: the right-click menus, as a tree of controls with no UI.
Namespace Microsoft.Office.Core
    Public Class CommandBars
        Implements IEnumerable
        Private ReadOnly moBars As New Dictionary(Of String, CommandBar)(StringComparer.OrdinalIgnoreCase)
        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                Dim lsName As String = CStr(Index)
                ' An unknown name adds a new empty bar here, where Office raises an error for a
                ' bar that does not exist.
                If Not moBars.ContainsKey(lsName) Then moBars(lsName) = New CommandBar With {.Name = lsName}
                Return moBars(lsName)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moBars.Values.GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Public Property Name As String
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Implements IEnumerable
        Private ReadOnly moList As New List(Of CommandBarControl)
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As CommandBarControl
            Get
                If TypeOf Index Is String Then Return moList.First(Function(c) c.Caption = CStr(Index))
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>
        ''' Id, Parameter and Temporary are ignored here; in Office an Id adds that built-in control
        ''' and a true Temporary removes the control when the application closes.
        ''' </summary>
        Public Function Add(Optional Type As Object = MsoControlType.msoControlButton, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing,
                            Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBarControl
            Dim loControl As CommandBarControl = If(CInt(Type) = MsoControlType.msoControlPopup, New CommandBarPopup(), New CommandBarControl())
            loControl.Type = CType(CInt(Type), MsoControlType)
            Dim liPos As Integer = If(Before Is Nothing, moList.Count, Math.Min(CInt(Before) - 1, moList.Count))
            moList.Insert(liPos, loControl)
            Return loControl
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.ToList().GetEnumerator()
        End Function
        Friend Sub Remove(loControl As CommandBarControl)
            moList.Remove(loControl)
        End Sub
    End Class

    Public Class CommandBarControl
        Public Property Type As MsoControlType
        Public Property Caption As String = ""
        Public Property OnAction As String = ""
        Public Property BeginGroup As Boolean
        Public Property Tag As String = ""
        Public Property Visible As Boolean = True
    End Class

    ''' <summary>A popup: a control that holds its own controls.</summary>
    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls
    End Class
End Namespace

Namespace Microsoft.Office.Core
    ''' <summary>Office's FileDialog as a plain text prompt: Show gives -1 with the typed path in SelectedItems, 0 on Cancel.</summary>
    Public Class FileDialog
        Public Property Title As String = "Browse"
        Public ReadOnly Property SelectedItems As New Collection
        Public Function Show() As Integer
            Dim lsAnswer As String = Interaction.InputBox(Title, Title)
            If lsAnswer = "" Then Return 0
            SelectedItems.Clear()
            SelectedItems.Add(lsAnswer)
            Return -1
        End Function
    End Class
End Namespace
