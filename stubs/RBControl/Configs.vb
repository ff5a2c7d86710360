' Stand-in for the RBControl framework, written from the program's calls: the settings. Plain
' stand-in: they are kept in QualaLia.settings.xml beside the program, with defaults in code.
Imports System.IO
Imports System.Xml.Linq

Public Interface IConfig
    ReadOnly Property IWiWaConnectionString As String
End Interface

Public Class SystemOptionsManager
    ''' <summary>The folder of the article pictures, beside the program unless the setting is absolute.</summary>
    Public Shared ReadOnly Property ArticleImagePath As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Configs.ConfigManager.getSetting("ArticleImagePath", "ArticleImages" & Path.DirectorySeparatorChar))
        End Get
    End Property

    Public Shared ReadOnly Property MailAddressVELNEVIA As Object
        Get
            Return Configs.ConfigManager.getSetting("SupportMailAddress", "support@example.com")
        End Get
    End Property
End Class

Namespace Configs
    Public Class ConfigManager
        Private Shared settings As Dictionary(Of String, String)

        Private Shared ReadOnly Property settingsFile As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QualaLia.settings.xml")
            End Get
        End Property

        Public Shared Function getSetting(name As String, defaultValue As String) As String
            SyncLock GetType(ConfigManager)
                If settings Is Nothing Then
                    settings = New Dictionary(Of String, String)
                    If File.Exists(settingsFile) Then
                        For Each element In XDocument.Load(settingsFile).Root.Elements("setting")
                            settings(CStr(element.Attribute("name"))) = CStr(element.Attribute("value"))
                        Next
                    End If
                End If
                Return If(settings.ContainsKey(name), settings(name), defaultValue)
            End SyncLock
        End Function

        Public Shared Sub setSetting(name As String, value As String)
            getSetting(name, Nothing)
            settings(name) = value
        End Sub

        ''' <summary>Writes all settings to the file; every config class shares it.</summary>
        Public Shared Sub saveConfig(configType As Type)
            getSetting("", Nothing)
            Dim root As New XElement("settings", settings.Select(Function(s) New XElement("setting", New XAttribute("name", s.Key), New XAttribute("value", If(s.Value, "")))))
            root.Save(settingsFile)
        End Sub

        Public Shared Function getConfig(rootNameSpace As String) As IConfig
            Return New QualaLiaConfig
        End Function
    End Class

    Public Class QualaLiaConfig
        Implements IConfig

        Public Shared ReadOnly Property RootNameSpace As String = "QualaLia"

        Public Shared ReadOnly Property ConnectionString As String
            Get
                Return ConfigManager.getSetting("ConnectionString", "Data Source=QualaLia.db")
            End Get
        End Property

        ''' <summary>The login of the Users row that is signed in.</summary>
        Public Shared ReadOnly Property CurrentUserLogin As String
            Get
                Return ConfigManager.getSetting("CurrentUserLogin", "admin")
            End Get
        End Property

        ''' <summary>The file or address that names the newest version.</summary>
        Public Shared ReadOnly Property UpdateURL As String
            Get
                Return ConfigManager.getSetting("UpdateURL", "version.txt")
            End Get
        End Property

        Public ReadOnly Property IWiWaConnectionString As String Implements IConfig.IWiWaConnectionString
            Get
                Return ConnectionString
            End Get
        End Property
    End Class

    Public Class WiwamedNGConfig
        Public Shared ReadOnly Property RootNameSpace As String
            Get
                Return QualaLiaConfig.RootNameSpace
            End Get
        End Property

        Public Shared ReadOnly Property ShowLastTabs As Boolean
            Get
                Return Boolean.Parse(ConfigManager.getSetting("ShowLastTabs", "True"))
            End Get
        End Property

        Public Shared ReadOnly Property ShowLastTabFilters As Boolean
            Get
                Return Boolean.Parse(ConfigManager.getSetting("ShowLastTabFilters", "True"))
            End Get
        End Property

        Public Shared ReadOnly Property ShowDashboard As Boolean
            Get
                Return Boolean.Parse(ConfigManager.getSetting("ShowDashboard", "False"))
            End Get
        End Property

        Public Shared Property LastTabs As String
            Get
                Return ConfigManager.getSetting("LastTabs", "")
            End Get
            Set(value As String)
                ConfigManager.setSetting("LastTabs", value)
            End Set
        End Property

        Public Shared Sub saveLastTabs(lastTabs As String)
            WiwamedNGConfig.LastTabs = lastTabs
            ConfigManager.saveConfig(GetType(WiwamedNGConfig))
        End Sub

        ''' <summary>The quick access favourites: tags separated by ",".</summary>
        Public Shared ReadOnly Property QuickAccessFavorites As List(Of String)
            Get
                Return ConfigManager.getSetting("QuickAccessFavorites", "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList
            End Get
        End Property

        Public Shared Sub addFavoriteToQuickAccessToolbar(tag As String)
            Dim favorites = QuickAccessFavorites
            If Not favorites.Contains(tag) Then favorites.Add(tag)
            ConfigManager.setSetting("QuickAccessFavorites", String.Join(",", favorites))
            ConfigManager.saveConfig(GetType(WiwamedNGConfig))
        End Sub

        Public Shared Sub removeFavoriteFromQuickAccessToolbar(tag As String)
            Dim favorites = QuickAccessFavorites
            favorites.Remove(tag)
            ConfigManager.setSetting("QuickAccessFavorites", String.Join(",", favorites))
            ConfigManager.saveConfig(GetType(WiwamedNGConfig))
        End Sub
    End Class

    Public Class DranolorNGConfig
        Inherits WiwamedNGConfig
    End Class

    Public Class ELOConnectionConfig
        Public Shared ReadOnly Property EnableELO As Boolean
            Get
                Return Boolean.Parse(ConfigManager.getSetting("EnableELO", "False"))
            End Get
        End Property
    End Class
End Namespace
