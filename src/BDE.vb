''' <summary>
''' Exposes the workspace dictionaries, picked by exact name from the full dictionary list of the
''' configured root namespace.
''' </summary>
Public Class BDE
    Public Shared ReadOnly Property workspaceList As List(Of RBControl.Dictionary)
        Get
            ' Filters again on each access; FindAll gives an empty list when nothing matches.
            Return RBControl.Dictionary.fullDictionaryList(RBControl.Configs.QualaLiaConfig.RootNameSpace, False).FindAll(Function(x) x.dictionaryName = "QualaLia.Workspace")
        End Get
    End Property
End Class
