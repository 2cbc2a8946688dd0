''' <summary>
''' Answers the message boxes that the code under test shows: a second thread finds each one, keeps
''' its text and closes it with the answer that the test gives for that text.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly answer As Func(Of String, DialogResult)
    Private ReadOnly seen As New HashSet(Of Form)
    Private ReadOnly timer As Threading.Timer

    Public Sub New(Optional ByVal answer As Func(Of String, DialogResult) = Nothing)
        Me.answer = If(answer, Function(text) DialogResult.OK)
        timer = New Threading.Timer(AddressOf Poll, Nothing, 200, 200)
    End Sub

    Private Sub Poll(ByVal state As Object)
        Dim forms As List(Of Form)
        Try
            forms = Application.OpenForms.Cast(Of Form)().ToList()
        Catch ex As InvalidOperationException
            Return
        End Try
        For Each f In forms.Where(Function(x) x.GetType().Name = "MessageBoxForm" AndAlso x.Visible AndAlso x.IsHandleCreated)
            SyncLock seen
                If Not seen.Add(f) Then Continue For
            End SyncLock
            Dim text = CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
            SyncLock Texts
                Texts.Add(text)
            End SyncLock
            Dim result = answer(text)
            f.BeginInvoke(Sub() f.DialogResult = result)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
