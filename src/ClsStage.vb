''' <summary>
''' Extends one screen with project currency, exchange rate and G/L account fields, and fills
''' stage-matrix cells with converted amounts, tasks and dates. ItemEvent and FormDataEvent receive
''' the events and route them to the other methods. Those methods share the form, data source and
''' matrix fields, and each one reassigns them before use. At form load the code adds the extra
''' controls and their pickers. Picks, validations and data loads then refresh the rate, planned
''' cost and per-row totals. Several methods find the form through the active form's TypeCount, so
''' they expect that form instance to be active.
''' </summary>
Public Class ClsStage
    ''' <summary>
    ''' These fields are overwritten by whichever method ran last. The txt_pc branch reads
    ''' oDBs_Head, so it relies on ChooseFromListCondition having just set it.
    ''' </summary>
    Dim oDBs_Head, oDBs_Detail As SAPbouiCOM.DBDataSource
    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
    Dim oCFL As SAPbouiCOM.ChooseFromList
    Dim ObjForm As SAPbouiCOM.Form
    Dim objmatrix As SAPbouiCOM.Matrix
    Dim objmatrix2 As SAPbouiCOM.Matrix
    Public Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD

                    Dim item As SAPbouiCOM.Item
                    ' GetForm picks the instance of this form type whose count matches the active
                    ' form, so the load is assumed to happen while that instance is active.
                    ObjForm = oApplication.Forms.GetForm("234000045", oApplication.Forms.ActiveForm.TypeCount)

                    Dim oMatrix4 As SAPbouiCOM.Matrix
                    Dim oColumns4 As SAPbouiCOM.Columns
                    Dim oColumn4 As SAPbouiCOM.Column
                    oMatrix4 = ObjForm.Items.Item("234000062").Specific
                    oColumns4 = oMatrix4.Columns
                    oColumn4 = oColumns4.Item("U_IKTASK")
                    ' The picker must exist on the form before a column or edit can point to it by
                    ' UID, so each AddChooseFromList1 call comes before the matching
                    ' ChooseFromListUID assignment.
                    AddChooseFromList1("CFL_TASK", "IK_TASK")
                    oColumn4.ChooseFromListUID = "CFL_TASK"
                    oColumn4.ChooseFromListAlias = "Name"

                    item = ObjForm.Items.Item("234000048")
                    ' Each added label or edit copies the left, width and height of a reference
                    ' item and sits 15 below it. For example, stpc sits 15 below 234000048, and
                    ' ster sits 15 below stpc, so ster is 30 below 234000048.
                    Dim stpc As SAPbouiCOM.Item = ObjForm.Items.Add("stpc", SAPbouiCOM.BoFormItemTypes.it_STATIC)
                    stpc.Top = item.Top + 15
                    stpc.Left = item.Left
                    stpc.Width = item.Width
                    stpc.Height = item.Height
                    stpc.Specific.Caption = "Project Currency"
                    item = ObjForm.Items.Item("234000049")
                    Dim txt_pc As SAPbouiCOM.Item = ObjForm.Items.Add("txt_pc", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    txt_pc.Top = item.Top + 15
                    txt_pc.Left = item.Left
                    txt_pc.Width = item.Width
                    txt_pc.Height = item.Height
                    stpc.LinkTo = txt_pc.UniqueID
                    Dim txtedit As SAPbouiCOM.EditText
                    txtedit = ObjForm.Items.Item("txt_pc").Specific
                    ' The edit is bound to header field U_IKCURR, so the picked currency is saved
                    ' with the header record.
                    txtedit.DataBind.SetBound(True, "OPMG", "U_IKCURR")
                    AddChooseFromList1("CFL_PC", "37")
                    txtedit.ChooseFromListUID = "CFL_PC"
                    txtedit.ChooseFromListAlias = "CurrCode"

                    item = ObjForm.Items.Item("stpc")
                    Dim ster As SAPbouiCOM.Item = ObjForm.Items.Add("ster", SAPbouiCOM.BoFormItemTypes.it_STATIC)
                    ster.Top = item.Top + 15
                    ster.Left = item.Left
                    ster.Width = item.Width
                    ster.Height = item.Height
                    ster.Specific.Caption = "Exchange Rate"
                    item = ObjForm.Items.Item("txt_pc")
                    Dim txt_er As SAPbouiCOM.Item = ObjForm.Items.Add("txt_er", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    txt_er.Top = item.Top + 15
                    txt_er.Left = item.Left
                    txt_er.Width = item.Width
                    txt_er.Height = item.Height
                    ster.LinkTo = txt_er.UniqueID
                    Dim txtedit3 As SAPbouiCOM.EditText
                    txtedit3 = ObjForm.Items.Item("txt_er").Specific
                    txtedit3.DataBind.SetBound(True, "OPMG", "U_IKERATE")
                    ' The rate edit is bound to U_IKERATE but stays read-only. The code re-enables
                    ' it only briefly to write a looked-up rate.
                    ObjForm.Items.Item("txt_er").Enabled = False

                    ' Runs at load so matrix rows already present get their empty start and
                    ' closing dates from the header.
                    filldate()

                    item = ObjForm.Items.Item("234000024")
                    Dim stgl As SAPbouiCOM.Item = ObjForm.Items.Add("stgl", SAPbouiCOM.BoFormItemTypes.it_STATIC)
                    ' The label is placed under 234000024, lowered by its own height, the height
                    ' of 234000027 and 10 more. This lines it up with txt_gl, which is set 7 below
                    ' 234000027.
                    stgl.Top = item.Top + item.Height + ObjForm.Items.Item("234000027").Height + 10
                    stgl.Left = item.Left
                    stgl.Width = item.Width
                    stgl.Height = item.Height
                    stgl.Specific.Caption = "G/L Account"
                    item = ObjForm.Items.Item("234000027")
                    Dim txt_gl As SAPbouiCOM.Item = ObjForm.Items.Add("txt_gl", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    txt_gl.Top = item.Top + item.Height + 7
                    txt_gl.Left = item.Left
                    txt_gl.Width = ObjForm.Items.Item("234000025").Width
                    txt_gl.Height = item.Height
                    stgl.LinkTo = txt_gl.UniqueID
                    Dim oEdit1 As SAPbouiCOM.EditText = ObjForm.Items.Item("txt_gl").Specific
                    oEdit1.DataBind.SetBound(True, "OPMG", "U_IKGLAC")
                    AddChooseFromList1("CFL_GL", "1")
                    oEdit1.ChooseFromListUID = "CFL_GL"
                    oEdit1.ChooseFromListAlias = "AcctCode"

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ObjForm = oApplication.Forms.Item(pVal.FormUID)
                    ' Before the task list opens, its conditions are rebuilt from the current row.
                    ' After a pick, the chosen name is written into the cell.
                    If pVal.ItemUID = "234000062" And pVal.ColUID = "U_IKTASK" And pVal.BeforeAction = True Then
                        FilterTasks(FormUID, pVal)
                    End If
                    If pVal.ItemUID = "234000062" And pVal.ColUID = "U_IKTASK" And pVal.BeforeAction = False Then
                        ChooseFromListCondition(FormUID, pVal)
                    End If
                    If pVal.ItemUID = "txt_pc" And pVal.BeforeAction = False Then
                        ' Errors from the pick itself, for example when nothing was chosen, are
                        ' ignored so the rate lookup still runs.
                        Try
                            ChooseFromListCondition(FormUID, pVal)
                        Catch ex As Exception
                        End Try
                        Dim oRecordSet As SAPbobsCOM.Recordset
                        Dim currency As Object
                        oRecordSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' oDBs_Head was set just before by ChooseFromListCondition. The value read
                        ' here is the newly picked currency.
                        currency = oDBs_Head.GetValue("U_IKCURR", 0)
                        Dim startdate As String = oDBs_Head.GetValue("START", 0)
                        Dim query As String
                        ' The rate is looked up for the project START date exactly as the data
                        ' source returns it. Quotes in the currency code are doubled.
                        ' With no rate row, as for the local currency, the rate is 1.
                        query = "select ""rate"" from ""ortt"" where ""ratedate""=" & "'" & startdate & "'" & " and ""Currency""=" & "'" + Replace(CStr(currency), "'", "''") + "'"
                        oRecordSet.DoQuery(query)
                        Dim rcnt As Object = oRecordSet.RecordCount
                        Dim rate As Double = oRecordSet.Fields.Item("rate").Value
                        If rcnt = 0 Then rate = 1
                        ' The item is enabled only so its value can be set. Focus then moves to
                        ' 234000013 before it is disabled again, because an item that holds focus
                        ' cannot be disabled.
                        ObjForm.Items.Item("txt_er").Enabled = True
                        ObjForm.Items.Item("txt_er").Specific.value = rate.ToString
                        ObjForm.Items.Item("234000013").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                        ObjForm.Items.Item("txt_er").Enabled = False
                        ' The converted totals depend on U_IKCURR, so they are recomputed for the
                        ' new currency. The tax-inclusive columns are not refreshed here.
                        calcamt()
                    End If
                    If pVal.ItemUID = "txt_gl" And pVal.BeforeAction = False And pVal.ActionSuccess Then
                        Try
                            ChooseFromListCondition(FormUID, pVal)
                        Catch ex As Exception
                        End Try
                    End If

                Case SAPbouiCOM.BoEventTypes.et_VALIDATE
                    ObjForm = oApplication.Forms.Item(pVal.FormUID)
                    ' Any validation on this form disables the rate edit again, which keeps it
                    ' read-only after other code has enabled it.
                    ObjForm.Items.Item("txt_er").Enabled = False
                    If pVal.ItemUID = "txt_pc" And pVal.BeforeAction = False And pVal.InnerEvent = False Then
                        ObjForm = oApplication.Forms.Item(pVal.FormUID)
                        oDBs_Head = ObjForm.DataSources.DBDataSources.Item("OPMG")
                        Dim rset As SAPbobsCOM.Recordset
                        rset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    End If

                    ' Runs before the validation completes, so the planned cost is recomputed from
                    ' the value being entered in column 234000007.
                    If pVal.ItemUID = "234000062" And pVal.ColUID = "234000007" And pVal.BeforeAction = True And pVal.InnerEvent = False Then
                        CalcPlannedCost(FormUID, pVal)
                    End If

                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Before item 1 acts, empty row dates are filled from the header again, so
                    ' rows added since load are covered.
                    If pVal.ItemUID = "1" And pVal.BeforeAction = True Then
                        filldate()
                    End If

            End Select
        Catch ex As Exception
            oApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Public Sub FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try
            Select Case BusinessObjectInfo.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                    If BusinessObjectInfo.BeforeAction = False Then
                        ' After a record loads, both sets of per-row totals are recomputed for
                        ' that record, and the rate edit is made read-only again.
                        ObjForm = oApplication.Forms.GetForm("234000045", oApplication.Forms.ActiveForm.TypeCount)
                        ObjForm.Items.Item("txt_er").Enabled = False
                        calcamt()
                        calcamtwithtax()
                    End If
            End Select
        Catch ex As Exception
            oApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' For each matrix row i, the method fetches the PMG4 lines of the current project with LineId
    ''' i and sums their converted totals by TYP. It then writes the rounded sums to U_IKINV and
    ''' U_IKOPEN.
    ''' </summary>
    Sub calcamt()
        ObjForm = oApplication.Forms.GetForm("234000045", oApplication.Forms.ActiveForm.TypeCount)
        objmatrix = ObjForm.Items.Item("234000062").Specific
        objmatrix2 = ObjForm.Items.Item("234000080").Specific
        oDBs_Head = ObjForm.DataSources.DBDataSources.Item("OPMG")
        oDBs_Detail = ObjForm.DataSources.DBDataSources.Item("PMG4")
        Dim oRecordSet, oRecordSet1 As SAPbobsCOM.Recordset
        oRecordSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet1 = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim qrry As String
        Dim totalinvoices As Double
        Dim totalorders As Double
        For i As Integer = 1 To objmatrix.VisualRowCount - 1
            ' AbsEntry and the row number are embedded as quoted literals. Matrix row i is matched
            ' to PMG4 LineId i.
            qrry = "SELECT ""TYP"", ""Total"", ""DocDate""  FROM PMG4  Where ""AbsEntry""=" + "'" + oDBs_Head.GetValue("AbsEntry", 0).ToString() + "'" + " and ""LineId""=" + "'" + CStr(i) + "'"
            oRecordSet.DoQuery(qrry)
            ' The loop runs RecordCount times and calls MoveNext each time, so every line of the
            ' row is visited once. Lines whose TYP is neither 22 nor 18, or whose Total is 0, add
            ' nothing.
            For j As Integer = 0 To oRecordSet.RecordCount - 1
                ' TYP 22 amounts go into totalorders, which is written to U_IKOPEN. TYP 18 amounts
                ' go into totalinvoices, which is written to U_IKINV.
                If oRecordSet.Fields.Item("TYP").Value = 22 And oRecordSet.Fields.Item("Total").Value <> 0 Then
                    Dim qrry2 As String
                    qrry2 = "select ""Rate"" from ""ORTT"" where ""RateDate""=" + "'" + oRecordSet.Fields.Item("DocDate").Value + "'" + "and ""Currency""=" + "'" + Replace(oDBs_Head.GetValue("U_IKCURR", 0), "'", "''") + "'"
                    oRecordSet1.DoQuery(qrry2)
                    ' The amount is divided by the rate for the document's own date, not the
                    ' project rate. For example, Total 1000 at Rate 4 adds 250 to the row.
                    ' With no rate row, as for the local currency, the rate is 1.
                    totalorders = totalorders + (oRecordSet.Fields.Item("Total").Value / If(oRecordSet1.RecordCount = 0, 1, oRecordSet1.Fields.Item("Rate").Value))
                ElseIf oRecordSet.Fields.Item("TYP").Value = 18 And oRecordSet.Fields.Item("Total").Value <> 0 Then
                    Dim qrry2 As String
                    qrry2 = "select ""Rate"" from ""ORTT"" where ""RateDate""=" + "'" + oRecordSet.Fields.Item("DocDate").Value + "'" + "and ""Currency""=" + "'" + Replace(oDBs_Head.GetValue("U_IKCURR", 0), "'", "''") + "'"
                    oRecordSet1.DoQuery(qrry2)
                    totalinvoices = totalinvoices + (oRecordSet.Fields.Item("Total").Value / If(oRecordSet1.RecordCount = 0, 1, oRecordSet1.Fields.Item("Rate").Value))
                End If
                oRecordSet.MoveNext()
            Next
            ' The sums are written only after all lines of the row are read. They are then reset,
            ' so the rows never share a running total.
            objmatrix.Columns.Item("U_IKINV").Cells.Item(i).Specific.value = Math.Round(totalinvoices, 2)
            totalinvoices = 0
            objmatrix.Columns.Item("U_IKOPEN").Cells.Item(i).Specific.value = Math.Round(totalorders, 2)
            totalorders = 0
        Next
        ' The click moves focus off the matrix once all cells are written.
        ObjForm.Items.Item("234000013").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
    End Sub
    ''' <summary>
    ''' Works like calcamt, but Total only decides whether a line counts. The amount added is the
    ''' DocTotal of the document with the line's DOCNUM. TYP 22 lines are looked up in OPOR and TYP
    ''' 18 lines in OPCH.
    ''' </summary>
    Sub calcamtwithtax()
        ObjForm = oApplication.Forms.GetForm("234000045", oApplication.Forms.ActiveForm.TypeCount)
        objmatrix = ObjForm.Items.Item("234000062").Specific
        objmatrix2 = ObjForm.Items.Item("234000080").Specific
        oDBs_Head = ObjForm.DataSources.DBDataSources.Item("OPMG")
        oDBs_Detail = ObjForm.DataSources.DBDataSources.Item("PMG4")
        Dim oRecordSet, oRecordSet1, oRecordSet2 As SAPbobsCOM.Recordset
        oRecordSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet1 = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet2 = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim qrry As String
        ' As in calcamt, the sums are rounded to 2 decimals only when they are written.
        Dim totalinvoices As Double
        Dim totalorders As Double
        For i As Integer = 1 To objmatrix.VisualRowCount - 1
            qrry = "SELECT ""TYP"", ""Total"", ""DocDate"",""DOCNUM""  FROM PMG4  Where ""AbsEntry""=" + "'" + oDBs_Head.GetValue("AbsEntry", 0).ToString() + "'" + " and ""LineId""=" + "'" + CStr(i) + "'"
            oRecordSet.DoQuery(qrry)
            For j As Integer = 0 To oRecordSet.RecordCount - 1
                If oRecordSet.Fields.Item("TYP").Value = 22 And oRecordSet.Fields.Item("Total").Value <> 0 Then
                    Dim qrry2 As String
                    qrry2 = "select ""Rate"" from ""ORTT"" where ""RateDate""=" + "'" + oRecordSet.Fields.Item("DocDate").Value + "'" + "and ""Currency""=" + "'" + Replace(oDBs_Head.GetValue("U_IKCURR", 0), "'", "''") + "'"
                    oRecordSet1.DoQuery(qrry2)
                    ' The document is matched only by DocNum. DocTotal is read from the first row
                    ' returned and divided by the same date-based rate as in calcamt.
                    qrry2 = "select ""DocTotal"" from ""OPOR"" where ""DocNum""=" + "'" + oRecordSet.Fields.Item("DOCNUM").Value.ToString + "'"
                    oRecordSet2.DoQuery(qrry2)
                    totalorders = totalorders + (oRecordSet2.Fields.Item("DocTotal").Value / If(oRecordSet1.RecordCount = 0, 1, oRecordSet1.Fields.Item("Rate").Value))
                ElseIf oRecordSet.Fields.Item("TYP").Value = 18 And oRecordSet.Fields.Item("Total").Value <> 0 Then
                    Dim qrry2 As String
                    qrry2 = "select ""Rate"" from ""ORTT"" where ""RateDate""=" + "'" + oRecordSet.Fields.Item("DocDate").Value + "'" + "and ""Currency""=" + "'" + Replace(oDBs_Head.GetValue("U_IKCURR", 0), "'", "''") + "'"
                    oRecordSet1.DoQuery(qrry2)
                    qrry2 = "select ""DocTotal"" from ""OPCH"" where ""DocNum""=" + "'" + oRecordSet.Fields.Item("DOCNUM").Value.ToString + "'"
                    oRecordSet2.DoQuery(qrry2)
                    totalinvoices = totalinvoices + (oRecordSet2.Fields.Item("DocTotal").Value / If(oRecordSet1.RecordCount = 0, 1, oRecordSet1.Fields.Item("Rate").Value))
                End If
                oRecordSet.MoveNext()
            Next
            ' The results go to U_IKINVAT and U_IKONVAT, beside the U_IKINV and U_IKOPEN values
            ' that calcamt writes.
            objmatrix.Columns.Item("U_IKINVAT").Cells.Item(i).Specific.value() = Math.Round(totalinvoices, 2)
            totalinvoices = 0
            objmatrix.Columns.Item("U_IKONVAT").Cells.Item(i).Specific.value() = Math.Round(totalorders, 2)
            totalorders = 0
        Next
        ObjForm.Items.Item("234000013").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
    End Sub

    ''' <summary>
    ''' Registers a single-selection picker with the given UID and object type on the form. The form
    ''' load adds each UID once, and the pickers are then found by UID in ChooseFromListCondition
    ''' and FilterTasks.
    ''' </summary>
    Sub AddChooseFromList1(ByVal UniqueId As String, ByVal ObjectType As String)
        Dim ochoos As SAPbouiCOM.ChooseFromListCollection
        Dim ochoosrcd As SAPbouiCOM.ChooseFromList
        Dim ochoospara As SAPbouiCOM.ChooseFromListCreationParams
        ObjForm = oApplication.Forms.GetForm("234000045", oApplication.Forms.ActiveForm.TypeCount)
        ochoos = ObjForm.ChooseFromLists
        ochoospara = oApplication.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)
        ochoospara.MultiSelection = False
        ochoospara.UniqueID = UniqueId
        ochoospara.ObjectType = ObjectType
        ochoosrcd = ochoos.Add(ochoospara)

    End Sub
    ''' <summary>
    ''' The method writes the value picked in a choose-from-list into its target, chosen by the
    ''' picker's UID. A task name goes into the task cell, a currency code into txt_pc, and an
    ''' account code into txt_gl.
    ''' </summary>
    Sub ChooseFromListCondition(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)

        ObjForm = oApplication.Forms.Item(pVal.FormUID)
        oCFLEvento = pVal
        Dim sCFL_ID As String
        sCFL_ID = oCFLEvento.ChooseFromListUID
        oCFL = ObjForm.ChooseFromLists.Item(sCFL_ID)
        Dim oDT As SAPbouiCOM.DataTable
        ' With MultiSelection off, only row 0 of SelectedObjects is read. If nothing is chosen,
        ' SelectedObjects is Nothing and the GetValue calls throw. The Try blocks around them
        ' absorb this.
        oDT = oCFLEvento.SelectedObjects

        ' PMG1 and OPMG are stored in the shared fields, so the txt_pc branch of ItemEvent can
        ' read the header right after this call.
        oDBs_Detail = ObjForm.DataSources.DBDataSources.Item("PMG1")
        oDBs_Head = ObjForm.DataSources.DBDataSources.Item("OPMG")


        If oCFL.UniqueID = "CFL_TASK" Then
            objmatrix = ObjForm.Items.Item("234000062").Specific
            ' GetLineData copies the row into its bound data source before the task cell is
            ' written.
            objmatrix.GetLineData(pVal.Row)
            Try
                objmatrix.Columns.Item("U_IKTASK").Cells.Item(pVal.Row).Specific.value = oDT.GetValue("Name", 0)
            Catch ex As Exception

            End Try

        End If
        If oCFL.UniqueID = "CFL_PC" Then
            Dim oEdit As SAPbouiCOM.EditText = ObjForm.Items.Item("txt_pc").Specific
            ' Setting the bound edit's value also sets U_IKCURR in OPMG, which the rate lookup
            ' reads next.
            oEdit.Value = oDT.GetValue("CurrCode", 0)
        End If
        If oCFL.UniqueID = "CFL_GL" Then
            Dim oEdit As SAPbouiCOM.EditText = ObjForm.Items.Item("txt_gl").Specific
            oEdit.Value = oDT.GetValue("AcctCode", 0)
        End If

    End Sub

    ''' <summary>
    ''' Limits the task picker to tasks whose U_IKSID equals the value selected in column 234000004
    ''' of the current row.
    ''' </summary>
    Sub FilterTasks(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)
        Try
            ObjForm = oApplication.Forms.Item(FormUID)
            Dim oCon As SAPbouiCOM.Conditions
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon1 As SAPbouiCOM.Condition
            oCon = New SAPbouiCOM.Conditions
            Dim oCFL As SAPbouiCOM.ChooseFromList
            oCFL = ObjForm.ChooseFromLists.Item("CFL_TASK")
            ' Old conditions are cleared first, so earlier rows' filters do not pile up. If the
            ' query returns no rows, the condition set stays empty.
            oCFL.SetConditions(Nothing)
            oCons = oCFL.GetConditions()

            objmatrix = ObjForm.Items.Item("234000062").Specific
            ' The column cell is read through its selected entry, so a cell with nothing selected
            ' throws. The Catch below reports that on the status bar.
            Dim lev1 As Object = objmatrix.Columns.Item("234000004").Cells.Item(pVal.Row).Specific.selected.Value
            Dim oRecordSet As SAPbobsCOM.Recordset
            oRecordSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRecordSet.DoQuery("Select  ""Code"", ""Name"" From ""@IK_TASK"" where ""U_IKSID""=" + "'" + lev1 + "'" + " ")
            Dim count As Integer = oRecordSet.RecordCount
            ' Each task adds a Name-equals condition. Every condition except the last is joined to
            ' the next with OR. For example, tasks A and B give Name = A OR Name = B.
            For i As Integer = 0 To oRecordSet.RecordCount - 1
                If i = oRecordSet.RecordCount - 1 Then
                    oCon1 = oCons.Add()
                    oCon1.Alias = "Name"
                    oCon1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon1.CondVal = oRecordSet.Fields.Item("Name").Value
                Else
                    oCon1 = oCons.Add()
                    oCon1.Alias = "Name"
                    oCon1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon1.CondVal = oRecordSet.Fields.Item("Name").Value
                    oCon1.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR
                End If
                oRecordSet.MoveNext()

            Next
            oCFL.SetConditions(oCons)

        Catch ex As Exception
            oApplication.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Planned cost for the edited row is the row's EXPCOSTS divided by the header's U_IKERATE,
    ''' rounded to 2 decimals. For example, 1000 at rate 4 gives 250.00.
    ''' </summary>
    Sub CalcPlannedCost(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent)

        ObjForm = oApplication.Forms.Item(pVal.FormUID)

        oDBs_Head = ObjForm.DataSources.DBDataSources.Item("OPMG")
        oDBs_Detail = ObjForm.DataSources.DBDataSources.Item("PMG1")

        objmatrix = ObjForm.Items.Item("234000062").Specific
        ' GetLineData copies the row into PMG1, so reading at the data source's Offset gets this
        ' row's EXPCOSTS.
        objmatrix.GetLineData(pVal.Row)
        Dim rate As Object = oDBs_Head.GetValue("U_IKERATE", 0)
        Dim exp As Object = oDBs_Detail.GetValue("EXPCOSTS", oDBs_Detail.Offset)

        Dim PC As Double = Math.Round(exp / rate, 2)
        Try
            ' A failed write to U_IKPC is ignored.
            objmatrix.Columns.Item("U_IKPC").Cells.Item(pVal.Row).Specific.value = PC
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Fills each matrix row's empty start date (column 234000002) with header START and each empty
    ''' closing date (column 234000003) with header CLOSING. Dates already present are left
    ''' unchanged.
    ''' </summary>
    Sub filldate()
        Dim form As SAPbouiCOM.Form
        form = oApplication.Forms.GetForm("234000045", oApplication.Forms.ActiveForm.TypeCount)
        objmatrix = form.Items.Item("234000062").Specific
        oDBs_Head = form.DataSources.DBDataSources.Item("OPMG")
        oDBs_Detail = form.DataSources.DBDataSources.Item("PMG1")
        Dim rcnt As Integer = objmatrix.RowCount
        ' RowCount counts every matrix row, so the last row is included too, unlike in the total
        ' loops.
        For i As Integer = 1 To rcnt
            If objmatrix.Columns.Item("234000002").Cells.Item(i).Specific.value = "" Then
                objmatrix.Columns.Item("234000002").Cells.Item(i).Specific.value = oDBs_Head.GetValue("START", 0)
            End If
            If objmatrix.Columns.Item("234000003").Cells.Item(i).Specific.value = "" Then
                objmatrix.Columns.Item("234000003").Cells.Item(i).Specific.value = oDBs_Head.GetValue("CLOSING", 0)
            End If
        Next
    End Sub
End Class
