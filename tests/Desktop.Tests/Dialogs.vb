''' <summary>
''' Answers the message boxes and input boxes that a handler shows on the test's thread: a timer
''' ticks inside their modal loop, types a given answer into an input box and presses the button
''' named by the next answer, or hands the dialog to a given fill, which sets its fields and presses
''' its button. The captions of the dialogs answered are kept in Seen.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly myAnswers As Queue(Of String)
    Private myFill As Action(Of Form)
    Private WithEvents myTimer As New Timer With {.Interval = 100}
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ByVal ParamArray answers() As String)
        myAnswers = New Queue(Of String)(answers)
        myTimer.Start()
    End Sub

    Public Sub New(ByVal fill As Action(Of Form))
        Me.New()
        myFill = fill
    End Sub

    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Tick
        For Each myForm As Form In Application.OpenForms
            If myForm.Modal AndAlso myForm.Visible AndAlso myFill IsNot Nothing Then
                Seen.Add(myForm.Text)
                Dim fill As Action(Of Form) = myFill
                myFill = Nothing
                fill(myForm)
                Return
            End If
            If myForm.Modal AndAlso myForm.Visible AndAlso myAnswers.Count > 0 Then
                Seen.Add(myForm.Text)
                Dim myAnswer As String = myAnswers.Dequeue()
                For Each myBox As TextBox In Find(Of TextBox)(myForm)
                    myBox.Text = myAnswer
                    myAnswer = myAnswers.Dequeue()
                Next
                For Each myButton As Button In Find(Of Button)(myForm)
                    If myButton.Text.Replace("&", "") = myAnswer Then
                        myButton.PerformClick()
                        Return
                    End If
                Next
                Throw New InvalidOperationException("No button " & myAnswer & " in " & myForm.Text)
            End If
        Next
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        myTimer.Dispose()
    End Sub
End Class
