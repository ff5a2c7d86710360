' Stand-in for the RBControl framework, written from the program's calls: mail, search popups
' and the update check. Plain stand-ins: a mail is written as an .eml file and opened with the
' system's mail program; a search is a list of the matching rows of the database.
Imports System.Data
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl.DBs

Namespace HelperClasses
    Public Class MailAndFaxHelper
        Public Shared Sub CreateMail(p1 As Object, p2 As Object, p3 As Object, subject As String, recipient As String, body As String, isHtml As Boolean, p8 As Boolean, p9 As Boolean)
            Dim file As String = Path.Combine(Path.GetTempPath(), "QualaLia_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".eml")
            IO.File.WriteAllText(file, "To: " & recipient & vbCrLf & "Subject: " & subject & vbCrLf & "X-Unsent: 1" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
                                 "Content-Type: " & If(isHtml, "text/html", "text/plain") & "; charset=utf-8" & vbCrLf & vbCrLf & body, New Text.UTF8Encoding(False))
            Process.Start(file)
        End Sub
    End Class

    Public Class DataSearchhelper
        ''' <summary>The mandate positions still to deliver that no project has taken, with their mandate's customer.</summary>
        Friend Const importablePositionsSql As String = "SELECT mp.*, m.customerID FROM MandatePosition mp JOIN Mandate m ON m.MandateID = mp.mandateID WHERE mp.deliveryComplete = 0 AND mp.cancellation = 0 AND NOT EXISTS (SELECT 1 FROM Project p WHERE p.mandatePositionID = mp.MandatePositionID)"

        ''' <summary>Lists the rows the option asks for; the chosen row's ID goes into the TextBox before the button.</summary>
        Public Shared Sub OpenToolbarSearch(sender As Object, baseObject As BaseClassData, rootNameSpace As String, filterOption As UCSearch.FilterOption)
            Dim sql As String
            Dim parameter As Object = Nothing
            Select Case filterOption
                Case UCSearch.FilterOption.customerWithOpenMandates
                    sql = "SELECT c.* FROM Customer c WHERE EXISTS (SELECT 1 FROM Mandate m JOIN MandatePosition mp ON mp.mandateID = m.MandateID WHERE m.customerID = c.CustomerID AND mp.deliveryComplete = 0 AND mp.cancellation = 0)"
                Case UCSearch.FilterOption.importableMandatePositions
                    sql = importablePositionsSql
                    Dim command As String = CStr(CType(sender, Button).CommandParameter)
                    If Not String.IsNullOrEmpty(command) AndAlso command.StartsWith("customerID;") Then
                        sql &= " AND m.customerID = $p0"
                        parameter = CInt(command.Substring("customerID;".Length))
                    End If
                Case Else
                    Dim project = TryCast(baseObject, CustomerProgramming.QualaLia.Project)
                    sql = "SELECT * FROM ProjectTemplate"
                    If project IsNot Nothing Then
                        sql &= " WHERE articleID = (SELECT articleID FROM Project WHERE ProjectID = $p0) OR customerID = (SELECT customerID FROM Project WHERE ProjectID = $p0)"
                        parameter = project.ID
                    End If
            End Select
            Dim search As New UCSearchBusinessDocument(sql, parameter)
            Dim owner = Window.GetWindow(CType(sender, DependencyObject))
            Dim win As New Window With {.Title = "Suche", .Width = 800, .Height = 500, .Content = search, .Owner = owner, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            If win.ShowDialog() = True Then
                Dim target = TryCast(precedingTextBox(CType(sender, FrameworkElement)), TextBox)
                If target IsNot Nothing Then
                    target.Text = CStr(search.resultID)
                    target.GetBindingExpression(TextBox.TextProperty)?.UpdateSource()
                End If
            End If
        End Sub

        Private Shared Function precedingTextBox(button As FrameworkElement) As TextBox
            Dim panel = TryCast(button.Parent, Panel)
            If panel Is Nothing Then Return Nothing
            Return panel.Children.Cast(Of UIElement).TakeWhile(Function(c) Not ReferenceEquals(c, button)).OfType(Of TextBox).LastOrDefault()
        End Function
    End Class
End Namespace

Public Class UCSearch
    Public Enum FilterOption
        customerWithOpenMandates
        importableMandatePositions
        listMatchingProjectTemplates
    End Enum
End Class

''' <summary>
''' A list of the rows of a table that match a column's value; OK chooses the selected one. In import
''' mode it lists the importable positions of the matching mandates, and the chosen one becomes a new project.
''' </summary>
Public Class UCSearchBusinessDocument
    Inherits UserControl

    Private ReadOnly grid As New DataGrid With {.IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly table As String
    Private ReadOnly importMode As Boolean

    Public ReadOnly Property WindowIcon As New Image
    Public ReadOnly Property resultObject As BaseClassData

    Public Sub New(documentType As String, currentObject As BaseClassData, owner As Window, importPositions As Boolean, filterColumn As String, filterValue As String, p7 As String, rootNameSpace As String, p9 As String)
        Me.New(searchSql(documentType, filterColumn, importPositions),
               If(filterValue.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse filterValue.Equals("false", StringComparison.OrdinalIgnoreCase), CObj(Boolean.Parse(filterValue)), filterValue))
        table = documentType
        importMode = importPositions
    End Sub

    Private Shared Function searchSql(documentType As String, filterColumn As String, importPositions As Boolean) As String
        Dim rows As String = "SELECT * FROM [" & documentType & "]" & If(DataBaseManager.columnsOf(documentType).Contains(filterColumn), " WHERE [" & filterColumn & "] = $p0", "")
        Return If(importPositions, HelperClasses.DataSearchhelper.importablePositionsSql & " AND m.MandateID IN (SELECT MandateID FROM (" & rows & "))", rows)
    End Function

    Friend Sub New(sql As String, parameter As Object)
        Dim rows As New DataTable
        Using connection = DataBaseManager.openConnection(), cmd = connection.CreateCommand()
            cmd.CommandText = sql
            If parameter IsNot Nothing Then cmd.Parameters.AddWithValue("$p0", DataBaseManager.toDb(parameter))
            Using reader = cmd.ExecuteReader()
                rows.Load(reader)
            End Using
        End Using
        grid.ItemsSource = rows.DefaultView
        Dim ok As New Button With {.Content = "Übernehmen", .Padding = New Thickness(10, 3, 10, 3), .Margin = New Thickness(5), .HorizontalAlignment = HorizontalAlignment.Right}
        AddHandler ok.Click, Sub() choose()
        AddHandler grid.MouseDoubleClick, Sub() choose()
        Dim panel As New DockPanel
        DockPanel.SetDock(ok, Dock.Bottom)
        panel.Children.Add(ok)
        panel.Children.Add(grid)
        Content = panel
    End Sub

    ''' <summary>The key (first column) of the chosen row.</summary>
    Friend Property resultID As Integer

    Private Sub choose()
        Dim row = TryCast(grid.SelectedItem, DataRowView)
        If row Is Nothing Then Return
        resultID = Convert.ToInt32(row(0))
        If importMode Then
            _resultObject = New CustomerProgramming.QualaLia.Project(True) With {.headerText = CStr(row("description")), .customerID = CInt(row("customerID")),
                .mandatePositionID = resultID, .targetAmount = CDec(row("amount"))}
        ElseIf table IsNot Nothing Then
            _resultObject = ObjectCreationManager.getObjectByID(resultID, ObjectCreationManager.typeOfTable(table), "")
        End If
        Window.GetWindow(Me).DialogResult = True
    End Sub
End Class

''' <summary>
''' Plain stand-in for the update server: the newest version is read from the file or address that
''' UpdateURL names; a newer one than the running program opens the update page.
''' </summary>
Public Class AutoUpdater
    Public Shared Property ManualUpdateCheck As Boolean
    Public Shared Property GlobalWindow As IfrmMain
    Public Shared Property RootNameSpace As String
    ''' <summary>The newest version the last check found.</summary>
    Public Shared Property NewestVersion As Version

    Public Shared ReadOnly Property RunningVersion As Version
        Get
            Return Reflection.Assembly.GetEntryAssembly().GetName().Version
        End Get
    End Property

    Public Shared Sub Start(updateUrl As String, p2 As String)
        Try
            Dim text As String
            If updateUrl.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                Using client As New Net.WebClient
                    text = client.DownloadString(updateUrl)
                End Using
            Else
                text = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, updateUrl))
            End If
            NewestVersion = Version.Parse(text.Trim())
            If NewestVersion > RunningVersion Then
                GlobalWindow.CreateTabContent(ACLs.ACLResource.TagResource.updateOverview.ToString)
            ElseIf ManualUpdateCheck Then
                LogManager.logInfoMessageBox("Das Programm ist auf dem neuesten Stand (Version " & RunningVersion.ToString & ").", "Update")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Die Updateinformation aus " & updateUrl & " konnte nicht gelesen werden.", ManualUpdateCheck)
        End Try
    End Sub
End Class
