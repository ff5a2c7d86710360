' Stand-in for the RBControl framework, written from the program's calls: the data objects and
' their loading and saving. One table per class, key column <Table>ID; a reference x is a column xID.
Imports System.ComponentModel
Imports System.Data
Imports Microsoft.Data.Sqlite
Imports RBControl.DBs

Public Class BaseClassData
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Column values as SQLite gives them: Nothing, a Double or a String.</summary>
    Private values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Referenced objects once loaded, by property name.</summary>
    Private refs As New Dictionary(Of String, BaseClassData)(StringComparer.OrdinalIgnoreCase)
    Private snapshot As Dictionary(Of String, Object)
    Private refSnapshot As Dictionary(Of String, BaseClassData)
    ''' <summary>The objects loaded together with this one, by type and ID: one object per row.</summary>
    Private loadedTogether As New Dictionary(Of String, BaseClassData)
    Private _editMode As Boolean
    Private _editedByObject As BaseClassData

    Public ReadOnly Property tableName As String
        Get
            Return ObjectCreationManager.tableOf(Me.GetType)
        End Get
    End Property

    Public ReadOnly Property ID As Integer?
        Get
            Return GetValue(Of Integer?)(tableName & "ID")
        End Get
    End Property

    Public ReadOnly Property isTempObject As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property translatedDocumentName As String
        Get
            Return DataBaseManager.translateTableName(tableName, "") & " " & If(ID.HasValue, CStr(ID), "(neu)")
        End Get
    End Property

    Public Overridable ReadOnly Property translatedFullDocumentName As String
        Get
            Return translatedDocumentName
        End Get
    End Property

    ''' <summary>The object this one belongs to, for pages that do not show this type.</summary>
    Public Overridable ReadOnly Property owner As BaseClassData
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Loaded children that are edited and saved together with this object.</summary>
    Protected Overridable ReadOnly Property nestedChildren As IEnumerable(Of BaseClassData)
        Get
            Return New List(Of BaseClassData)
        End Get
    End Property

    Protected Overridable ReadOnly Property canEdit As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Values"
    Private Shared Function norm(value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is String Then Return value
        If TypeOf value Is Date Then Return DataBaseManager.toDb(value)
        Return Convert.ToDouble(DataBaseManager.toDb(value), Globalization.CultureInfo.InvariantCulture)
    End Function

    Protected Function GetValue(Of T)(name As String) As T
        Dim raw As Object = Nothing
        If Not values.TryGetValue(name, raw) OrElse raw Is Nothing Then Return Nothing
        Dim target As Type = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
        Dim result As Object
        If target Is GetType(Boolean) Then
            result = CDbl(raw) <> 0
        ElseIf target Is GetType(Date) Then
            result = Date.Parse(CStr(raw), Globalization.CultureInfo.InvariantCulture)
        ElseIf target Is GetType(String) Then
            result = Convert.ToString(raw, Globalization.CultureInfo.InvariantCulture)
        Else
            result = Convert.ChangeType(raw, target, Globalization.CultureInfo.InvariantCulture)
        End If
        Return CType(result, T)
    End Function

    Protected Sub SetValue(name As String, value As Object)
        values(name) = norm(value)
        ' A changed key drops the loaded object it pointed to.
        If name.EndsWith("ID", StringComparison.OrdinalIgnoreCase) Then refs.Remove(name.Substring(0, name.Length - 2))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Protected Function GetRef(Of T As BaseClassData)(name As String) As T
        Dim loaded As BaseClassData = Nothing
        If refs.TryGetValue(name, loaded) Then Return CType(loaded, T)
        Dim refID As Integer? = GetValue(Of Integer?)(name & "ID")
        If Not refID.HasValue Then Return Nothing
        If GetType(T) Is GetType(Dictionary) Then
            loaded = Dictionary.fullDictionaryList("", False).Find(Function(x) x.ID = refID)
        Else
            loaded = ObjectCreationManager.loadList(loadedTogether, GetType(T), "[" & ObjectCreationManager.tableOf(GetType(T)) & "ID] = $p0", {refID}).FirstOrDefault()
        End If
        refs(name) = loaded
        Return CType(loaded, T)
    End Function

    Protected Sub SetRef(name As String, value As BaseClassData)
        SetValue(name & "ID", If(value Is Nothing, Nothing, value.ID))
        refs(name) = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>Points a loaded child at the parent that loaded it.</summary>
    Friend Sub attach(name As String, parent As BaseClassData)
        refs(name) = parent
    End Sub

    ''' <summary>Loads the rows that belong to this object ($p0 is its ID), each pointing back at it.</summary>
    Protected Function loadChildren(Of T As BaseClassData)(where As String, parentName As String) As List(Of T)
        Dim children = ObjectCreationManager.loadList(loadedTogether, GetType(T), where, {If(ID, -1)}).Cast(Of T).ToList
        children.ForEach(Sub(c) c.attach(parentName, Me))
        Return children
    End Function

    ''' <summary>The object of a row among the objects loaded together; a row not loaded yet is filled in and joins them.</summary>
    Friend Shared Function fromRow(objectType As Type, reader As SqliteDataReader, together As Dictionary(Of String, BaseClassData)) As BaseClassData
        Dim key As String = objectType.Name & ":" & reader(ObjectCreationManager.tableOf(objectType) & "ID").ToString
        Dim obj As BaseClassData = Nothing
        If together.TryGetValue(key, obj) Then Return obj
        obj = CType(Activator.CreateInstance(objectType), BaseClassData)
        For i As Integer = 0 To reader.FieldCount - 1
            obj.values(reader.GetName(i)) = norm(reader.GetValue(i))
        Next
        obj.loadedTogether = together
        together(key) = obj
        Return obj
    End Function
#End Region

#Region "Edit protocol"
    Public ReadOnly Property editMode As Boolean
        Get
            Return _editMode
        End Get
    End Property

    Public ReadOnly Property editedByObject As BaseClassData
        Get
            Return _editedByObject
        End Get
    End Property

    Public ReadOnly Property isModified As Boolean
        Get
            If Not ID.HasValue Then Return True
            If nestedChildren.Any(Function(c) c.editMode AndAlso c.isModified) Then Return True
            If snapshot Is Nothing Then Return False
            Return values.Keys.Union(snapshot.Keys).Any(Function(k) Not Object.Equals(If(values.ContainsKey(k), values(k), Nothing), If(snapshot.ContainsKey(k), snapshot(k), Nothing)))
        End Get
    End Property

    Public Sub BeginEdit(editor As BaseClassData)
        If _editMode OrElse Not canEdit Then Return
        snapshot = New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
        refSnapshot = New Dictionary(Of String, BaseClassData)(refs, StringComparer.OrdinalIgnoreCase)
        _editMode = True
        _editedByObject = editor
        For Each child In nestedChildren
            child.BeginEdit(editor)
        Next
    End Sub

    Public Sub BeginNestedEdit(editor As BaseClassData, p2 As Boolean, p3 As Boolean, p4 As Boolean)
        BeginEdit(editor)
    End Sub

    Public Sub CancelEdit(editor As BaseClassData)
        If Not _editMode Then Return
        For Each child In nestedChildren
            child.CancelEdit(editor)
        Next
        values = snapshot
        refs = refSnapshot
        leaveEditMode()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub

    Private Sub leaveEditMode()
        snapshot = Nothing
        refSnapshot = Nothing
        _editMode = False
        _editedByObject = Nothing
    End Sub

    ''' <summary>The objects one save writes: this one and its children in edit mode.</summary>
    Private Function saveSet() As List(Of BaseClassData)
        Dim result As New List(Of BaseClassData) From {Me}
        result.AddRange(nestedChildren.Where(Function(c) c.editMode))
        Return result
    End Function

    Public Function Save() As Integer?
        If Not _editMode Then Return ID
        If SaveObjects(New List(Of BaseClassData) From {Me}, True) Then Return ID
        Return Nothing
    End Function

    ''' <summary>Saves every object of the list that is in edit mode, in one transaction: all or nothing.</summary>
    Public Shared Function SaveObjects(objects As List(Of BaseClassData), p2 As Boolean) As Boolean
        Dim toSave As New List(Of BaseClassData)
        For Each obj In objects.Where(Function(o) o IsNot Nothing AndAlso o.editMode)
            For Each part In obj.saveSet()
                If Not toSave.Any(Function(x) ReferenceEquals(x, part)) Then toSave.Add(part)
            Next
        Next
        Dim newOnes = toSave.Where(Function(o) Not o.ID.HasValue).ToList
        Try
            Using connection = DataBaseManager.openConnection(), transaction = connection.BeginTransaction()
                For Each obj In toSave
                    obj.write(connection, transaction)
                Next
                transaction.Commit()
            End Using
        Catch ex As Exception
            For Each obj In newOnes
                obj.values.Remove(obj.tableName & "ID")
            Next
            LogManager.logError(ex, "Speichern fehlgeschlagen: " & ex.Message, True)
            Return False
        End Try
        For Each obj In toSave
            obj.leaveEditMode()
            obj.notifyAllChanged()
            ObjectCreationManager.raiseObjectAddedOrChanged(obj)
        Next
        Return True
    End Function

    Private Sub notifyAllChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub

    Private Sub write(connection As SqliteConnection, transaction As SqliteTransaction)
        Dim key As String = tableName & "ID"
        For Each r In refs.Where(Function(x) x.Value IsNot Nothing AndAlso x.Value.ID.HasValue)
            values(r.Key & "ID") = CDbl(r.Value.ID.Value)
        Next
        Dim columns = DataBaseManager.columnsOf(tableName)
        ' A stored row gets only the values changed since BeginEdit, so that other edits of the row stay.
        Dim names = values.Keys.Where(Function(k) columns.Contains(k) AndAlso Not k.Equals(key, StringComparison.OrdinalIgnoreCase) AndAlso
                                          (Not ID.HasValue OrElse Not snapshot.ContainsKey(k) OrElse Not Object.Equals(values(k), snapshot(k)))).ToList
        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            For i As Integer = 0 To names.Count - 1
                cmd.Parameters.AddWithValue("$p" & i, If(values(names(i)), DBNull.Value))
            Next
            If ID.HasValue Then
                cmd.CommandText = "UPDATE [" & tableName & "] SET " & String.Join(", ", names.Select(Function(n, i) "[" & n & "] = $p" & i)) & " WHERE [" & key & "] = $id"
                cmd.Parameters.AddWithValue("$id", ID.Value)
                If names.Count > 0 Then cmd.ExecuteNonQuery()
            Else
                cmd.CommandText = If(names.Count = 0, "INSERT INTO [" & tableName & "] DEFAULT VALUES",
                    "INSERT INTO [" & tableName & "] (" & String.Join(", ", names.Select(Function(n) "[" & n & "]")) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "$p" & i)) & ")") & "; SELECT last_insert_rowid()"
                values(key) = CDbl(CLng(cmd.ExecuteScalar()))
            End If
        End Using
    End Sub
#End Region

    ''' <summary>Two instances of one row are equal; a new object is equal only to itself.</summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, BaseClassData)
        If other Is Nothing Then Return False
        If ReferenceEquals(Me, other) Then Return True
        Return ID.HasValue AndAlso other.ID.HasValue AndAlso tableName = other.tableName AndAlso ID.Value = other.ID.Value
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return tableName.GetHashCode()
    End Function
End Class

Public Class ObjectCreationManager
    Public Shared Event ObjectAddedOrChanged(addedObject As BaseClassData)

    Public Shared ReadOnly Property defaultRootNameSpace As String
        Get
            Return Configs.QualaLiaConfig.RootNameSpace
        End Get
    End Property

    Friend Shared Sub raiseObjectAddedOrChanged(obj As BaseClassData)
        RaiseEvent ObjectAddedOrChanged(obj)
    End Sub

    ''' <summary>The table of a data class: its name; users of every kind are Users rows.</summary>
    Public Shared Function tableOf(type As Type) As String
        Return If(GetType(ACLs.Users).IsAssignableFrom(type), "Users", type.Name)
    End Function

    ''' <summary>The data class that a table's rows are loaded as.</summary>
    Public Shared Function typeOfTable(table As String) As Type
        If table.Equals("Users", StringComparison.OrdinalIgnoreCase) Then Return GetType(CustomerProgramming.QualaLia.BDEUser)
        Return GetType(BaseClassData).Assembly.GetTypes().FirstOrDefault(Function(t) GetType(BaseClassData).IsAssignableFrom(t) AndAlso t.Name.Equals(table, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Selects the rows of a type's table that match a WHERE clause; $p0, $p1 ... are the parameters.</summary>
    Public Shared Function loadList(objectType As Type, where As String, ParamArray parameters As Object()) As List(Of BaseClassData)
        Return loadList(New Dictionary(Of String, BaseClassData), objectType, where, parameters)
    End Function

    ''' <summary>Loads rows as objects of an earlier load: a row already loaded with it is that same object.</summary>
    Friend Shared Function loadList(together As Dictionary(Of String, BaseClassData), objectType As Type, where As String, parameters As Object()) As List(Of BaseClassData)
        Dim result As New List(Of BaseClassData)
        Using connection = DataBaseManager.openConnection(), cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT * FROM [" & tableOf(objectType) & "] WHERE " & where
            For i As Integer = 0 To parameters.Length - 1
                cmd.Parameters.AddWithValue("$p" & i, DataBaseManager.toDb(parameters(i)))
            Next
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(BaseClassData.fromRow(objectType, reader, together))
                End While
            End Using
        End Using
        Return result
    End Function

    Public Shared Function getListByFilter(filter As String, objectType As Type, rootNameSpace As String) As List(Of BaseClassData)
        Return loadList(objectType, filter)
    End Function

    ''' <summary>Selects the rows whose column equals the value; "true" and "false" are Booleans.</summary>
    Public Shared Function getListByFilter(value As String, column As String, objectType As Type, rootNameSpace As String, p5 As Boolean) As List(Of BaseClassData)
        If Not DataBaseManager.columnsOf(tableOf(objectType)).Contains(column) Then Throw New ArgumentException("Unbekannte Spalte " & column)
        Dim parameter As Object = value
        If value.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("false", StringComparison.OrdinalIgnoreCase) Then parameter = Boolean.Parse(value)
        Return loadList(objectType, "[" & column & "] = $p0", parameter)
    End Function

    Public Shared Function getObjectByID(id As Integer, objectType As Type, rootNameSpace As String, Optional p4 As Object = Nothing, Optional isolationLevel As IsolationLevel = IsolationLevel.ReadCommitted) As BaseClassData
        Return loadList(objectType, "[" & tableOf(objectType) & "ID] = $p0", id).FirstOrDefault()
    End Function

    ''' <summary>Runs a command; a SELECT returns the IDs of its first column.</summary>
    Public Shared Function ExecuteCommandAndReturnIDs(sql As String, rootNameSpace As String, isolationLevel As IsolationLevel) As List(Of Integer)
        Dim ids As New List(Of Integer)
        Using connection = DataBaseManager.openConnection(), cmd = connection.CreateCommand()
            cmd.CommandText = sql
            If sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ids.Add(Convert.ToInt32(reader.GetValue(0)))
                    End While
                End Using
            Else
                cmd.ExecuteNonQuery()
            End If
        End Using
        Return ids
    End Function
End Class

Public Class ObjectType
    ''' <summary>The data classes whose names contain the group's name.</summary>
    Public Shared Function getTypeListForTypeGroup(typeGroup As String, p2 As Object, p3 As Boolean) As List(Of Type)
        Return GetType(BaseClassData).Assembly.GetTypes().Where(Function(t) GetType(BaseClassData).IsAssignableFrom(t) AndAlso t.Name.Contains(typeGroup)).ToList
    End Function
End Class

''' <summary>A dictionary entry, e.g. a workspace (dictionaryName "QualaLia.Workspace").</summary>
Public Class Dictionary
    Inherits BaseClassData

    Private Shared _fullList As List(Of Dictionary)

    Public Shared Function fullDictionaryList(rootNameSpace As String, p2 As Boolean) As List(Of Dictionary)
        If _fullList Is Nothing Then _fullList = ObjectCreationManager.loadList(GetType(Dictionary), "1 = 1").Cast(Of Dictionary).ToList
        Return New List(Of Dictionary)(_fullList)
    End Function

    Public ReadOnly Property dictionaryName As String
        Get
            Return GetValue(Of String)("dictionaryName")
        End Get
    End Property

    Public ReadOnly Property value As String
        Get
            Return GetValue(Of String)("value")
        End Get
    End Property
End Class

Public Class Ticket
    Inherits BaseClassData
End Class

Public Class TicketPosition
    Inherits BaseClassData
End Class

Public Class Appointment
    Inherits BaseClassData
End Class

Public Class Customer
    Inherits BaseClassData
End Class

Public Class Mandate
    Inherits BaseClassData
End Class

Public Class MandatePosition
    Inherits BaseClassData

    Public ReadOnly Property amount As Decimal
        Get
            Return GetValue(Of Decimal)("amount")
        End Get
    End Property

    Public Property deliverableAmount As Decimal
        Get
            Return GetValue(Of Decimal)("deliverableAmount")
        End Get
        Set(value As Decimal)
            SetValue("deliverableAmount", value)
        End Set
    End Property

    Public ReadOnly Property deliveryComplete As Boolean
        Get
            Return GetValue(Of Boolean)("deliveryComplete")
        End Get
    End Property

    Public ReadOnly Property cancellation As Boolean
        Get
            Return GetValue(Of Boolean)("cancellation")
        End Get
    End Property

    Public ReadOnly Property mandate As Mandate
        Get
            Return GetRef(Of Mandate)("mandate")
        End Get
    End Property

    Public ReadOnly Property mandateID As Integer?
        Get
            Return GetValue(Of Integer?)("mandateID")
        End Get
    End Property
End Class

''' <summary>A picture of an article: its file name and its path in the article image folder.</summary>
Public Class ArticlePicture
    Public Property fileName As String
    Public ReadOnly Property fullPath As String
        Get
            Return IO.Path.Combine(SystemOptionsManager.ArticleImagePath, fileName)
        End Get
    End Property
End Class

Public Class Article
    Inherits BaseClassData

    Public Property internalDescription As String
        Get
            Return GetValue(Of String)("internalDescription")
        End Get
        Set(value As String)
            SetValue("internalDescription", value)
        End Set
    End Property

    ''' <summary>The article's pictures, file names separated by ";".</summary>
    Public ReadOnly Property pictureList As List(Of ArticlePicture)
        Get
            Return (If(GetValue(Of String)("pictures"), "")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) New ArticlePicture With {.fileName = f.Trim}).ToList
        End Get
    End Property

    Public ReadOnly Property thumbnailPath As String
        Get
            Return pictureList.Select(Function(p) p.fullPath).FirstOrDefault()
        End Get
    End Property

    ''' <summary>Extra fields are columns of the table ArticleExtraFields, one row per article.</summary>
    Public ReadOnly Property extraFieldTableAvailable As Boolean
        Get
            Return DataBaseManager.columnsOf("ArticleExtraFields").Count > 0
        End Get
    End Property

    Public Function extraFieldAvailable(fieldName As String) As Boolean
        Return DataBaseManager.columnsOf("ArticleExtraFields").Contains(fieldName)
    End Function

    ''' <summary>The article's row of extra fields; an empty row when it has none.</summary>
    Public ReadOnly Property extraFieldRow As DataRow
        Get
            Dim table As New DataTable
            Using connection = DataBaseManager.openConnection(), cmd = connection.CreateCommand()
                cmd.CommandText = "SELECT * FROM ArticleExtraFields WHERE articleID = $id"
                cmd.Parameters.AddWithValue("$id", If(ID, -1))
                Using reader = cmd.ExecuteReader()
                    table.Load(reader)
                End Using
            End Using
            Return If(table.Rows.Count > 0, table.Rows(0), table.NewRow())
        End Get
    End Property
End Class
