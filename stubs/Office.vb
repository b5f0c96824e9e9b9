' Stand-in for Office's command bars (Microsoft.Office.Core): bars that hold caption buttons.
Namespace Microsoft.Office.Core
    Public Enum MsoButtonStyle
        msoButtonCaption = 2
    End Enum

    Public Class CommandBars
        Private ReadOnly bars As New Dictionary(Of String, CommandBar) From {{"Standard", New CommandBar}}

        Default Public ReadOnly Property Item(name As String) As CommandBar
            Get
                Return bars(name)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Friend ReadOnly Buttons As New List(Of CommandBarButton)

        ' Finds a control by its caption; where there is none, an error is raised.
        Default Public ReadOnly Property Item(index As Object) As CommandBarButton
            Get
                ' This stub matches the index only against captions, whereas Office's Controls
                ' also accepts a number giving a position.
                Return Buttons.First(Function(button) button.Caption = index)
            End Get
        End Property

        ''' <summary>
        ''' This stub ignores the type, always makes a button and appends it last.
        ''' </summary>
        Public Function Add(type As Object) As CommandBarButton
            Dim button As New CommandBarButton With {.Bar = Me}
            Buttons.Add(button)
            Return button
        End Function
    End Class

    Public Class CommandBarButton
        Friend Bar As CommandBarControls
        Public Property Caption As String
        Public Property TooltipText As String
        Public Property Style As MsoButtonStyle
        Public Property Tag As String
        Public Property OnAction As String
        Public Property Visible As Boolean
        Public Event Click(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Sub Delete()
            Bar.Buttons.Remove(Me)
        End Sub

        ' The host's click on the button.
        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub
    End Class
End Namespace
