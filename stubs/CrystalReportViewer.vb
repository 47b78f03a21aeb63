' Stand-in for the Crystal Reports viewer control (CrystalDecisions.Windows.Forms): a plain control
' with the properties that rptForm sets. It shows no report.
Namespace Global.CrystalDecisions.Windows.Forms
    Public Class CrystalReportViewer
        Inherits System.Windows.Forms.UserControl
        Public Property ActiveViewIndex As Integer
        Public Property DisplayGroupTree As Boolean
        Public Property SelectionFormula As String
        Public Property ViewTimeSelectionFormula As String
    End Class
End Namespace
