''' <summary>
''' 行をドラッグできる ItemListBox (洞窟探検の人物リスト)。
''' </summary>
Public Class ItemList
    Inherits ItemListBox

    ''' <summary>行の上でボタンを押したまま動かした。source (このリスト) で DoDragDrop する。</summary>
    Public Event DragStarted(ByVal index As Integer, ByVal source As PictureBox)
    ''' <summary>ドラッグ中の GiveFeedback (カーソルを変えるため)。</summary>
    Public Event DragFeedback(ByVal sender As Object, ByVal e As GiveFeedbackEventArgs)

    ''' <summary>
    ''' -1 means no pending drag. A left press over a row arms it, and a release or a started drag
    ''' clears it.
    ''' </summary>
    Private pressedRow As Integer = -1
    Private pressedAt As Point

    Public Sub New(ByVal location As Point, ByVal background As Image, ByVal multiSelect As Boolean)
        MyBase.New(location, background, multiSelect)
    End Sub

    ''' <summary>一行を二行の高さで表示する。</summary>
    Public Property TwoLine() As Boolean
        Get
            Return mTwoLine
        End Get
        Set(ByVal v As Boolean)
            mTwoLine = v
            Redraw()
        End Set
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            ' RowAt returns -1 over the header, the scrollbar or empty space, so presses there
            ' never start a drag.
            pressedRow = RowAt(e.Location)
            pressedAt = e.Location
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If pressedRow >= 0 AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            ' A drag starts once the pointer moves more than 4 pixels on either axis. After a
            ' press at (10,30), moving to (15,30) starts it, but (14,34) does not.
            If Math.Abs(e.X - pressedAt.X) > 4 OrElse Math.Abs(e.Y - pressedAt.Y) > 4 Then
                Dim i As Integer = pressedRow
                ' Disarmed before raising the event, so one press raises DragStarted at most once.
                ' The base hover and scroll handling is skipped for this move.
                pressedRow = -1
                RaiseEvent DragStarted(i, Me)
                Return
            End If
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' A release before the 4-pixel threshold cancels the pending drag.
        pressedRow = -1
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnGiveFeedback(ByVal e As GiveFeedbackEventArgs)
        MyBase.OnGiveFeedback(e)
        ' Raised after the base handling, with this list as sender.
        RaiseEvent DragFeedback(Me, e)
    End Sub
End Class
