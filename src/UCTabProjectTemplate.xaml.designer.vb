Option Strict On
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls

Partial Public Class UCTabProjectTemplate
    Inherits RBControl.L3WiWamedTabContent
    Implements System.Windows.Markup.IComponentConnector


    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/QualaLia;component/uctabpages/uctabprojecttemplate.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    Friend WithEvents TabGlobalGrid As System.Windows.Controls.Grid

    Friend WithEvents expOverview As System.Windows.Controls.Expander

    Friend WithEvents GridLeftNavOverviewCon As System.Windows.Controls.Grid

    Friend WithEvents expFilter As System.Windows.Controls.Expander

    Friend WithEvents SPFilterElements As System.Windows.Controls.StackPanel

    Friend WithEvents txtSearchtext As System.Windows.Controls.TextBox

    Friend WithEvents btnClearSearch As System.Windows.Controls.Button

    Friend WithEvents txtFilterProjectTemplateID As System.Windows.Controls.TextBox

    Friend WithEvents txtFilterCustomerID As System.Windows.Controls.TextBox

    Friend WithEvents txtFilterArticleID As System.Windows.Controls.TextBox

    Friend WithEvents btnActualize As System.Windows.Controls.Button

    Friend WithEvents dgLeftContent As RBControl.RBCDataGrid

    Friend WithEvents expPositions As System.Windows.Controls.Expander

    Friend WithEvents tabCtrlDetails As System.Windows.Controls.TabControl

    Friend WithEvents tbItemDetails As System.Windows.Controls.TabItem

    Friend WithEvents GridOverviewEditMode As System.Windows.Controls.Grid

    Friend WithEvents txtHeader As System.Windows.Controls.TextBox

    Friend WithEvents txtCustomerID As System.Windows.Controls.TextBox

    Friend WithEvents btnSearchCustomer As System.Windows.Controls.Button

    Friend WithEvents spLinks As System.Windows.Controls.StackPanel

    Friend WithEvents txtArticleID As System.Windows.Controls.TextBox

    Friend WithEvents btnSearchArticle As System.Windows.Controls.Button

    Friend WithEvents BtnOverviewEdit As System.Windows.Controls.Button

    Friend WithEvents BtnOverviewSave As System.Windows.Controls.Button

    Friend WithEvents BtnOverviewCancel As System.Windows.Controls.Button

    Friend WithEvents tbItemPositions As System.Windows.Controls.TabItem

    Friend WithEvents dgPositionEdit As RBControl.RBCDataGrid

    Friend WithEvents GridDetailEditMode As System.Windows.Controls.Grid

    Friend WithEvents txtPosDescription As System.Windows.Controls.TextBox

    Friend WithEvents cboxSelectWorkspace As System.Windows.Controls.ComboBox

    Friend WithEvents BtnDetailNew As System.Windows.Controls.Button

    Friend WithEvents BtnDetailEdit As System.Windows.Controls.Button

    Friend WithEvents BtnDetailSave As System.Windows.Controls.Button

    Friend WithEvents BtnDetailCancel As System.Windows.Controls.Button

    Private _contentLoaded As Boolean
End Class
