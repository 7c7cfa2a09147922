Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes every message box that opens on this thread while it is alive, and keeps the texts they showed.
''' </summary>
Public NotInheritable Class MessageBoxCloser
    Implements IDisposable

    Private WithEvents m_timer As New Timer With {.Interval = 20}
    Public ReadOnly Texts As New List(Of String)

    Public Sub New()
        m_timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim text = form.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If text IsNot Nothing Then
                Texts.Add(CStr(text.GetValue(form)))
                form.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub
End Class
