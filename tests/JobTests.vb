' SOLRAVEL's jobs, one test each, then the rules they rest on. Each test starts the add-on in this
' process on a client (the stand-in in stubs/) over a new company, and plays the user's part with
' the example's helpers.
Imports SAPbouiCOM
Imports Xunit
Imports example.Program

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests
    ' A company without the add-on's schema and without stage types.
    Const Bare As String = "CREATE TABLE OPMG (AbsEntry INTEGER); CREATE TABLE PMG1 (AbsEntry INTEGER);"

    ''' <summary>
    ''' Holds the client that the latest Start made. Each test sets it before reading it, and every
    ''' helper and assertion goes through it. The assembly attribute runs tests one at a time, so no
    ''' two tests share an add-on run.
    ''' </summary>
    Private client As Application

    ' A client over the company that Sql makes, with the add-on started on it.
    Private Function Start(Optional Sql As String = Nothing) As Application
        ' When Sql is Nothing, the client is built over the sample company; tests pass Bare to get
        ' a company without schema or stage types.
        client = NewClient(If(Sql, Sample()))
        ' StartUp runs in this process after the client exists, so events the test raises on the
        ' client reach the add-on's handlers.
        Call New SOLRAVEL.clsUtilities().StartUp()
        Return client
    End Function

    ' The sample's project, loaded on the project form.
    Private Function Project() As Form
        Return OpenProject(Start())
    End Function

    Private Shared Function Cells(form As Form, ColUIDs As String(), Rows As Integer) As String()
        ' Gives one string per stage row, from 1 to Rows, with the cells of ColUIDs joined by
        ' single spaces. An empty row over four columns comes out as three spaces, which is the "
        ' " expected for the last row in the totals test.
        Return Enumerable.Range(1, Rows).Select(Function(row) String.Join(" ", ColUIDs.Select(Function(c) StageCell(form, c, row).Value))).ToArray()
    End Function

    <Fact> Sub StartUpConnectsAndMakesTheSchema()
        Start(Bare)
        Dim rs As SAPbobsCOM.Recordset = client.Company.GetDICompany().GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The query names every column and table that startup should add to the bare company, so
        ' this test relies on all of them existing.
        rs.DoQuery("select U_IKCURR, U_IKERATE, U_IKGLAC from OPMG; select U_IKTASK, U_IKPC, U_IKINV, U_IKOPEN, U_IKINVAT, U_IKONVAT from PMG1; select Code, Name, U_IKSID from ""@IK_TASK""")
        rs.DoQuery("select TableName from OUDO where Code = 'IK_TASK'")
        Assert.Equal("IK_TASK", rs.Fields.Item("TableName").Value)
        Assert.Equal("Tasks", client.Menus("IK_TASK").String)
    End Sub

    <Fact> Sub ShutDownRemovesTheMenuDisconnectsAndEnds()
        ' The program runs as a separate process under mono with the SOLRAVEL-TEST argument, and
        ' its standard output is captured to check how it shuts down.
        Dim run As New Diagnostics.ProcessStartInfo("mono", "example.exe SOLRAVEL-TEST") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Using example As Diagnostics.Process = Diagnostics.Process.Start(run)
            ' Reading all output before WaitForExit keeps the child from blocking on a full output
            ' pipe while the test waits for it to end.
            Dim output As String = example.StandardOutput.ReadToEnd()
            example.WaitForExit()
            Assert.EndsWith("Client font changed, then shuts down" & vbLf & "Ended: menu entry left: False; company connected: False" & vbLf, output)
            Assert.Equal(0, example.ExitCode)
        End Using
    End Sub

    <Fact> Sub ProjectFormGetsItsFields()
        Start().OpenForm("234000045")
        ' The assertions read this second form, so the fields must be added to each new project
        ' form, not only the first one opened.
        Dim form As Form = client.OpenForm("234000045") ' a second project form
        Dim fields = {"stpc", "ster", "stgl"}.Select(Function(label) form.Items.Item(label).Specific.Caption & ": " & form.Items.Item(label).LinkTo)
        Dim bindings = {"txt_pc", "txt_er", "txt_gl"}.Select(Function(uid) form.Items.Item(uid).Specific.DataBind.Alias & " " & form.Items.Item(uid).Specific.ChooseFromListUID & " " & form.Items.Item(uid).Enabled)
        Assert.Equal({"Project Currency: txt_pc", "Exchange Rate: txt_er", "G/L Account: txt_gl"}, fields)
        ' The rate field has no choose list, which leaves two spaces between its alias and its
        ' state, and it is not editable.
        Assert.Equal({"U_IKCURR CFL_PC True", "U_IKERATE  False", "U_IKGLAC CFL_GL True"}, bindings)
        Assert.Equal({"CFL_TASK IK_TASK", "CFL_PC 37", "CFL_GL 1"}, form.ChooseFromLists.Select(Function(l) l.UniqueID & " " & l.ObjectType))
        Assert.Equal("CFL_TASK Name", form.Items.Item("234000062").Specific.Columns.Item("U_IKTASK").ChooseFromListUID & " " & form.Items.Item("234000062").Specific.Columns.Item("U_IKTASK").ChooseFromListAlias)
    End Sub

    <Fact> Sub CurrencyChoiceReadsTheRateAndRecomputesTotals()
        Dim form As Form = Project()
        ' Clearing stage 2's open amount first shows that the currency choice refills it instead
        ' of leaving old values in place.
        StageCell(form, "U_IKOPEN", 2).Value = ""
        Choose(client, "txt_pc", "", 0, "CurrCode", "EUR")
        Assert.Equal("EUR 4", form.Items.Item("txt_pc").Specific.Value & " " & form.Items.Item("txt_er").Specific.Value)
        ' Stage 2's documents follow stage 1's zero-total order in PMG4; each is over its own date's rate.
        Assert.Equal({"0 200", "400 333.33"}, Cells(form, {"U_IKOPEN", "U_IKINV"}, 2))
        ' The local currency has no rate rows; its rate is 1.
        Choose(client, "txt_pc", "", 0, "CurrCode", "PLN")
        ' With rate 1, the local-currency totals appear unconverted next to the rate that is read
        ' back.
        Assert.Equal({"1", "0 1000", "1600 1000"}, Cells(form, {"U_IKOPEN", "U_IKINV"}, 2).Prepend(form.Items.Item("txt_er").Specific.Value))
    End Sub

    <Fact> Sub AccountChoiceFillsTheAccount()
        Dim form As Form = Project()
        Choose(client, "txt_gl", "", 0, "AcctCode", "510000")
        Assert.Equal("510000", form.DataSources.DBDataSources.Item("OPMG").GetValue("U_IKGLAC", 0))
    End Sub

    <Fact> Sub TaskListShowsTheRowsStageAndTheChosenTaskIsWritten()
        Dim form As Form = Project()
        Choose(client, "234000062", "U_IKTASK", 1, "Name", "Drawings")
        ' The conditions for row 1's stage list its task names joined by OR, and the last one has
        ' no following relationship.
        Assert.Equal({"Name Drawings cr_OR", "Name Permits 0"}, form.ChooseFromLists.Item("CFL_TASK").GetConditions().Select(Function(c) c.Alias & " " & c.CondVal & " " & c.Relationship.ToString()))
        Assert.Equal("Drawings", StageCell(form, "U_IKTASK", 1).Value)
    End Sub

    <Fact> Sub TaskListConditionsAreTheRowsOwnAndNeedAStage()
        Dim form As Form = Project()
        Choose(client, "234000062", "U_IKTASK", 1, "Name", "Drawings")
        Choose(client, "234000062", "U_IKTASK", 2, "Name", "Foundation")
        ' After the row 2 choice only that row's condition is left, so conditions are rebuilt for
        ' each row and are not added to the earlier ones.
        Assert.Equal({"Foundation"}, form.ChooseFromLists.Item("CFL_TASK").GetConditions().Select(Function(c) c.CondVal))
        ' Row 3 has no stage, so opening its task list must report an error instead of showing
        ' every task.
        client.RaiseItemEvent(form.UniqueID, BoEventTypes.et_CHOOSE_FROM_LIST, "234000062", "U_IKTASK", 3)
        Assert.Equal(BoStatusBarMessageType.smt_Error, client.StatusBar.LastType)
    End Sub

    <Fact> Sub ExpectedCostGivesThePlannedCost()
        Dim form As Form = Project()
        Choose(client, "txt_pc", "", 0, "CurrCode", "EUR")
        StageCell(form, "234000007", 2).Value = "3001"
        client.RaiseItemEvent(form.UniqueID, BoEventTypes.et_VALIDATE, "234000062", "234000007", 2)
        ' An entered cost of 3001 at the EUR rate of 4 gives 750.25, which matches dividing the
        ' cost by the project rate.
        Assert.Equal("750.25", StageCell(form, "U_IKPC", 2).Value)
    End Sub

    <Fact> Sub UpdateFillsOnlyEmptyStageDates()
        Dim form As Form = Project()
        client.RaiseItemEvent(form.UniqueID, BoEventTypes.et_ITEM_PRESSED, "1")
        ' The sample's stages keep their filled dates, and only the empty ones are filled when the
        ' form is updated.
        Assert.Equal({"20260101 20260331", "20260101 20261231"}, Cells(form, {"234000002", "234000003"}, 2))
    End Sub

    <Fact> Sub LoadedProjectGetsTotalsWithoutAndWithTaxButTheLastRow()
        Dim form As Form = Project()
        Assert.False(form.Items.Item("txt_er").Enabled)
        Assert.Equal({"0 200 0 230", "400 333.33 425 383.33", "   "}, Cells(form, {"U_IKOPEN", "U_IKINV", "U_IKONVAT", "U_IKINVAT"}, 3))
    End Sub

    <Fact> Sub RightClickRemovesCloseAndReportsErrors()
        Start()
        ' With no form open, the right-click handler fails, and the failure is reported as an
        ' error on the status bar.
        client.RaiseRightClickEvent()
        Assert.Equal(BoStatusBarMessageType.smt_Error, client.StatusBar.LastType)
        client.OpenForm("142")
        client.Menus.Add("Close", "Close", 1, 0)
        client.RaiseRightClickEvent()
        Assert.False(client.Menus.Exists("Close"))
    End Sub

    <Fact> Sub MenuEntryOpensTheTasksFormWithTheStages()
        Start()
        client.ActivateMenuItem("IK_TASK")
        Dim form As Form = client.Forms.ActiveForm
        Dim stage As ComboBox = form.Items.Item("cmb_sid").Specific
        Assert.Equal("IK_TASK @IK_TASK.U_IKSID", form.TypeEx & " " & stage.DataBind.TableName & "." & stage.DataBind.Alias)
        Assert.Equal({"1 Design", "2 Construction"}, stage.ValidValues.Select(Function(v) v.Value & " " & v.Description))
    End Sub

    <Fact> Sub PurchaseOrderEventsGoThrough()
        Start()
        Dim order As Form = client.OpenForm("142")
        ' The raised event is expected to come back True and to leave no status text, so the
        ' add-on neither blocks nor reports on it.
        Assert.True(client.RaiseItemEvent(order.UniqueID, BoEventTypes.et_ITEM_PRESSED, "1"))
        Assert.Equal("", client.StatusBar.LastText)
    End Sub

    <Fact> Sub HandlerErrorsGoToTheStatusBar()
        Start(Bare).ActivateMenuItem("IK_TASK")
        Assert.Equal(BoStatusBarMessageType.smt_Error, client.StatusBar.LastType)
        ' On the bare company, the error from opening the tasks form reaches the status bar with
        ' the name PMC2 in its text.
        Assert.Contains("PMC2", client.StatusBar.LastText)
    End Sub

    <Fact> Sub ReportWindowOpensOverAnOwnerHandleWithItsViewerFillingIt()
        Using owner As New Windows.Forms.Form, report As New SOLRAVEL.rptForm
            owner.Show()
            ' The report is shown over a raw window handle, and the assertions expect its Owner to
            ' resolve to the same WinForms form that owns that handle.
            report.Show(New SOLRAVEL.WindowWrapper(owner.Handle))
            Assert.True(report.Visible)
            Assert.Same(owner, report.Owner)
            ' The first control, the viewer, must be exactly as large as the report's client area.
            Assert.Equal(report.ClientSize, report.Controls(0).Size)
        End Using
    End Sub
End Class
