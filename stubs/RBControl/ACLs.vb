' Stand-in for the RBControl framework, written from the program's calls: sign-in and rights.
' Plain stand-in: the signed-in user is the Users row whose login the settings name; no such row
' gives a guest. Every signed-in non-guest is granted what it asks.
Namespace ACLs
    Public Class ACLManager
        Public Shared Event ACLInitialized(rootNameSpace As String)

        Private Shared ReadOnly lockUser As New Object
        Private Shared _currentUser As Users
        Private Shared loading As Boolean

        Public Shared Function getCurrentUser(rootNameSpace As String) As Users
            Dim loadedNow As Boolean = False
            SyncLock lockUser
                If _currentUser Is Nothing Then
                    _currentUser = ObjectCreationManager.getListByFilter(Configs.QualaLiaConfig.CurrentUserLogin, "login", GetType(CustomerProgramming.QualaLia.BDEUser), rootNameSpace, False).Cast(Of Users).FirstOrDefault()
                    If _currentUser Is Nothing Then _currentUser = New CustomerProgramming.QualaLia.BDEUser()
                    loadedNow = True
                End If
            End SyncLock
            If loadedNow Then RaiseEvent ACLInitialized(rootNameSpace)
            Return _currentUser
        End Function

        ''' <summary>True once the user is loaded; the first ask starts loading it in the background.</summary>
        Public Shared Function isACLInitialized(rootNameSpace As String) As Boolean
            SyncLock lockUser
                If _currentUser IsNot Nothing Then Return True
                If Not loading Then
                    loading = True
                    Threading.Tasks.Task.Run(Sub()
                                                 Try
                                                     getCurrentUser(rootNameSpace)
                                                 Catch ex As Exception
                                                     LogManager.logError(ex, "Anmeldung fehlgeschlagen.", True)
                                                 End Try
                                             End Sub)
                End If
                Return False
            End SyncLock
        End Function
    End Class

    Public Class Users
        Inherits BaseClassData

        Public ReadOnly Property isGuestUser As Boolean
            Get
                Return Not ID.HasValue
            End Get
        End Property

        Public ReadOnly Property userInfo As String
            Get
                If isGuestUser Then Return "Gast"
                Return GetValue(Of String)("fullName") & " (" & GetValue(Of String)("login") & ")"
            End Get
        End Property
    End Class

    Public Class ACLResource
        Public Enum TagResource
            Info
            updateOverview
            BDE
            Projects
            ProjectTemplate
            workingTime
            RbUpdate
            Welcome
            Settings
            Settings_General
            Settings_MSSQL
            Settings_ACL
            salesTicket
            purchaseRecord
            employee
            invoice
            UpdateService
        End Enum
    End Class

    Public Class ACLOperation
        Public Enum ACLOperationType
            View
        End Enum
    End Class
End Namespace

Namespace ACLControl
    Public Class ACLController
        Public Shared Function IsGranted(operation As ACLs.ACLOperation.ACLOperationType, tag As String, rootNameSpace As String) As Boolean
            Return Not ACLs.ACLManager.getCurrentUser(rootNameSpace).isGuestUser
        End Function
    End Class
End Namespace
