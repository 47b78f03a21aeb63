''' <summary>
''' Connects the add-on to the client and its company, and loads the add-on's XML files into the
''' client.
''' </summary>
Public Class clsUtilities
    Public Sub StartUp()
        ' The client starts the add-on with its connection string as the first argument.
        Dim SboGuiApi As New SAPbouiCOM.SboGuiApi
        SboGuiApi.Connect(Environment.GetCommandLineArgs()(1))
        oApplication = SboGuiApi.GetApplication()
        oCompany = oApplication.Company.GetDICompany()

        Dim oUserTablesMD As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        If Not oUserTablesMD.GetByKey("IK_TASK") Then
            oUserTablesMD.TableName = "IK_TASK"
            oUserTablesMD.TableDescription = "Tasks"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_MasterData
            oUserTablesMD.Add()
        End If
        AddField("@IK_TASK", "IKSID", "Stage", SAPbobsCOM.BoFieldTypes.db_Alpha, 10)
        Dim oUserObjectsMD As SAPbobsCOM.UserObjectsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
        If Not oUserObjectsMD.GetByKey("IK_TASK") Then
            oUserObjectsMD.Code = "IK_TASK"
            oUserObjectsMD.Name = "Tasks"
            oUserObjectsMD.ObjectType = SAPbobsCOM.BoUDOObjType.boud_MasterData
            oUserObjectsMD.TableName = "IK_TASK"
            oUserObjectsMD.Add()
        End If
        AddField("OPMG", "IKCURR", "Project Currency", SAPbobsCOM.BoFieldTypes.db_Alpha, 3)
        AddField("OPMG", "IKERATE", "Exchange Rate", SAPbobsCOM.BoFieldTypes.db_Float, 0, SAPbobsCOM.BoFldSubTypes.st_Rate)
        AddField("OPMG", "IKGLAC", "G/L Account", SAPbobsCOM.BoFieldTypes.db_Alpha, 15)
        AddField("PMG1", "IKTASK", "Task", SAPbobsCOM.BoFieldTypes.db_Alpha, 100)
        AddField("PMG1", "IKPC", "Planned Cost", SAPbobsCOM.BoFieldTypes.db_Float, 0, SAPbobsCOM.BoFldSubTypes.st_Sum)
        AddField("PMG1", "IKINV", "A/P Invoices", SAPbobsCOM.BoFieldTypes.db_Float, 0, SAPbobsCOM.BoFldSubTypes.st_Sum)
        AddField("PMG1", "IKOPEN", "Purchase Orders", SAPbobsCOM.BoFieldTypes.db_Float, 0, SAPbobsCOM.BoFldSubTypes.st_Sum)
        AddField("PMG1", "IKINVAT", "A/P Invoices with Tax", SAPbobsCOM.BoFieldTypes.db_Float, 0, SAPbobsCOM.BoFldSubTypes.st_Sum)
        AddField("PMG1", "IKONVAT", "Purchase Orders with Tax", SAPbobsCOM.BoFieldTypes.db_Float, 0, SAPbobsCOM.BoFldSubTypes.st_Sum)

        SAPXML("Menu.xml", "")
    End Sub

    ''' <summary>
    ''' Adds the user field U_FieldName to a table. A field that exists already makes Add fail and
    ''' is left as it is.
    ''' </summary>
    Private Sub AddField(ByVal TableName As String, ByVal FieldName As String, ByVal Description As String, ByVal FieldType As SAPbobsCOM.BoFieldTypes, ByVal Size As Integer, Optional ByVal SubType As SAPbobsCOM.BoFldSubTypes = SAPbobsCOM.BoFldSubTypes.st_None)
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        oUserFieldsMD.TableName = TableName
        oUserFieldsMD.Name = FieldName
        oUserFieldsMD.Description = Description
        oUserFieldsMD.Type = FieldType
        oUserFieldsMD.SubType = SubType
        If Size > 0 Then oUserFieldsMD.EditSize = Size
        oUserFieldsMD.Add()
    End Sub

    ''' <summary>
    ''' Loads an XML file that ships beside the add-on into the client. A form in it opens under
    ''' formUID when one is given.
    ''' </summary>
    Public Sub SAPXML(ByVal fileName As String, ByVal formUID As String)
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.Load(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName))
        If formUID <> "" Then xmlDoc.SelectSingleNode("//form/@uid").Value = formUID
        oApplication.LoadBatchActions(xmlDoc.InnerXml)
    End Sub
End Class
