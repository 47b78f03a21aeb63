' Runs an SAP Business One UI add-on: Main calls objUtilities.StartUp, then keeps a Windows Forms
' message loop running so that COM events from oApplication can reach the Handles methods below.
' Those handlers route item, data and menu events by form type or menu ID to handler objects that
' are shared for the whole session. Most of them show errors on the status bar instead of letting
' them propagate. WindowWrapper lets a native window handle be passed wherever WinForms expects an
' IWin32Window.
Imports System.Data.SqlClient
Public Class WindowWrapper
    Implements System.Windows.Forms.IWin32Window
    ''' <summary>
    ''' The handle is stored exactly as given, and IntPtr.Zero is accepted.
    ''' </summary>
    Public Sub New(ByVal handle As IntPtr)
        _hwnd = handle
    End Sub
    Public ReadOnly Property Handle() As IntPtr Implements _
                System.Windows.Forms.IWin32Window.Handle
        Get
            Return _hwnd
        End Get
    End Property
    Private _hwnd As IntPtr
End Class
Module SOLRAVEL
    ''' <summary>
    ''' WithEvents is what binds the Handles clauses below, and those handlers fire only after
    ''' oApplication has been assigned.
    ''' </summary>
    Public WithEvents oApplication As SAPbouiCOM.Application
    Public oCompany As SAPbobsCOM.Company
    Public _str_IsNull, _str_LogInUser As String
    ''' <summary>
    ''' These four instances are created once, when the module initializes, and are reused for every
    ''' event, so any state they keep lasts across forms.
    ''' </summary>
    Dim objUtilities As New clsUtilities
    Dim objClsStage As New ClsStage
    Dim objClstask As New ClsTask
    Dim objPO As New ClsPurchaseOrder
    Sub Main()
        objUtilities.StartUp()
        ' Run without a form pumps messages until Application.Exit is called; without it Main
        ' would return and no events would be received.
        System.Windows.Forms.Application.Run()
    End Sub

    Private Sub oApplication_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles oApplication.AppEvent
        Select Case EventType
            ' On a company change, server end or shutdown, menus are removed, the DI connection is
            ' closed, then End stops the process at once.
            Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged, SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition, SAPbouiCOM.BoAppEventTypes.aet_ShutDown
                objUtilities.SAPXML("RemoveMenu.xml", "")
                oCompany.Disconnect()
                System.Windows.Forms.Application.Exit()
                End
            Case SAPbouiCOM.BoAppEventTypes.aet_LanguageChanged

        End Select
    End Sub
    Private Sub oApplication_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles oApplication.FormDataEvent
        Try
            ' Only FormTypeEx is checked, so data events from other forms pass through with
            ' BubbleEvent unchanged.
            Select Case BusinessObjectInfo.FormTypeEx
                Case "234000045"
                    objClsStage.FormDataEvent(BusinessObjectInfo, BubbleEvent)
            End Select
            Exit Sub
        Catch ex As Exception
            oApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Private Sub oApplication_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles oApplication.ItemEvent
        Try
            ' BubbleEvent is passed ByRef, so each handler can cancel the default processing.
            Select Case pVal.FormTypeEx
                Case "234000045"
                    objClsStage.ItemEvent(FormUID, pVal, BubbleEvent)
                Case "IK_TASK"
                    objClstask.ItemEvent(FormUID, pVal, BubbleEvent)
                Case "142"
                    objPO.ItemEvent(FormUID, pVal, BubbleEvent)
            End Select
            Exit Sub
        Catch ex As Exception
            oApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    Private Sub oApplication_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles oApplication.MenuEvent
        Try
            Select Case pVal.MenuUID
                Case "IK_TASK"
                    ' The form is opened only in the after-action phase. Exceptions here are
                    ' discarded and no status message is shown.
                    If pVal.BeforeAction = False Then objUtilities.SAPXML("IK_TASK.xml", "IK_TASK")
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub oApplication_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles oApplication.RightClickEvent
        Try
            Dim FormId As SAPbouiCOM.Form
            Dim FormType As String
            ' With no active form, the next line throws, and the Close entry is left in place.
            FormId = oApplication.Forms.ActiveForm
            FormType = FormId.TypeEx
            ' The Close entry is removed on every right click, whatever the form type.
            If oApplication.Menus.Exists("Close") Then
                oApplication.Menus.RemoveEx("Close")
            End If
        Catch ex As Exception
            oApplication.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
