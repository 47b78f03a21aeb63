''' <summary>
''' Receives the purchase order form's (142) item events from app.vb; it does nothing with them.
''' </summary>
Public Class ClsPurchaseOrder
    Public Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    End Sub
End Class
