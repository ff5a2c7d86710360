' Stand-in for the RBControl framework, written from the program's calls: the data classes of
' QualaLia with the program's own rules, computed from the database.
Namespace CustomerProgramming.QualaLia
    Public Class BDEUser
        Inherits ACLs.Users

        Private _openWorkingTimes As List(Of WorkingTime)

        Public ReadOnly Property usersID As Integer?
            Get
                Return ID
            End Get
        End Property

        Public ReadOnly Property fullName As String
            Get
                Return GetValue(Of String)("fullName")
            End Get
        End Property

        Public ReadOnly Property abbreviatedName As String
            Get
                Return GetValue(Of String)("abbreviatedName")
            End Get
        End Property

        Public ReadOnly Property loginToken As String
            Get
                Return GetValue(Of String)("loginToken")
            End Get
        End Property

        Public ReadOnly Property canConfirmScrapAmount As Boolean
            Get
                Return GetValue(Of Boolean)("canConfirmScrapAmount")
            End Get
        End Property

        ''' <summary>The user's open top-level working times, loaded once until refreshWorkingTimes.</summary>
        Private ReadOnly Property openWorkingTimes As List(Of WorkingTime)
            Get
                If _openWorkingTimes Is Nothing Then
                    _openWorkingTimes = loadChildren(Of WorkingTime)("bdeUserID = $p0 AND parentWorkingTimeID IS NULL AND endTime IS NULL ORDER BY startTime", "bdeUser")
                End If
                Return _openWorkingTimes
            End Get
        End Property

        Public Sub refreshWorkingTimes()
            _openWorkingTimes = Nothing
        End Sub

        Private ReadOnly Property todaysWorkingTime As WorkingTime
            Get
                Return openWorkingTimes.FirstOrDefault(Function(w) w.startTime.Date = Date.Today)
            End Get
        End Property

        Public ReadOnly Property isClockedIn As Boolean
            Get
                Return todaysWorkingTime IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property forgottenWorkingTime As WorkingTime
            Get
                Return openWorkingTimes.FirstOrDefault(Function(w) w.startTime.Date < Date.Today)
            End Get
        End Property

        Public ReadOnly Property forgotClockOut As Boolean
            Get
                Return forgottenWorkingTime IsNot Nothing
            End Get
        End Property

        ''' <summary>Today's open pause if there is one, else today's open working time.</summary>
        Public ReadOnly Property currentWorkingTime As WorkingTime
            Get
                Dim today = todaysWorkingTime
                If today Is Nothing Then Return Nothing
                Return If(today.childWorkingTimeList.FirstOrDefault(Function(p) Not p.hasEndTime AndAlso p.startTime.Date = Date.Today), today)
            End Get
        End Property

        Public ReadOnly Property isInPause As Boolean
            Get
                Return currentWorkingTime IsNot Nothing AndAlso currentWorkingTime.parentWorkingTime IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property currentWorkspace As Dictionary
            Get
                Dim open = If(todaysWorkingTime, forgottenWorkingTime)
                Return If(open Is Nothing, Nothing, open.workspace)
            End Get
        End Property
    End Class

    Public Class WorkingTime
        Inherits BaseClassData

        Private _projectWorkingTimeList As List(Of ProjectWorkingTime)
        Private _childWorkingTimeList As List(Of WorkingTime)

        Public Sub New()
        End Sub

        Public Sub New(createNew As Boolean)
        End Sub

        Public Property bdeUser As BDEUser
            Get
                Return GetRef(Of BDEUser)("bdeUser")
            End Get
            Set(value As BDEUser)
                SetRef("bdeUser", value)
            End Set
        End Property

        Public Property bdeUserID As Integer?
            Get
                Return GetValue(Of Integer?)("bdeUserID")
            End Get
            Set(value As Integer?)
                SetValue("bdeUserID", value)
            End Set
        End Property

        Public Property startTime As Date
            Get
                Return GetValue(Of Date)("startTime")
            End Get
            Set(value As Date)
                SetValue("startTime", value)
            End Set
        End Property

        Public Property endTime As Date?
            Get
                Return GetValue(Of Date?)("endTime")
            End Get
            Set(value As Date?)
                SetValue("endTime", value)
            End Set
        End Property

        Public Property workspace As Dictionary
            Get
                Return GetRef(Of Dictionary)("workspace")
            End Get
            Set(value As Dictionary)
                SetRef("workspace", value)
            End Set
        End Property

        Public Property parentWorkingTime As WorkingTime
            Get
                Return GetRef(Of WorkingTime)("parentWorkingTime")
            End Get
            Set(value As WorkingTime)
                SetRef("parentWorkingTime", value)
            End Set
        End Property

        ''' <summary>For a pause: 1 paid ("Andere Tätigkeit"), 0 unpaid.</summary>
        Public Property pauseType As Integer
            Get
                Return GetValue(Of Integer)("pauseType")
            End Get
            Set(value As Integer)
                SetValue("pauseType", value)
            End Set
        End Property

        Public ReadOnly Property paidPause As Boolean
            Get
                Return pauseType = 1
            End Get
        End Property

        Public ReadOnly Property hasEndTime As Boolean
            Get
                Return endTime.HasValue
            End Get
        End Property

        ''' <summary>The pauses of this working time.</summary>
        Public ReadOnly Property childWorkingTimeList As List(Of WorkingTime)
            Get
                If _childWorkingTimeList Is Nothing Then
                    _childWorkingTimeList = loadChildren(Of WorkingTime)("parentWorkingTimeID = $p0 ORDER BY startTime", "parentWorkingTime")
                End If
                Return _childWorkingTimeList
            End Get
        End Property

        ''' <summary>The bookings of this working time; the BDE page adds unsaved ones.</summary>
        Public Property projectWorkingTimeList As List(Of ProjectWorkingTime)
            Get
                If _projectWorkingTimeList Is Nothing Then reloadPositions()
                Return _projectWorkingTimeList
            End Get
            Set(value As List(Of ProjectWorkingTime))
                _projectWorkingTimeList = value
            End Set
        End Property

        Public Sub reloadPositions()
            _projectWorkingTimeList = loadChildren(Of ProjectWorkingTime)("workingTimeID = $p0", "workingTime")
        End Sub
    End Class

    Public Class ProjectWorkingTime
        Inherits BaseClassData

        Public Property amount As Decimal
            Get
                Return GetValue(Of Decimal)("amount")
            End Get
            Set(value As Decimal)
                SetValue("amount", value)
            End Set
        End Property

        Public Property scrapAmount As Decimal
            Get
                Return GetValue(Of Decimal)("scrapAmount")
            End Get
            Set(value As Decimal)
                SetValue("scrapAmount", value)
            End Set
        End Property

        ''' <summary>Empty until the scrap is approved.</summary>
        Public Property approvedScrapAmount As Decimal?
            Get
                Return GetValue(Of Decimal?)("approvedScrapAmount")
            End Get
            Set(value As Decimal?)
                SetValue("approvedScrapAmount", value)
            End Set
        End Property

        Public Property projectPosition As ProjectPosition
            Get
                Return GetRef(Of ProjectPosition)("projectPosition")
            End Get
            Set(value As ProjectPosition)
                SetRef("projectPosition", value)
            End Set
        End Property

        Public Property projectPositionID As Integer?
            Get
                Return GetValue(Of Integer?)("projectPositionID")
            End Get
            Set(value As Integer?)
                SetValue("projectPositionID", value)
            End Set
        End Property

        Public Property workingTime As WorkingTime
            Get
                Return GetRef(Of WorkingTime)("workingTime")
            End Get
            Set(value As WorkingTime)
                SetRef("workingTime", value)
            End Set
        End Property

        Public Overrides ReadOnly Property owner As BaseClassData
            Get
                Return projectPosition
            End Get
        End Property
    End Class

    Public Class ProjectPosition
        Inherits BaseClassData

        Public ReadOnly Property project As Project
            Get
                Return GetRef(Of Project)("project")
            End Get
        End Property

        Public Property position As Integer
            Get
                Return GetValue(Of Integer)("position")
            End Get
            Set(value As Integer)
                SetValue("position", value)
            End Set
        End Property

        Public Property description As String
            Get
                Return GetValue(Of String)("description")
            End Get
            Set(value As String)
                SetValue("description", value)
            End Set
        End Property

        Public Property internalDescription As String
            Get
                Return GetValue(Of String)("internalDescription")
            End Get
            Set(value As String)
                SetValue("internalDescription", value)
            End Set
        End Property

        Public Property amount As Decimal
            Get
                Return GetValue(Of Decimal)("amount")
            End Get
            Set(value As Decimal)
                SetValue("amount", value)
            End Set
        End Property

        Public Property targetAmount As Decimal
            Get
                Return GetValue(Of Decimal)("targetAmount")
            End Get
            Set(value As Decimal)
                SetValue("targetAmount", value)
            End Set
        End Property

        Public Property scrapAmount As Decimal
            Get
                Return GetValue(Of Decimal)("scrapAmount")
            End Get
            Set(value As Decimal)
                SetValue("scrapAmount", value)
            End Set
        End Property

        Public ReadOnly Property cancellation As Boolean
            Get
                Return GetValue(Of Boolean)("cancellation")
            End Get
        End Property

        Public Property workspace As Dictionary
            Get
                Return GetRef(Of Dictionary)("workspace")
            End Get
            Set(value As Dictionary)
                SetRef("workspace", value)
            End Set
        End Property

        Public Overrides ReadOnly Property translatedFullDocumentName As String
            Get
                Return If(project Is Nothing, "", project.translatedDocumentName & " ") & "Pos. " & position
            End Get
        End Property

        Public Overrides ReadOnly Property owner As BaseClassData
            Get
                Return project
            End Get
        End Property

        ''' <summary>A new position comes after the project's last one and takes its target amount.</summary>
        Public Sub CreateNewGUIObject(p1 As Boolean)
            If ID.HasValue OrElse project Is Nothing Then Return
            position = project.projectPositions.Select(Function(p) p.position).DefaultIfEmpty(0).Max() + 1
            targetAmount = project.targetAmount
        End Sub
    End Class

    Public Class Project
        Inherits BaseClassData

        Private _projectPositions As List(Of ProjectPosition)

        Public Sub New()
        End Sub

        Public Sub New(createNew As Boolean)
        End Sub

        Public Property closed As Boolean
            Get
                Return GetValue(Of Boolean)("closed")
            End Get
            Set(value As Boolean)
                SetValue("closed", value)
            End Set
        End Property

        Public ReadOnly Property notStarted As Boolean
            Get
                Return GetValue(Of Boolean)("notStarted")
            End Get
        End Property

        Public Property dueTo As Date?
            Get
                Return GetValue(Of Date?)("dueTo")
            End Get
            Set(value As Date?)
                SetValue("dueTo", value)
            End Set
        End Property

        Public Property headerText As String
            Get
                Return GetValue(Of String)("headerText")
            End Get
            Set(value As String)
                SetValue("headerText", value)
            End Set
        End Property

        Public Property details As String
            Get
                Return GetValue(Of String)("details")
            End Get
            Set(value As String)
                SetValue("details", value)
            End Set
        End Property

        Public Property internalDescription As String
            Get
                Return GetValue(Of String)("internalDescription")
            End Get
            Set(value As String)
                SetValue("internalDescription", value)
            End Set
        End Property

        Public Property customerID As Integer?
            Get
                Return GetValue(Of Integer?)("customerID")
            End Get
            Set(value As Integer?)
                SetValue("customerID", value)
            End Set
        End Property

        Public Property mandatePositionID As Integer?
            Get
                Return GetValue(Of Integer?)("mandatePositionID")
            End Get
            Set(value As Integer?)
                SetValue("mandatePositionID", value)
            End Set
        End Property

        Public Property projectTemplateID As Integer?
            Get
                Return GetValue(Of Integer?)("projectTemplateID")
            End Get
            Set(value As Integer?)
                SetValue("projectTemplateID", value)
            End Set
        End Property

        Public Property targetAmount As Decimal
            Get
                Return GetValue(Of Decimal)("targetAmount")
            End Get
            Set(value As Decimal)
                SetValue("targetAmount", value)
            End Set
        End Property

        ''' <summary>The finished amount already added to the mandate position.</summary>
        Public Property exportedAmount As Decimal
            Get
                Return GetValue(Of Decimal)("exportedAmount")
            End Get
            Set(value As Decimal)
                SetValue("exportedAmount", value)
            End Set
        End Property

        Public ReadOnly Property articleProp As Article
            Get
                Return GetRef(Of Article)("article")
            End Get
        End Property

        Public ReadOnly Property mandatePosition As MandatePosition
            Get
                Return GetRef(Of MandatePosition)("mandatePosition")
            End Get
        End Property

        ''' <summary>The positions by number; each points back at this project.</summary>
        Public ReadOnly Property projectPositions As List(Of ProjectPosition)
            Get
                If _projectPositions Is Nothing Then
                    _projectPositions = loadChildren(Of ProjectPosition)("projectID = $p0 ORDER BY position", "project")
                End If
                Return _projectPositions
            End Get
        End Property

        ''' <summary>The bookings on the project's positions.</summary>
        Public ReadOnly Property projectWorkingTimes As List(Of ProjectWorkingTime)
            Get
                Return ObjectCreationManager.loadList(GetType(ProjectWorkingTime), "projectPositionID IN (SELECT ProjectPositionID FROM ProjectPosition WHERE projectID = $p0)", If(ID, -1)).Cast(Of ProjectWorkingTime).ToList
            End Get
        End Property

        Public ReadOnly Property currentWorkspaces As List(Of Dictionary)
            Get
                Return projectPositions.Select(Function(p) p.workspace).Where(Function(w) w IsNot Nothing).Distinct().ToList
            End Get
        End Property

        ''' <summary>The amount of the last position.</summary>
        Public ReadOnly Property finishedAmount As Decimal
            Get
                Return If(projectPositions.Count = 0, 0D, projectPositions.Last().amount)
            End Get
        End Property

        Public ReadOnly Property exportable As Boolean
            Get
                Return finishedAmount > exportedAmount
            End Get
        End Property

        Public ReadOnly Property fullyExported As Boolean
            Get
                Return targetAmount > 0 AndAlso exportedAmount >= targetAmount
            End Get
        End Property

        Public ReadOnly Property isDone As Boolean
            Get
                Return closed OrElse fullyExported
            End Get
        End Property

        ''' <summary>Adds the finished amount not yet exported to the mandate position's deliverable amount.</summary>
        Public Sub exportToMandatePosition()
            If Not exportable OrElse mandatePosition Is Nothing Then Return
            Dim finished As Decimal = finishedAmount
            mandatePosition.BeginEdit(Me)
            mandatePosition.deliverableAmount += finished - exportedAmount
            BeginEdit(Me)
            exportedAmount = finished
            If BaseClassData.SaveObjects(New List(Of BaseClassData) From {mandatePosition, Me}, True) Then
                LogManager.logInfo(translatedDocumentName & ": " & finished & " an " & mandatePosition.translatedDocumentName & " übertragen.", True)
            Else
                mandatePosition.CancelEdit(Me)
                CancelEdit(Me)
            End If
        End Sub

        Protected Overrides ReadOnly Property nestedChildren As IEnumerable(Of BaseClassData)
            Get
                Return projectPositions
            End Get
        End Property

        ''' <summary>A closed project stays out of edit mode.</summary>
        Protected Overrides ReadOnly Property canEdit As Boolean
            Get
                Return Not closed
            End Get
        End Property
    End Class

    Public Class ProjectTemplate
        Inherits BaseClassData

        Public Property headerText As String
            Get
                Return GetValue(Of String)("headerText")
            End Get
            Set(value As String)
                SetValue("headerText", value)
            End Set
        End Property

        Public Property customerID As Integer?
            Get
                Return GetValue(Of Integer?)("customerID")
            End Get
            Set(value As Integer?)
                SetValue("customerID", value)
            End Set
        End Property

        Public Property articleID As Integer?
            Get
                Return GetValue(Of Integer?)("articleID")
            End Get
            Set(value As Integer?)
                SetValue("articleID", value)
            End Set
        End Property
    End Class

    Public Class ProjectTemplatePosition
        Inherits BaseClassData

        Public Property position As Integer
            Get
                Return GetValue(Of Integer)("position")
            End Get
            Set(value As Integer)
                SetValue("position", value)
            End Set
        End Property

        Public Property description As String
            Get
                Return GetValue(Of String)("description")
            End Get
            Set(value As String)
                SetValue("description", value)
            End Set
        End Property

        Public Property workspace As Dictionary
            Get
                Return GetRef(Of Dictionary)("workspace")
            End Get
            Set(value As Dictionary)
                SetRef("workspace", value)
            End Set
        End Property
    End Class
End Namespace
