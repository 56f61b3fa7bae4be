' Two modules of form helpers. The first pauses for a number of seconds, either by blocking or by
' pumping messages, and switches a numeric-input filter on or off for text boxes. It does this
' through one shared handler and a module-level list. The second checks, fetches or closes open
' forms through Application.OpenForms.
Imports System.Windows.Forms

Namespace Windows
    Public Module Extensions
        'Extensions related to creating windows forms
        Public Sub Pause(ByVal f As Form, ByVal Seconds As Integer) 'Pause application for X seconds
            ' This blocks the calling thread, so the form neither repaints nor responds during the
            ' sleep; 2 seconds sleeps 2000 ms.
            System.Threading.Thread.Sleep(1000 * Seconds)
        End Sub

        Public Sub Wait(ByVal f As Form, ByVal Seconds As Integer)
            Dim sw As New Stopwatch()
            Dim MilSeconds As Integer = (Seconds * 1000)
            sw.Start()
            ' The loop pumps messages while it polls, so the UI stays responsive, and it runs
            ' until at least Seconds*1000+1 ms have elapsed.
            Do While sw.ElapsedMilliseconds < MilSeconds + 1
                Application.DoEvents()
            Loop
            sw.Stop()
        End Sub

        ''' <summary>
        ''' This list records which text boxes already carry the filter, so the handler is attached
        ''' at most once and removed only where it was added.
        ''' </summary>
        Dim txtNumerics As List(Of TextBox)
        Dim numericKeyPress As KeyPressEventHandler
        Public Sub IsNumerical(ByRef t As TextBox, Enabled As Boolean)
            If txtNumerics Is Nothing Then txtNumerics = New List(Of TextBox)
            ' One delegate instance is reused for every AddHandler and RemoveHandler call.
            If numericKeyPress Is Nothing Then numericKeyPress = AddressOf TextboxNumeric_KeyPress
            If Enabled Then
                If Not txtNumerics.Contains(t) Then
                    AddHandler t.KeyPress, numericKeyPress
                    txtNumerics.Add(t)
                End If
            Else
                If txtNumerics.Contains(t) Then
                    RemoveHandler t.KeyPress, numericKeyPress
                    txtNumerics.Remove(t)
                End If
            End If
        End Sub
        Private Sub TextboxNumeric_KeyPress(sender As TextBox, e As KeyPressEventArgs)
            ' A key is kept only if it is a digit, a control key such as Backspace, or a "." while
            ' the text has none yet. For example, "12" accepts ".", but "1.2" rejects it.
            e.Handled = Not (e.KeyChar = "."c And Not sender.Text.Contains(".")) AndAlso Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar))
        End Sub
    End Module

    Public Module Functions
        Public Function IsFormOpen(ByVal f As Form) As Boolean
            ' This matches the exact instance, unlike the Name comparisons in the other two
            ' functions.
            If Application.OpenForms.OfType(Of Form).Contains(f) Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Function CloseForm(ByVal f As Form) As Boolean
            Dim result As Boolean = False
            Dim i As Integer = 0
            ' The index advances on a miss, or when a form stays after Close, because a closed
            ' form leaves OpenForms and the next form shifts into slot i.
            Do While i < Application.OpenForms.Count
                ' Every open form whose Name equals f.Name is closed, not only f itself.
                If Application.OpenForms(i).Name = f.Name Then
                    Dim frm As Form = Application.OpenForms(i)
                    frm.Close()
                    If i < Application.OpenForms.Count AndAlso Application.OpenForms(i) Is frm Then i += 1
                    result = True
                Else
                    i += 1
                End If
            Loop
            Return result
        End Function
        Public Function GetOpenForm(ByVal f As Form) As Form
            Dim result As Form = Nothing
            For i As Integer = 0 To Application.OpenForms.Count - 1
                ' This returns the first form with the same Name, or Nothing if no form matches.
                If Application.OpenForms(i).Name = f.Name Then
                    result = Application.OpenForms(i)
                    Exit For
                End If
            Next
            Return result
        End Function
    End Module
End Namespace
