Namespace telroZo.Common

    ''' <summary>
    ''' The kinds of events that the forms, panels, lists and report windows raise towards the
    ''' program's callback.
    ''' </summary>
    Public Enum EventTypes
        None
        NoEvent
        ActivityLog
        AddArchiveFile
        ApprovedForm
        AttachFile
        BeforeRowDelete
        ButtonClick
        ButtonClicked
        CalcelledForm
        CallPopup
        CallUserControl
        CaseClose
        ChangeStatus
        Click
        Close
        CloseReport
        CloseReports
        CompleteDocument
        ContentChange
        ContextClick
        ContextMenu
        ContextPopup
        CreateReportView
        CreatingDocument
        CustomButton
        DataChanged
        DataLoaded
        DataProcess
        DocClose
        DocOpen
        DocSave
        DoubleClick
        DoubleClicked
        EESZTButtonClick
        EditValue
        FieldChanged
        FocusChanged
        FormCustomControl
        GoToForm
        GridDoubleClick
        InitializePanel
        ItemDblClick
        ItemDblClickM
        ItemDelete
        ItemRightClick
        ItemSelected
        LVColumnClick
        LVItemSelect
        LicChange
        ListClose
        ListLoad
        ListViewEnter
        ListViewOpened
        MainMenuCreate
        MainMenuDestroy
        MenuRequest
        MenuSelected
        NaploItemClick
        NewForm
        NewKeyPress
        NewRtfDocument
        OpenClickedItem
        OpenInForms
        OpenRecord
        PanelToolClicked
        PrintButtonClick
        PrintForm
        PrintQuery
        PrintRequest
        RefreshData
        RefreshNaplo
        RefreshRecord
        RefreshRequest
        ReleaseRowHighLight
        RequestData
        RowDeleteConfirmed
        RowJustAdded
        SaveData
        SaveRTFDocument
        SavedForm
        SelectedItemChange
        SelectedListItem
        SelectionEnd
        SetFieldAttributes
        ShowInfo
        ShowRTFTable
        ShowTableStat
        SideBarButtonClick
        SignCopied
        Statisztika
        StructuredDataEvent
        SubItemClick
        SubItemLeftClick
        SubItemRightClick
        SwitchTab
        Text
        TextInputGet
        ToolbarItemRightClick
        TreeItemClick
        TreeItemDoubleClick
        ValidateForm
        eEvent
        onButtonAndMenuClick
        onButtonClick
        onCellClick
        onCellDoubleClick
        onDeleteTableRow
        onDoubleClick
        onEESZTSend
        onFormLoad
        onFormSaved
        onNaploButtonClick
        onNaploCellClick
        onNewRecord
        onPanelButtonClick
        onPanelLoad
        onRedraw
        onReportElementClick
        onSavePanel
        onToolBarButtonClick
        RTFDocument
    End Enum

    ''' <summary>
    ''' An event of a form, panel or list: its kind, the record (Id), what it carries (Content),
    ''' its text (Details), the name of the element it refers to (Refer), and Cancel, which a
    ''' handler sets to stop what the event announces.
    ''' </summary>
    Public Class nedEventArgs
        Inherits EventArgs

        Public Property EventType As EventTypes
        Public Property Id As Long
        Public Property Content As Object
        Public Property Details As Object
        Public Property Refer As String = ""
        Public Property Cancel As Boolean

        Public Sub New(eventType As EventTypes, Optional id As Long = 0, Optional content As Object = Nothing, Optional details As Object = "")
            Me.EventType = eventType
            Me.Id = id
            Me.Content = content
            Me.Details = details
        End Sub
    End Class

    ''' <summary>
    ''' A message of a panel's control: the message, the control it concerns (Target), the name of
    ''' the field or list it comes from (Source), and a key.
    ''' </summary>
    Public Class oEventArgs
        Inherits EventArgs

        Public Property Message As String
        Public Property Target As Object
        Public Property Source As String
        Public Property Key As String = ""

        Public Sub New(message As String, target As Object, source As String, Optional key As String = "")
            Me.Message = message
            Me.Target = target
            Me.Source = source
            Me.Key = key
        End Sub
    End Class

End Namespace
