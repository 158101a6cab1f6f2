Imports System.Reflection

''' <summary>
''' Answers the modal message boxes that the code under test shows on the test's thread: a
''' Windows Forms timer, which runs inside the box's own message loop, finds the open box, keeps
''' its text and clicks the button with the wanted caption.
''' </summary>
Public Class MessageBoxes
    Implements IDisposable
    Private WithEvents m_Timer As New Timer With {.Interval = 50}
    Private m_Button As String
    Public ReadOnly Texts As New List(Of String)

    Public Sub New(Optional ByVal button As String = "OK")
        m_Button = button
        m_Timer.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        For Each form As Form In Application.OpenForms
            Dim text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text Is Nothing Then Continue For
            For Each control As Control In form.Controls
                If TypeOf control Is Button AndAlso control.Text.Replace("&", "") = m_Button Then
                    Texts.Add(CStr(text.GetValue(form)))
                    CType(control, Button).PerformClick()
                    Return
                End If
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Dispose()
    End Sub
End Class
