' Stand-in for the host: Office's command bars, kept in memory.
Namespace Microsoft.Office.Core

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Private ReadOnly bars As New List(Of CommandBar)

        ''' <summary>
        ''' Position, MenuBar and Temporary are ignored in this stub, and a name already in use is
        ''' simply added again, whereas Office raises an error when a command bar of that name
        ''' exists.
        ''' </summary>
        Public Function Add(ByVal Name As Object, ByVal Position As Object, ByVal MenuBar As Object, ByVal Temporary As Object) As CommandBar
            Dim bar As New CommandBar(Me, CStr(Name))
            bars.Add(bar)
            Return bar
        End Function

        Default Public ReadOnly Property Item(ByVal Name As String) As CommandBar
            Get
                Dim bar As CommandBar = bars.Find(Function(b) b.Name = Name)
                If bar Is Nothing Then
                    Throw New ArgumentException("No command bar " & Name)
                End If
                Return bar
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return bars.Count
            End Get
        End Property

        Friend Sub Remove(ByVal bar As CommandBar)
            bars.Remove(bar)
        End Sub
    End Class

    Public Class CommandBar
        Private ReadOnly owner As CommandBars
        Friend ReadOnly Name As String
        Public ReadOnly Property Controls As New CommandBarControls
        Public Property Visible As Boolean

        Friend Sub New(ByVal owner As CommandBars, ByVal name As String)
            Me.owner = owner
            Me.Name = name
        End Sub

        Public Sub Delete()
            owner.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Private ReadOnly buttons As New List(Of CommandBarButton)

        ''' <summary>
        ''' Type is ignored in this stub and every control is a button, unlike Office, where it
        ''' selects the kind of control.
        ''' </summary>
        Public Function Add(ByVal Type As Object) As CommandBarButton
            Dim button As New CommandBarButton
            buttons.Add(button)
            Return button
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As CommandBarButton
            Get
                Return buttons(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return buttons.Count
            End Get
        End Property
    End Class

    Public Class CommandBarButton
        Public Property Tag As String
        Public Property Caption As String
        Public Property Style As MsoButtonStyle
        Public Property Picture As stdole.IPictureDisp
        Public Property TooltipText As String

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>
        ''' Raises Click as a press of the button does.
        ''' </summary>
        Public Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class

End Namespace
