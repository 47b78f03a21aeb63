''' <summary>
''' A Windows form whose Load handler currently does nothing.
''' </summary>
Public Class rptForm

    Private Sub rptForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub


End Class
