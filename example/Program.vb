' The host's part: plays the SAP Business One client around SOLRAVEL. It makes the sample company
' from sample.sql, creates the client (the stand-in in stubs/) over it, starts SOLRAVEL.exe through
' its own Main, and plays a user through the add-on's jobs, printing what the add-on did. Its first
' argument is the connection string that the client hands the add-on.
Imports System.IO
Imports SAPbouiCOM

''' <summary>
''' Plays a user of the client against the add-on: it builds an in-memory client over a new company
''' database, runs SOLRAVEL.exe on a background thread and waits for the add-on's IK_TASK menu entry
''' before acting. Each later step raises a client event, such as a list pick, a validate, a button
''' press, a menu choice, a right click or an app event, and prints what the add-on changed on the
''' project form, the stage matrix or the menus. The stage matrix is item 234000062, and its cells
''' are found by column UID and a 1-based row.
''' </summary>
Public Module Program
    ' A client over a new company database that the SQL script makes.
    Public Function NewClient(Sql As String) As Application
        ' The constructor makes this client Application.Running, which SboGuiApi.Connect in the
        ' add-on matches against the same first argument; the temp file becomes the SQLite company
        ' database.
        Dim client As New Application(Environment.GetCommandLineArgs()(1), Path.GetTempFileName())
        ' The script runs before the add-on starts, so the tables exist when StartUp adds its user
        ' fields to them.
        client.Company.GetDICompany().GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset).DoQuery(Sql)
        Return client
    End Function

    Public Function Sample() As String
        ' Read from the same directory that SOLRAVEL.exe is started from.
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.sql"))
    End Function

    ' Opens the project form and loads project 1 into it, as the client does when a user browses
    ' to the project.
    Public Function OpenProject(client As Application) As Form
        ' OpenForm loads the embedded 234000045.xml, raises et_FORM_LOAD and returns the form that
        ' became active.
        Dim form As Form = client.OpenForm("234000045")
        For Each table As String In {"OPMG", "PMG1", "PMG4"}
            ' Each table gets its own condition AbsEntry = "1"; Query replaces the source's
            ' records and resets its Offset to 0.
            Dim conditions As New Conditions
            conditions.Add().Alias = "AbsEntry"
            conditions(0).CondVal = "1"
            form.DataSources.DBDataSources.Item(table).Query(conditions)
        Next
        Dim stages As Matrix = form.Items.Item("234000062").Specific
        ' The row count comes from the bound source with the most records, here the stage lines of
        ' project 1.
        stages.LoadFromDataSource()
        stages.AddRow() ' the empty row that the client keeps for a new stage
        ' Raised after the data is in place, and twice through BeforeAndAfter, so both the before
        ' and after handlers see the loaded project.
        client.RaiseFormDataEvent(form.UniqueID, BoEventTypes.et_FORM_DATA_LOAD)
        Return form
    End Function

    ' A user picks Value, under the list's Column, from the list of an item or a stage cell.
    Public Sub Choose(client As Application, ItemUID As String, ColUID As String, Row As Integer, Column As String, Value As String)
        Dim picked As New DataTable
        ' Row 0 of the picked table holds Value under Column; SetValue adds rows as needed.
        picked.SetValue(Column, 0, Value)
        ' RaiseItemEvent takes the list UID from the column when ColUID is not empty, and from the
        ' item otherwise.
        client.RaiseItemEvent(client.Forms.ActiveForm.UniqueID, BoEventTypes.et_CHOOSE_FROM_LIST, ItemUID, ColUID, Row, picked)
    End Sub

    ' The stage matrix's cell.
    Public Function StageCell(form As Form, ColUID As String, Row As Integer) As Object
        ' Each call wraps the same row dictionary, at index Row - 1, so a value set through it
        ' changes the matrix row.
        Return form.Items.Item("234000062").Specific.Columns.Item(ColUID).Cells.Item(Row).Specific
    End Function

    Private Sub Show(form As Form, ParamArray ColUIDs() As String)
        ' Includes the empty row that OpenProject adds.
        For Each row As Integer In Enumerable.Range(1, form.Items.Item("234000062").Specific.RowCount)
            Console.WriteLine("  stage row {0}: {1}", row, String.Join(", ", ColUIDs.Select(Function(c) c & " = " & StageCell(form, c, row).Value)))
        Next
    End Sub

    Sub Main()
        Dim client As Application = NewClient(Sample())
        Dim company As SAPbobsCOM.Company = client.Company.GetDICompany()
        ' Runs at process exit, whether the add-on ends the process or Main does.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Console.WriteLine("Ended: menu entry left: {0}; company connected: {1}", client.Menus.Exists("IK_TASK"), company.Connected)
        ' ExecuteAssembly runs the add-on in this AppDomain, so it sees this client as
        ' Application.Running; a background thread does not keep the process alive.
        Dim addOn As New Threading.Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SOLRAVEL.exe")))
        addOn.IsBackground = True
        addOn.Start()
        ' If the add-on thread dies without adding the entry, the next line throws, because Menus
        ' is a Dictionary.
        Do Until client.Menus.Exists("IK_TASK") OrElse Not addOn.IsAlive
            Threading.Thread.Sleep(100)
        Loop
        Console.WriteLine("Started: menu entry ""{0}"" added", client.Menus("IK_TASK").String)

        Dim form As Form = OpenProject(client)
        Console.WriteLine("Project form opened, with the fields:")
        For Each label As String In {"stpc", "ster", "stgl"}
            Dim item As Item = form.Items.Item(form.Items.Item(label).LinkTo)
            Console.WriteLine("  {0}: {1} bound to {2}.{3}, list {4}, enabled {5}", form.Items.Item(label).Specific.Caption, item.UniqueID, item.Specific.DataBind.TableName, item.Specific.DataBind.Alias, item.Specific.ChooseFromListUID, item.Enabled)
        Next
        Dim task As Column = form.Items.Item("234000062").Specific.Columns.Item("U_IKTASK")
        Console.WriteLine("  stage column U_IKTASK: list {0} of {1}, by {2}", task.ChooseFromListUID, form.ChooseFromLists.Item(task.ChooseFromListUID).ObjectType, task.ChooseFromListAlias)
        Console.WriteLine("Project loaded, totals in EUR without and with tax:")
        Show(form, "U_IKOPEN", "U_IKINV", "U_IKONVAT", "U_IKINVAT")

        Choose(client, "txt_pc", "", 0, "CurrCode", "EUR")
        Console.WriteLine("Currency EUR chosen: exchange rate for START {0}", form.Items.Item("txt_er").Specific.Value)
        Show(form, "U_IKOPEN", "U_IKINV")
        Choose(client, "txt_gl", "", 0, "AcctCode", "510000")
        Console.WriteLine("G/L account chosen: {0}", form.Items.Item("txt_gl").Specific.Value)

        Choose(client, "234000062", "U_IKTASK", 1, "Name", "Drawings")
        Dim conditions As Conditions = form.ChooseFromLists.Item("CFL_TASK").GetConditions()
        Console.WriteLine("Task list of stage row 1 limited to: {0}", String.Join(" or ", conditions.Select(Function(c) c.Alias & " = " & c.CondVal)))
        Console.WriteLine("Task chosen: {0}", StageCell(form, "U_IKTASK", 1).Value)
        Console.WriteLine("Task list opened on stage row 3, which has no stage yet, and closed:")
        ' No SelectedObjects are passed, so the add-on gets Nothing, as for a list closed without
        ' a pick.
        client.RaiseItemEvent(form.UniqueID, BoEventTypes.et_CHOOSE_FROM_LIST, "234000062", "U_IKTASK", 3)

        ' Setting the cell changes only the matrix row; the et_VALIDATE event then lets the add-on
        ' react to it.
        StageCell(form, "234000007", 2).Value = "3000"
        client.RaiseItemEvent(form.UniqueID, BoEventTypes.et_VALIDATE, "234000062", "234000007", 2)
        Console.WriteLine("Expected cost 3000 typed in stage row 2: planned cost {0}", StageCell(form, "U_IKPC", 2).Value)
        client.RaiseItemEvent(form.UniqueID, BoEventTypes.et_ITEM_PRESSED, "1")
        Console.WriteLine("Update pressed, stage dates:")
        Show(form, "234000002", "234000003")

        ' This entry is added so the output shows whether the add-on's right-click handler removes
        ' it.
        client.Menus.Add("Close", "Close", 1, 0)
        client.RaiseRightClickEvent()
        Console.WriteLine("Right click: ""Close"" entry left: {0}", client.Menus.Exists("Close"))
        client.ActivateMenuItem("IK_TASK")
        Dim stage As ComboBox = client.Forms.ActiveForm.Items.Item("cmb_sid").Specific
        Console.WriteLine("Menu entry chosen: form {0} opened, stages {1}", client.Forms.ActiveForm.TypeEx, String.Join(", ", stage.ValidValues.Select(Function(v) v.Value & " " & v.Description)))
        Dim order As Form = client.OpenForm("142")
        ' The result is False only when a before-action handler sets BubbleEvent to False.
        Console.WriteLine("Purchase order: button pressed, went through: {0}", client.RaiseItemEvent(order.UniqueID, BoEventTypes.et_ITEM_PRESSED, "1"))

        client.RaiseAppEvent(BoAppEventTypes.aet_FontChanged)
        Console.WriteLine("Client font changed, then shuts down")
        client.RaiseAppEvent(BoAppEventTypes.aet_ShutDown)
        Console.WriteLine("The add-on did not end the process")
        ' Reached only when the add-on lets the shutdown event return.
        Environment.Exit(1)
    End Sub
End Module
