' Stand-in for the SAP Business One client's UI API (SAPbouiCOM): a plain in-memory client with no
' windows, over a company database. It holds the open forms, the menus and the status bar, loads
' forms and menus from the client's batch XML, and raises the client's events to the add-on that
' connected to it. The host's part (a user's clicks and typing) drives it through OpenForm, the
' Raise... members and the real API's names.
Imports System.Collections.ObjectModel
Imports System.Xml

Public Enum BoAppEventTypes
    aet_ShutDown = 1
    aet_CompanyChanged = 2
    aet_LanguageChanged = 3
    aet_ServerTerminition = 4
    aet_FontChanged = 5
End Enum
Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_VALIDATE = 10
    et_FORM_LOAD = 16
    et_CHOOSE_FROM_LIST = 27
    et_FORM_DATA_LOAD = 2302
End Enum
Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_COMBO_BOX = 113
    it_MATRIX = 127
End Enum
Public Enum BoCellClickType
    ct_Regular = 1
End Enum
Public Enum BoMessageTime
    bmt_Medium = 1
End Enum
Public Enum BoStatusBarMessageType
    smt_Warning = 1
    smt_Error = 2
End Enum
Public Enum BoCreatableObjectType
    cot_ChooseFromListCreationParams = 3
End Enum
Public Enum BoConditionOperation
    co_EQUAL = 1
End Enum
Public Enum BoConditionRelationship
    cr_OR = 2
End Enum

Public Class SboGuiApi
    Private Client As Application

    Public Sub Connect(ConnectionString As String)
        If Application.Running Is Nothing OrElse Application.Running.ConnectionString <> ConnectionString Then
            Throw New Exception("Connection - Could not find a client that matches the connection string")
        End If
        Client = Application.Running
    End Sub

    Public Function GetApplication() As Application
        Return Client
    End Function
End Class

Public Class Company
    Friend DICompany As SAPbobsCOM.Company
    Public Function GetDICompany() As Object
        Return DICompany
    End Function
End Class

Public Class Application
    Friend Shared Running As Application
    Friend ReadOnly ConnectionString As String
    Public ReadOnly Company As New Company
    Public ReadOnly Forms As New Forms
    Public ReadOnly Menus As New Menus
    Public ReadOnly StatusBar As New StatusBar
    Public Event AppEvent(EventType As BoAppEventTypes)
    Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)

    ' The running client of this process, over the company database file CompanyDB; an add-on
    ' connects to it with ConnectionString.
    Public Sub New(ConnectionString As String, CompanyDB As String)
        Me.ConnectionString = ConnectionString
        Company.DICompany = New SAPbobsCOM.Company With {.CompanyDB = CompanyDB}
        Company.DICompany.Connect()
        Running = Me
    End Sub

    Public Function CreateObject(ObjectType As BoCreatableObjectType) As Object
        Return New ChooseFromListCreationParams
    End Function

    Public Sub SetStatusBarMessage(Text As String, Seconds As BoMessageTime, IsError As Boolean)
        StatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Warning))
    End Sub

    ' Adds or removes the menus, and opens the forms, that the batch XML holds. An opened form
    ' becomes the active one and gets its et_FORM_LOAD event.
    Public Sub LoadBatchActions(XmlStr As String)
        Dim doc As New XmlDocument
        doc.LoadXml(XmlStr)
        For Each action As XmlElement In doc.SelectNodes("/Application/Menus/action")
            For Each menu As XmlElement In action.SelectNodes("Menu")
                If action.GetAttribute("type") = "add" Then
                    Menus.Add(menu.GetAttribute("UniqueID"), menu.GetAttribute("String"), Val(menu.GetAttribute("Type")), Val(menu.GetAttribute("Position")))
                Else
                    Menus.RemoveEx(menu.GetAttribute("UniqueID"))
                End If
            Next
        Next
        For Each x As XmlElement In doc.SelectNodes("/Application/forms/action[@type='add']/form")
            Dim form As New Form(x, Forms)
            Forms.Add(form)
            Forms.ActiveForm = form
            RaiseEvent ItemEvent(form.UniqueID, New ItemEvent With {.FormUID = form.UniqueID, .FormTypeEx = form.TypeEx, .EventType = BoEventTypes.et_FORM_LOAD, .ActionSuccess = True}, True)
        Next
    End Sub

    ' Opens one of the client's own forms, whose batch XML is FormType.xml beside this file.
    Public Function OpenForm(FormType As String) As Form
        Using reader As New IO.StreamReader(GetType(Application).Assembly.GetManifestResourceStream(FormType & ".xml"))
            LoadBatchActions(reader.ReadToEnd())
        End Using
        Return Forms.ActiveForm
    End Function

    Private Delegate Sub Raiser(ByRef BubbleEvent As Boolean)

    ' Raises an event before the client's own action and, unless the add-on stops it, after.
    ' Gives back whether the add-on let it through.
    Private Function BeforeAndAfter(Info As EventInfo, Raise As Raiser) As Boolean
        Dim bubble As Boolean = True
        Info.BeforeAction = True
        Raise(bubble)
        If Not bubble Then Return False
        Info.BeforeAction = False
        Info.ActionSuccess = True
        Raise(bubble)
        Return True
    End Function

    ' A user's action on an item, or on a matrix cell (ColUID, Row). For a choose-from-list
    ' event, SelectedObjects holds what the user picks from the list that the item or column
    ' names.
    Public Function RaiseItemEvent(FormUID As String, EventType As BoEventTypes, ItemUID As String, Optional ColUID As String = "", Optional Row As Integer = 0, Optional SelectedObjects As DataTable = Nothing) As Boolean
        Dim form As Form = Forms.Item(FormUID)
        Dim pVal As New ItemEvent With {.FormUID = FormUID, .FormTypeEx = form.TypeEx, .EventType = EventType, .ItemUID = ItemUID, .ColUID = ColUID, .Row = Row, .SelectedObjects = SelectedObjects}
        If EventType = BoEventTypes.et_CHOOSE_FROM_LIST Then
            Dim target As Object = form.Items.Item(ItemUID).Specific
            If ColUID <> "" Then target = target.Columns.Item(ColUID)
            pVal.ChooseFromListUID = target.ChooseFromListUID
        End If
        Return BeforeAndAfter(pVal, Sub(ByRef bubble As Boolean) RaiseEvent ItemEvent(FormUID, pVal, bubble))
    End Function

    Public Function RaiseFormDataEvent(FormUID As String, EventType As BoEventTypes) As Boolean
        Dim info As New BusinessObjectInfo With {.FormUID = FormUID, .FormTypeEx = Forms.Item(FormUID).TypeEx, .EventType = EventType}
        Return BeforeAndAfter(info, Sub(ByRef bubble As Boolean) RaiseEvent FormDataEvent(info, bubble))
    End Function

    Public Function ActivateMenuItem(MenuUID As String) As Boolean
        Dim pVal As New MenuEvent With {.MenuUID = MenuUID}
        Return BeforeAndAfter(pVal, Sub(ByRef bubble As Boolean) RaiseEvent MenuEvent(pVal, bubble))
    End Function

    ' A right click on the active form, before its context menu opens.
    Public Sub RaiseRightClickEvent()
        RaiseEvent RightClickEvent(New ContextMenuInfo With {.BeforeAction = True}, True)
    End Sub

    Public Sub RaiseAppEvent(EventType As BoAppEventTypes)
        RaiseEvent AppEvent(EventType)
    End Sub
End Class

' What the client tells an add-on of an event: the form, and whether it comes before or after
' the client's own action.
Public Class EventInfo
    Public FormUID, FormTypeEx As String
    Public EventType As BoEventTypes
    Public BeforeAction, ActionSuccess As Boolean
End Class
Public Interface IChooseFromListEvent
    Property ChooseFromListUID As String
    Property SelectedObjects As DataTable
End Interface
Public Class ItemEvent
    Inherits EventInfo
    Implements IChooseFromListEvent
    Public ItemUID, ColUID As String
    Public Row As Integer
    Public InnerEvent As Boolean
    Public Property ChooseFromListUID As String Implements IChooseFromListEvent.ChooseFromListUID
    Public Property SelectedObjects As DataTable Implements IChooseFromListEvent.SelectedObjects
End Class
Public Class BusinessObjectInfo
    Inherits EventInfo
End Class
Public Class MenuEvent
    Inherits EventInfo
    Public MenuUID As String
End Class
Public Class ContextMenuInfo
    Inherits EventInfo
End Class

Public Class StatusBar
    Public LastText As String = ""
    Public LastType As BoStatusBarMessageType

    ' Prints the message and keeps it as the last one.
    Public Sub SetText(Text As String, Seconds As BoMessageTime, Type As BoStatusBarMessageType)
        LastText = Text
        LastType = Type
        Console.WriteLine("  [status bar, {0}] {1}", Type, Text)
    End Sub
End Class

Public Class MenuItem
    Public [String] As String
End Class
Public Class Menus
    Inherits Dictionary(Of String, MenuItem)

    Public Overloads Function Add(UniqueID As String, [String] As String, Type As Integer, Position As Integer) As MenuItem
        Dim menu As New MenuItem With {.String = [String]}
        Add(UniqueID, menu)
        Return menu
    End Function

    Public Function Exists(UniqueID As String) As Boolean
        Return ContainsKey(UniqueID)
    End Function

    Public Sub RemoveEx(UniqueID As String)
        Remove(UniqueID)
    End Sub
End Class

' The client's objects, found by their UniqueID (a data source by its TableName).
Public Class UniqueCollection(Of T)
    Inherits KeyedCollection(Of String, T)
    Protected Overrides Function GetKeyForItem(o As T) As String
        Return If(TypeOf o Is DBDataSource, CObj(o).TableName, CObj(o).UniqueID)
    End Function
End Class

Public Class Forms
    Inherits UniqueCollection(Of Form)
    Public ActiveForm As Form

    ' Count is the form's TypeCount; below 1 it gives the first open form of the type.
    Public Function GetForm(Type As String, Count As Integer) As Form
        Return Me.Where(Function(f) f.TypeEx = Type).ElementAt(Math.Max(Count, 1) - 1)
    End Function
End Class

Public Class Form
    Public ReadOnly UniqueID, TypeEx As String
    Public ReadOnly TypeCount As Integer
    Public ReadOnly Items As New Items With {.Form = Me}
    Public ReadOnly DataSources As New DataSources
    Public ReadOnly ChooseFromLists As New ChooseFromListCollection

    ' Builds the form from its batch XML: its data sources, items, captions, bindings and
    ' matrix columns.
    Friend Sub New(x As XmlElement, Forms As Forms)
        TypeEx = x.GetAttribute("FormType")
        TypeCount = Forms.Where(Function(f) f.TypeEx = x.GetAttribute("FormType")).Count + 1
        UniqueID = x.GetAttribute("uid") & If(TypeCount > 1, CStr(TypeCount), "")
        For Each source As XmlElement In x.SelectNodes("datasources/dbdatasources/action/datasource")
            DataSources.DBDataSources.Add(source.GetAttribute("tablename"))
        Next
        For Each i As XmlElement In x.SelectNodes("items/action/item")
            Dim item As Item = Items.Add(i.GetAttribute("uid"), Val(i.GetAttribute("type")))
            item.Left = Val(i.GetAttribute("left"))
            item.Top = Val(i.GetAttribute("top"))
            item.Width = Val(i.GetAttribute("width"))
            item.Height = Val(i.GetAttribute("height"))
            If i.SelectSingleNode("specific/@caption") IsNot Nothing Then item.Specific.Caption = i.SelectSingleNode("specific/@caption").Value
            Bind(item.Specific, i.SelectSingleNode("specific/databind"))
            For Each c As XmlElement In i.SelectNodes("specific/columns/action/column")
                Bind(item.Specific.Columns.Add(c.GetAttribute("uid"), Val(c.GetAttribute("type"))), c.SelectSingleNode("databind"))
            Next
        Next
    End Sub

    Private Shared Sub Bind(Target As Object, DataBind As XmlElement)
        If DataBind IsNot Nothing Then Target.DataBind.SetBound(True, DataBind.GetAttribute("table"), DataBind.GetAttribute("alias"))
    End Sub
End Class

Public Class Items
    Inherits UniqueCollection(Of Item)
    Friend Form As Form

    ' The item's Specific is the control that its type makes.
    Public Overloads Function Add(ItemUID As String, Type As BoFormItemTypes) As Item
        Dim item As New Item With {.UniqueID = ItemUID}
        Select Case Type
            Case BoFormItemTypes.it_BUTTON : item.Specific = New Button
            Case BoFormItemTypes.it_STATIC : item.Specific = New StaticText
            Case BoFormItemTypes.it_EDIT : item.Specific = New EditText With {.Form = Form}
            Case BoFormItemTypes.it_COMBO_BOX : item.Specific = New ComboBox With {.Form = Form}
            Case BoFormItemTypes.it_MATRIX : item.Specific = New Matrix With {.Form = Form}
        End Select
        Add(item)
        Return item
    End Function
End Class

Public Class Item
    Public UniqueID, LinkTo As String
    Public Top, Left, Width, Height As Integer
    Public Enabled As Boolean = True
    Public Specific As Object

    ' There is no focus here to move.
    Public Sub Click(ClickType As BoCellClickType)
    End Sub
End Class

Public Class Button
    Public Caption As String
End Class
Public Class StaticText
    Public Caption As String
End Class

Public Class DataBind
    Public TableName As String = ""
    Public [Alias] As String = ""
    Public Sub SetBound(Bound As Boolean, TableName As String, [Alias] As String)
        Me.TableName = TableName
        Me.Alias = [Alias]
    End Sub
End Class

' An edit field: bound, it reads and writes its data source at the current record; in a
' matrix, it is one cell of a row.
Public Class EditText
    Friend Form As Form
    Friend Cells As Dictionary(Of String, String), ColUID As String
    Private Own As String = ""
    Public ReadOnly DataBind As New DataBind
    Public ChooseFromListUID, ChooseFromListAlias As String

    Public Property Value As String
        Get
            If Cells IsNot Nothing Then Return Cells(ColUID)
            If DataBind.TableName = "" Then Return Own
            Return Source.GetValue(DataBind.Alias, Source.Offset)
        End Get
        Set(v As String)
            ' As in the client, a disabled field takes no value.
            If Cells Is Nothing AndAlso Form.Items.Any(Function(i) i.Specific Is Me AndAlso Not i.Enabled) Then Throw New InvalidOperationException("The item is disabled")
            If Cells IsNot Nothing Then
                Cells(ColUID) = v
            ElseIf DataBind.TableName = "" Then
                Own = v
            Else
                Source.SetValue(DataBind.Alias, Source.Offset, v)
            End If
        End Set
    End Property

    Private Function Source() As DBDataSource
        Return Form.DataSources.DBDataSources.Item(DataBind.TableName)
    End Function
End Class

Public Class ComboBox
    Inherits EditText
    Public ValidValues As New ValidValues

    ' The chosen value, or Nothing while none is chosen.
    Public ReadOnly Property Selected As ValidValue
        Get
            Return If(Value = "", Nothing, New ValidValue With {.Value = Value})
        End Get
    End Property
End Class

Public Class ValidValue
    Public Value, Description As String
End Class
Public Class ValidValues
    Inherits List(Of ValidValue)
    Public Overloads Function Add(Value As String, Description As String) As ValidValue
        Dim v As New ValidValue With {.Value = Value, .Description = Description}
        Add(v)
        Return v
    End Function
End Class

' A matrix keeps its rows itself; its bound columns are filled from, and copied to, their data
' source.
Public Class Matrix
    Friend Form As Form
    Friend ReadOnly Rows As New List(Of Dictionary(Of String, String))
    Public ReadOnly Columns As New Columns With {.Matrix = Me}

    Public ReadOnly Property RowCount As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    ' No row is hidden here, so every row is a visible one.
    Public ReadOnly Property VisualRowCount As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub AddRow(Optional RowCount As Integer = 1)
        For i As Integer = 1 To RowCount
            Rows.Add(Columns.ToDictionary(Function(c) c.UniqueID, Function(c) ""))
        Next
    End Sub

    Public Sub LoadFromDataSource()
        Rows.Clear()
        AddRow(Bound.Max(Function(c) Source(c).Size))
        For Each c As Column In Bound
            For r As Integer = 0 To Source(c).Size - 1
                Rows(r)(c.UniqueID) = Source(c).GetValue(c.DataBind.Alias, r)
            Next
        Next
    End Sub

    ' Copies the row's bound cells into their data source, whose Offset becomes Row - 1.
    Public Sub GetLineData(Row As Integer)
        For Each c As Column In Bound
            While Source(c).Size < Row
                Source(c).InsertRecord(Source(c).Size)
            End While
            Source(c).SetValue(c.DataBind.Alias, Row - 1, Rows(Row - 1)(c.UniqueID))
            Source(c).Offset = Row - 1
        Next
    End Sub

    Private Function Bound() As IEnumerable(Of Column)
        Return Columns.Where(Function(c) c.DataBind.TableName <> "")
    End Function

    Private Function Source(c As Column) As DBDataSource
        Return Form.DataSources.DBDataSources.Item(c.DataBind.TableName)
    End Function
End Class

Public Class Columns
    Inherits UniqueCollection(Of Column)
    Friend Matrix As Matrix
    Public Overloads Function Add(UniqueID As String, Type As BoFormItemTypes) As Column
        Dim c As New Column With {.UniqueID = UniqueID, .Type = Type, .Matrix = Matrix}
        Add(c)
        Return c
    End Function
End Class

Public Class Column
    Friend Matrix As Matrix
    Public UniqueID As String
    Public Type As BoFormItemTypes
    Public ReadOnly DataBind As New DataBind
    Public ChooseFromListUID, ChooseFromListAlias As String

    Public ReadOnly Property Cells As Cells
        Get
            Return New Cells With {.Column = Me}
        End Get
    End Property
End Class

Public Class Cells
    Friend Column As Column
    Public Function Item(Index As Object) As Cell
        Return New Cell With {.Column = Column, .Row = Index}
    End Function
End Class

Public Class Cell
    Friend Column As Column
    Friend Row As Integer

    ' An edit field, or a combo box in a combo column, over the cell.
    Public ReadOnly Property Specific As Object
        Get
            Dim cells As Dictionary(Of String, String) = Column.Matrix.Rows(Row - 1)
            If Column.Type = BoFormItemTypes.it_COMBO_BOX Then Return New ComboBox With {.Cells = cells, .ColUID = Column.UniqueID}
            Return New EditText With {.Cells = cells, .ColUID = Column.UniqueID}
        End Get
    End Property
End Class

Public Class DataSources
    Public ReadOnly DBDataSources As New DBDataSources
End Class
Public Class DBDataSources
    Inherits UniqueCollection(Of DBDataSource)
    Public Overloads Function Add(TableName As String) As DBDataSource
        Dim source As New DBDataSource With {.TableName = TableName}
        Add(source)
        Return source
    End Function
End Class

' A form's records of a company table. It starts with one empty record, as a form in add mode
' has; values are text, dates 'yyyyMMdd'.
Public Class DBDataSource
    Private ReadOnly Records As New List(Of Dictionary(Of String, String)) From {NewRecord()}
    Public TableName As String
    Public Offset As Integer

    Public ReadOnly Property Size As Integer
        Get
            Return Records.Count
        End Get
    End Property

    Public Function GetValue(Index As Object, RecordNumber As Integer) As String
        Dim v As String = Nothing
        Records(RecordNumber).TryGetValue(Index, v)
        Return If(v, "")
    End Function

    Public Sub SetValue(Index As Object, RecordNumber As Integer, Value As String)
        Records(RecordNumber)(Index) = Value
    End Sub

    Friend Sub InsertRecord(RecordNumber As Integer)
        Records.Insert(RecordNumber, NewRecord())
    End Sub

    ' Loads the table's records that meet the conditions, whose values go in as parameters.
    Public Sub Query(Conditions As Conditions)
        Dim sql As String = "select * from """ & TableName & """"
        For i As Integer = 0 To Conditions.Count - 1
            sql &= If(i = 0, " where ", If(Conditions(i - 1).Relationship = BoConditionRelationship.cr_OR, " or ", " and ")) & """" & Conditions(i).Alias & """ = @p" & i
        Next
        Dim table As System.Data.DataTable = Application.Running.Company.DICompany.Run(sql, Conditions.Select(Function(c) CObj(c.CondVal)).ToArray())
        Records.Clear()
        For Each row As System.Data.DataRow In table.Rows
            Dim record As Dictionary(Of String, String) = NewRecord()
            For Each column As System.Data.DataColumn In table.Columns
                record(column.ColumnName) = Convert.ToString(row(column), Globalization.CultureInfo.InvariantCulture)
            Next
            Records.Add(record)
        Next
        Offset = 0
    End Sub

    Private Shared Function NewRecord() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Function
End Class

' A table of values, such as the rows that a user picks from a list.
Public Class DataTable
    Private ReadOnly Rows As New List(Of Dictionary(Of String, Object))

    Public Function GetValue(Column As Object, rowIndex As Integer) As Object
        Return Rows(rowIndex)(Column)
    End Function

    Public Sub SetValue(Column As Object, rowIndex As Integer, Value As Object)
        While Rows.Count <= rowIndex
            Rows.Add(New Dictionary(Of String, Object))
        End While
        Rows(rowIndex)(Column) = Value
    End Sub
End Class

Public Class ChooseFromListCreationParams
    Public MultiSelection As Boolean
    Public UniqueID, ObjectType As String
End Class

Public Class ChooseFromList
    Private Conditions As Conditions
    Public UniqueID, ObjectType As String

    Public Function GetConditions() As Conditions
        Return If(Conditions, New Conditions)
    End Function

    Public Sub SetConditions(Conditions As Conditions)
        Me.Conditions = Conditions
    End Sub
End Class

Public Class ChooseFromListCollection
    Inherits UniqueCollection(Of ChooseFromList)
    Public Overloads Function Add(CreationParams As ChooseFromListCreationParams) As ChooseFromList
        Dim list As New ChooseFromList With {.UniqueID = CreationParams.UniqueID, .ObjectType = CreationParams.ObjectType}
        Add(list)
        Return list
    End Function
End Class

' A condition joins the next one with its Relationship: OR, or else AND.
Public Class Condition
    Public [Alias], CondVal As String
    Public Operation As BoConditionOperation
    Public Relationship As BoConditionRelationship
End Class
Public Class Conditions
    Inherits List(Of Condition)
    Public Overloads Function Add() As Condition
        Dim c As New Condition
        Add(c)
        Return c
    End Function
End Class
