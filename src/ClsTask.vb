''' <summary>
''' Handles the add-on's Tasks form (form type IK_TASK), where a task is given its stage.
''' </summary>
Public Class ClsTask
    Public Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Select Case pVal.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                If pVal.BeforeAction = False Then
                    ' The stage combo offers the company's stage types, so a task's U_IKSID is the
                    ' value that the project form's stage column selects.
                    Dim ObjForm As SAPbouiCOM.Form = oApplication.Forms.Item(FormUID)
                    Dim oCombo As SAPbouiCOM.ComboBox = ObjForm.Items.Item("cmb_sid").Specific
                    Dim oRecordSet As SAPbobsCOM.Recordset
                    oRecordSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRecordSet.DoQuery("select ""StageID"", ""Name"" from ""PMC2""")
                    For i As Integer = 0 To oRecordSet.RecordCount - 1
                        oCombo.ValidValues.Add(oRecordSet.Fields.Item("StageID").Value.ToString, oRecordSet.Fields.Item("Name").Value)
                        oRecordSet.MoveNext()
                    Next
                End If
        End Select
    End Sub
End Class
