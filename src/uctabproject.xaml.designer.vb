Partial Public Class UCTabProject
    Inherits Global.RBControl.L3DranoLorTabContent

    Friend WithEvents TabGlobalGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents ExpOverview As Global.System.Windows.Controls.Expander

    Friend WithEvents GridLeftNavOverviewCon As Global.System.Windows.Controls.Grid

    Friend WithEvents expFilter As Global.System.Windows.Controls.Expander

    Friend WithEvents SPFilterElements As Global.System.Windows.Controls.StackPanel

    Friend WithEvents txtSearchtext As Global.System.Windows.Controls.TextBox

    Friend WithEvents btnClearSearch As Global.System.Windows.Controls.Button

    Friend WithEvents DatePickFrom As Global.System.Windows.Controls.DatePicker

    Friend WithEvents DatePickTo As Global.System.Windows.Controls.DatePicker

    Friend WithEvents chkFilterProjectClosed As Global.System.Windows.Controls.RadioButton

    Friend WithEvents txtFilterProjectID As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtFilterMandatePositionID As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtFilterCustomerID As Global.System.Windows.Controls.TextBox

    Friend WithEvents btnActualize As Global.System.Windows.Controls.Button

    Friend WithEvents dgLeftContent As Global.RBControl.RBCDataGrid

    Friend WithEvents dgColThumbnail As Global.System.Windows.Controls.DataGridTemplateColumn

    Friend WithEvents expPositions As Global.System.Windows.Controls.Expander

    Friend WithEvents tabCtrlDetails As Global.System.Windows.Controls.TabControl

    Friend WithEvents tbItemOverview As Global.System.Windows.Controls.TabItem

    Friend WithEvents tbDetails As Global.System.Windows.Controls.TextBox

    Friend WithEvents spLinks As Global.System.Windows.Controls.StackPanel

    Friend WithEvents tbItemDetails As Global.System.Windows.Controls.TabItem

    Friend WithEvents GridOverviewEditMode As Global.System.Windows.Controls.Grid

    Friend WithEvents txtHeaderText As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtProjectDetails As Global.System.Windows.Controls.TextBox

    Friend WithEvents tglInternalDescription As Global.System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents popupInternalDescription As Global.System.Windows.Controls.Primitives.Popup

    Friend WithEvents txtInternalDescription As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtCustomerID As Global.System.Windows.Controls.TextBox

    Friend WithEvents btnSearchCustomerID As Global.System.Windows.Controls.Button

    Friend WithEvents txtMandatePositionID As Global.System.Windows.Controls.TextBox

    Friend WithEvents btnSearchMandatePosID As Global.System.Windows.Controls.Button

    Friend WithEvents txtMandatePosName As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtProjectTemplateID As Global.System.Windows.Controls.TextBox

    Friend WithEvents btnSearchProjectTemplateID As Global.System.Windows.Controls.Button

    Friend WithEvents BtnProjectImport As Global.System.Windows.Controls.Button

    Friend WithEvents BtnMandatePosExport As Global.System.Windows.Controls.Button

    Friend WithEvents BtnOverviewEdit As Global.System.Windows.Controls.Button

    Friend WithEvents BtnOverviewSave As Global.System.Windows.Controls.Button

    Friend WithEvents BtnOverviewCancel As Global.System.Windows.Controls.Button

    Friend WithEvents tbItemPositions As Global.System.Windows.Controls.TabItem

    Friend WithEvents dgPositionEdit As Global.RBControl.RBCDataGrid

    Friend WithEvents GridDetailEditMode As Global.System.Windows.Controls.Grid

    Friend WithEvents txtPosDesc As Global.System.Windows.Controls.TextBox

    Friend WithEvents cboxSelectWorkspace As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnDetailNew As Global.System.Windows.Controls.Button

    Friend WithEvents BtnDetailEdit As Global.System.Windows.Controls.Button

    Friend WithEvents BtnDetailSave As Global.System.Windows.Controls.Button

    Friend WithEvents BtnDetailCancel As Global.System.Windows.Controls.Button

    Friend WithEvents tbItemProjectBookings As Global.System.Windows.Controls.TabItem

    Friend WithEvents dgProjectBookings As Global.RBControl.RBCDataGrid

    Friend WithEvents tbAdditionalDocuments As Global.System.Windows.Controls.TabItem

    Friend WithEvents GridNoEditMode As Global.System.Windows.Controls.Grid

    Friend WithEvents ucELODownloadControl As Global.RBControl.UCELODownloader

    Friend WithEvents tbImagesNonEditmode As Global.System.Windows.Controls.TabItem

    Friend WithEvents listArticleImages As Global.System.Windows.Controls.ListView

    Private _contentLoaded As Boolean

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/QualaLia;component/uctabpages/uctabproject.xaml", Global.System.UriKind.Relative)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
