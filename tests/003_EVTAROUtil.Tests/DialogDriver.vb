''' <summary>
''' Drives the dialogs that the code under test opens with ShowDialog: a Windows Forms timer ticks
''' inside the modal loop and hands each form, once shown, to the test, which then clicks one of
''' its buttons. Forms the test does not expect are closed and recorded, so a test never hangs.
''' </summary>
Friend Class DialogDriver
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 100}
    Private ReadOnly _handled As New List(Of Form)
    Private ReadOnly _onForm As Func(Of Form, Boolean)
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Unexpected As New List(Of String)

    ''' <param name="onForm">Gets each shown form; returns False when the form is not expected.</param>
    Public Sub New(Optional onForm As Func(Of Form, Boolean) = Nothing)
        _onForm = onForm
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Visible AndAlso Not _handled.Contains(f) Then
                _handled.Add(f)
                Seen.Add(f.Name)
                If _onForm Is Nothing OrElse Not _onForm(f) Then
                    Unexpected.Add(f.Name & ": " & String.Join(" | ", AllText(f)))
                    f.BeginInvoke(New Action(AddressOf f.Close))
                End If
            End If
        Next
    End Sub

    ''' <summary>Clicks the named button once the current timer tick has returned.</summary>
    Public Shared Sub Click(f As Form, buttonName As String)
        Dim b As Button = CType(f.Controls.Find(buttonName, True)(0), Button)
        f.BeginInvoke(New Action(AddressOf b.PerformClick))
    End Sub

    Public Shared Function Text(f As Form, controlName As String) As String
        Return f.Controls.Find(controlName, True)(0).Text
    End Function

    Private Shared Iterator Function AllText(c As Control) As IEnumerable(Of String)
        If c.Text <> "" Then Yield c.Text
        For Each child As Control In c.Controls
            For Each s In AllText(child)
                Yield s
            Next
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
