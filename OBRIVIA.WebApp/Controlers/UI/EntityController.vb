Imports System.Web
Imports System.Web.Mvc
Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.User.Interface.UserNavigateNodes
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web

Namespace Controlers.UI

  <System.Web.Mvc.SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
  Public Class EntityController
    Inherits FlxController


    ''' <summary>
    ''' Default page size used by GetView and GetTemplate when the client sends a blank PageSize. It
    ''' is turned into the string "5000" and later converted back with CInt, together with the page
    ''' number.
    ''' </summary>
    Private Const CN_DEF_PAGE_SIZE = 5000

    ''' <summary>
    ''' Serializable result returned as JSON by the Read, Insert, Update and Delete actions. Read,
    ''' Insert and Update fill it from the entity. DeleteEntity fills only JSCode and
    ''' WarningMessage, and DeleteCollection returns it with every field unset.
    ''' </summary>
    <Serializable()> Public Class EntityHelper
      Public Properties As BasicPropertyCollection
      Public ObjectName As String
      ''' <summary>
      ''' After an insert or update this holds the entity's KeyWhereString, so the client can use it
      ''' as ObjectWhere in later Read, Update or Delete calls on the same record.
      ''' </summary>
      Public ObjectWhere As String
      ''' <summary>
      ''' JSCode and WarningMessage are copied from the entity's LastReturnValues after a successful
      ''' insert, update or single delete.
      ''' </summary>
      Public JSCode As String
      Public WarningMessage As String
    End Class


    ''' <summary>
    ''' Serializable result of GetTemplate: the template that was selected plus the rows to render
    ''' with it.
    ''' </summary>
    <Serializable()> Public Class TemplateHelper
      Public Template As Settings.Template
      ''' <summary>
      ''' Rows come from DataTableToList and are then passed through SetTableDataKeys for the
      ''' requested object name.
      ''' </summary>
      Public TemplateData As List(Of BaseCollection)
    End Class

#Region "CRUD"

    <Compress>
    <BlacklistCheck>
    Public Function Read(ObjectName As String, ObjectWhere As String) As ActionResult

      ' Read delegates to ReadEntity. Any exception it throws, including the permission error, is
      ' caught here and sent back as a JSON error payload built by AjaxError.
      Try
        Return Json(EntityController.ReadEntity(ObjectName, ObjectWhere))

      Catch ex As Exception
        Return Json(AjaxError.AjaxException("There was an error processing the request.", ex, Response))

      End Try

    End Function

    '   FOR READ - Returns the Properties and values of an object.

    Friend Shared Function ReadEntity(objectName As String, objectWhere As String) As EntityHelper
      ' Stays empty until the entity has loaded, so the catch block can still log a connection id
      ' when the EntityObject constructor fails.
      Dim c_connId As String = Constants.cEmptyString
      Dim oEnt As EntityObject
      Dim _enth As EntityHelper

      Try
        ' A Nothing where clause is normalized to an empty string before the entity is
        ' constructed.
        If objectWhere Is Nothing Then
          objectWhere = Constants.cEmptyString
        End If

        oEnt = New EntityObject(objectName, objectWhere, GlobalVars.ConfToken)
        c_connId = oEnt.Configuration.ConnStringId
        ' View permission is checked only after the entity has loaded. The exception goes to the
        ' catch block below, is logged and rethrown, and Read turns it into the JSON error.
        If Not oEnt.CanView Then
          Throw New InvalidOperationException("You do not have permission to perform this action.")
        End If

        _enth = New EntityHelper
        _enth.Properties = oEnt.BasicProperties(Constants.cEmptyString, True)
        ' The property collection is adjusted in place before it is returned. Non-blank values
        ' whose runtime type name contains "datetime" (case-insensitive, so "System.DateTime"
        ' matches) become universal time. Values whose type name contains "timespan" become their
        ' string form; for example, one hour and thirty minutes becomes "01:30:00".
        For Each o As BasicProperty In _enth.Properties.Values
          If Not Util.IsBlank(o.Value) AndAlso o.Value.[GetType]().ToString().ToLower().Contains("datetime") Then
            ' ToUniversalTime converts from the server's local time zone unless the value's Kind
            ' is already Utc. For example, 10:00 local on a server at UTC+2 becomes 08:00.
            o.Value = CType(o.Value, Date).ToUniversalTime()
          ElseIf Not Util.IsBlank(o.Value) AndAlso o.Value.[GetType]().ToString().ToLower().Contains("timespan") Then
            o.Value = CType(o.Value, TimeSpan).ToString()
          End If
        Next

        Return _enth

      Catch ex As Exception
        ' Logs the object name, where clause and connection id (still empty if construction
        ' failed), then rethrows so the calling action builds the JSON error.
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     objectName, objectWhere, c_connId, "Error reading object", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Throw ex

      End Try

    End Function


    <Compress>
    <BlacklistCheck>
    Public Function Insert(ObjectName As String, Properties As KeyValuePairs()) As ActionResult

      Try
        ' Insert delegates to InsertEntity and turns any exception into a JSON error payload.
        Return Json(EntityController.InsertEntity(ObjectName, Properties))

      Catch ex As Exception
        Return Json(AjaxError.AjaxException("There was an error saving the changes.", ex, Response))

      End Try

    End Function

    '   FOR INSERT - Returns the Properties and values of an object.

    Friend Shared Function InsertEntity(objectName As String, properties As KeyValuePairs()) As EntityHelper

      Dim _ent As EntityObject
      Dim c_connId As String

      c_connId = Constants.cEmptyString
      Try
        ' Built without a where clause, so the entity starts as a blank record that the loop below
        ' fills.
        _ent = New EntityObject(objectName, GlobalVars.ConfToken)
        c_connId = _ent.Configuration.ConnStringId
        ' Each incoming key/value pair is applied only when its property is not client-read-only
        ' and the user can both edit and view it. All other pairs are skipped without an error, so
        ' the client cannot set protected fields.
        For Each _p As KeyValuePairs In properties
          If Not _ent.Properties()(_p.Key).ClientReadOnly AndAlso _ent.Properties()(_p.Key).CanEdit AndAlso _ent.Properties()(_p.Key).CanView Then
            ' A blank value becomes DBNull whatever the property's type, so clearing a field in
            ' the form stores a database null.
            If Util.IsBlank(_p.Value) Then
              _ent(_p.Key) = DBNull.Value
            ElseIf _ent.Properties()(_p.Key).DataType.ToString().ToLower() = "system.guid" Then
              _ent(_p.Key) = Guid.Parse(_p.Value.ToString())
            ElseIf _ent.Properties()(_p.Key).DataType.ToString().ToLower() = "system.timespan" Then
              Dim tspan As TimeSpan
              ' TryParse only validates, so bad input raises a LocalizedException with a readable
              ' message. The stored value is then parsed again with the invariant culture;
              ' "01:30:00" becomes one hour thirty minutes.
              If Not TimeSpan.TryParse(_p.Value.ToString(), tspan) Then
                Throw New LocalizedException("Invalid TimeSpan format", LocalizedException.SeverityTypes.Err, Nothing)
              Else
                _ent(_p.Key) = TimeSpan.Parse(_p.Value.ToString(), System.Globalization.CultureInfo.InvariantCulture)
              End If
            ElseIf _ent.Properties()(_p.Key).DataType.ToString().ToLower().Contains("datetime") Then
              ' Every "Z" character is removed before CDate, so an ISO string ending in the UTC
              ' designator is parsed as a plain date and time in the current culture. It is then
              ' converted to the property's type resolved by Type.GetType.
              Dim _date As Date = CDate(_p.Value.ToString().Replace("Z", Constants.cEmptyString))
              _ent(_p.Key) = Convert.ChangeType(_date, Type.GetType(_ent.Properties()(_p.Key).DataType), System.Globalization.CultureInfo.InvariantCulture)
            Else
              ' Convert.ChangeType with the invariant culture means numeric text uses "." as the
              ' decimal separator whatever the server culture is.
              _ent(_p.Key) = Convert.ChangeType(_p.Value, Type.GetType(_ent.Properties()(_p.Key).DataType), System.Globalization.CultureInfo.InvariantCulture)
            End If
          End If
        Next

        ' Only the two user objects, compared case-insensitively, go through the environment
        ' checks below before insertion.
        If objectName.ToLower.Equals("flxobjusers") OrElse objectName.ToLower.Equals("flxusers") Then
          Dim isOnFlexywork As String = Nothing
          ' GlobalReplaceVar's Boolean result decides each test; the replaced string values are
          ' never inspected. Creation is refused when both the "[ONLYONFLEXYWORK]" and
          ' "[ONPREMISE]" lookups return True.
          If CType(System.Web.HttpContext.Current.ApplicationInstance, Global_asax).GetVarReplacer(Nothing).GlobalReplaceVar("[ONLYONFLEXYWORK]", isOnFlexywork) Then
            Dim isOnPrem As String = Nothing
            If CType(System.Web.HttpContext.Current.ApplicationInstance, Global_asax).GetVarReplacer(Nothing).GlobalReplaceVar("[ONPREMISE]", isOnPrem) Then
              Throw New InvalidOperationException("Can't create an user in this environment.")
            End If
          End If
          Dim validationHub As String = Nothing
          ' A second, independent test refuses creation when the same first token and
          ' "[ISMASTERADMINISTEREDENV]" both resolve. Either test alone is enough to block the
          ' insert.
          If CType(System.Web.HttpContext.Current.ApplicationInstance, Global_asax).GetVarReplacer(Nothing).GlobalReplaceVar("[ONLYONFLEXYWORK]", validationHub) Then
            Dim KW_IsMasterAdministeredEnvironment As String = Nothing
            If CType(System.Web.HttpContext.Current.ApplicationInstance, Global_asax).GetVarReplacer(Nothing).GlobalReplaceVar("[ISMASTERADMINISTEREDENV]", KW_IsMasterAdministeredEnvironment) Then
              Throw New InvalidOperationException("Can't create an user in this environment.")
            End If
          End If
        End If

        ' Insert permission is checked only after the values have been assigned. A False result
        ' from Insert(True) means failure, and the entity's LastException is thrown in its place.
        If _ent.CanInsert Then
          If _ent.Insert(True) Then
            ' On success the client gets the refreshed properties, the new record's key where
            ' string, the entity name and any script or warning produced by the save.
            Return New EntityHelper() With {.Properties = _ent.BasicProperties(Constants.cEmptyString, True), .ObjectWhere = _ent.KeyWhereString, .ObjectName = _ent.Name, .JSCode = _ent.LastReturnValues.JSCode, .WarningMessage = _ent.LastReturnValues.WarningMessage}
          Else
            Throw _ent.LastException
          End If
        Else
          Throw New InvalidOperationException("You do not have permission to perform this action.")
        End If

      Catch ex As Exception
        ' The where slot is logged empty because an insert has no where clause.
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController", objectName, Constants.cEmptyString, c_connId, "Error adding object", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Throw ex

      End Try

    End Function


    <Compress>
    <BlacklistCheck>
    Public Function Update(ObjectName As String, ObjectWhere As String, Properties As KeyValuePairs()) As ActionResult

      Try
        ' Update delegates to UpdateEntity and turns any exception into a JSON error payload.
        Return Json(EntityController.UpdateEntity(ObjectName, ObjectWhere, Properties))

      Catch ex As Exception
        Return Json(AjaxError.AjaxException("There was an error saving the changes.", ex, Response))

      End Try

    End Function

    '   FOR UPDATE - Returns the Properties and values of an object.

    Friend Shared Function UpdateEntity(objectName As String, objectWhere As String, properties As KeyValuePairs()) As EntityHelper

      Dim _ent As EntityObject
      Dim c_connId As String

      c_connId = Constants.cEmptyString
      Try
        ' Loads the existing record by objectWhere and then applies exactly the same assignment
        ' and conversion rules as InsertEntity. A change to one loop should be made to both so
        ' inserts and updates stay consistent.
        _ent = New EntityObject(objectName, objectWhere, GlobalVars.ConfToken)
        c_connId = _ent.Configuration.ConnStringId
        For Each _p As KeyValuePairs In properties
          If Not _ent.Properties()(_p.Key).ClientReadOnly AndAlso _ent.Properties()(_p.Key).CanEdit AndAlso _ent.Properties()(_p.Key).CanView Then
            If Util.IsBlank(_p.Value) Then
              _ent(_p.Key) = DBNull.Value
            ElseIf _ent.Properties()(_p.Key).DataType.ToString().ToLower() = "system.guid" Then
              _ent(_p.Key) = Guid.Parse(_p.Value.ToString())
            ElseIf _ent.Properties()(_p.Key).DataType.ToString().ToLower() = "system.timespan" Then
              Dim tspan As TimeSpan
              If Not TimeSpan.TryParse(_p.Value.ToString(), tspan) Then
                Throw New LocalizedException("Invalid TimeSpan format", LocalizedException.SeverityTypes.Err, Nothing)
              Else
                _ent(_p.Key) = TimeSpan.Parse(_p.Value.ToString(), System.Globalization.CultureInfo.InvariantCulture)
              End If
            ElseIf _ent.Properties()(_p.Key).DataType.ToString().ToLower().Contains("datetime") Then
              Dim _date As Date = CDate(_p.Value.ToString().Replace("Z", Constants.cEmptyString))
              _ent(_p.Key) = Convert.ChangeType(_date, Type.GetType(_ent.Properties()(_p.Key).DataType), System.Globalization.CultureInfo.InvariantCulture)
            Else
              _ent(_p.Key) = Convert.ChangeType(_p.Value, Type.GetType(_ent.Properties()(_p.Key).DataType), System.Globalization.CultureInfo.InvariantCulture)
            End If
          End If
        Next

        ' The update permission check follows the assignments. A False result from Update(True)
        ' throws the entity's LastException.
        If _ent.CanUpdate Then
          If _ent.Update(True) Then
            ' Returns the saved properties and the key where string, which may differ from the
            ' incoming where if key fields were edited.
            Return New EntityHelper() With {.Properties = _ent.BasicProperties(Constants.cEmptyString, True), .ObjectWhere = _ent.KeyWhereString, .ObjectName = _ent.Name, .JSCode = _ent.LastReturnValues.JSCode, .WarningMessage = _ent.LastReturnValues.WarningMessage}
          Else
            Throw _ent.LastException
          End If


        Else
          Throw New InvalidOperationException("You do not have permission to perform this action.")

        End If

      Catch ex As Exception
        ' Logs with the original where clause the client sent, not the entity's current key.
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController", objectName, objectWhere, c_connId, "Error editing object", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Throw ex

      End Try

    End Function


    '   FOR DELETE - Called from Catalog or the form.

    <Compress>
    <BlacklistCheck>
    Public Function Delete(ByVal ObjectName As String, ByVal ObjectWhere As String) As ActionResult

      Try
        ' The configured IsCollection flag of ObjectName decides between a multi-row delete and a
        ' single-record delete. Both helpers log their own errors and rethrow to this catch.
        If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
          Return Json(EntityController.DeleteCollection(ObjectName, ObjectWhere))

        Else
          Return Json(EntityController.DeleteEntity(ObjectName, ObjectWhere))

        End If

      Catch ex As Exception
        Return Json(AjaxError.AjaxException("There was an error deleting the items.", ex, Response))

      End Try


    End Function

    ''' <summary>
    ''' Loads the record by objectWhere, checks CanDelete and calls Delete(True). A False result
    ''' throws the entity's LastException.
    ''' </summary>
    Friend Shared Function DeleteEntity(objectName As String, objectWhere As String) As EntityHelper

      Dim _ent As EntityObject
      Dim c_connId As String

      c_connId = Constants.cEmptyString
      Try
        _ent = New EntityObject(objectName, objectWhere, GlobalVars.ConfToken)
        c_connId = _ent.Configuration.ConnStringId
        If _ent.CanDelete Then
          If _ent.Delete(True) Then

            ' Only the script and warning are returned, because a deleted record has no properties
            ' left to send back.
            Return New EntityHelper() With {.JSCode = _ent.LastReturnValues.JSCode, .WarningMessage = _ent.LastReturnValues.WarningMessage}

          Else
            Throw _ent.LastException

          End If

        Else
          Throw New InvalidOperationException("You do not have permission to perform this action.")

        End If

      Catch ex As Exception
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController", objectName, objectWhere, c_connId, "Error deleting object", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Throw ex

      End Try

    End Function

    ''' <summary>
    ''' Deletes every row the collection loads for objectWhere in one call.
    ''' </summary>
    Friend Shared Function DeleteCollection(objectName As String, objectWhere As String) As EntityHelper

      Dim _coll As EntityCollection
      Dim c_connId As String
      c_connId = Constants.cEmptyString
      ' This check sits outside the Try, so a blank selection is not logged here. It goes straight
      ' to the Delete action's catch block as a JSON error.
      If Util.IsBlank(objectWhere) Then Throw New InvalidOperationException("No items selected.")
      Try
        _coll = New EntityCollection(objectName, objectWhere, GlobalVars.ConfToken)

        c_connId = _coll.Configuration.ConnStringId
        ' Permission is taken from the configuration of the collection's DefaultChild object
        ' rather than from the collection itself. On failure the DataManager's LastException is
        ' thrown.
        If GlobalVars.ConfToken.ObjectsConfiguration(_coll.Configuration.DefaultChild).CanDelete Then
          If _coll.Delete(False) Then
            ' An empty helper signals success; no script or warning is passed back for collection
            ' deletes.
            Return New EntityHelper

          Else
            Throw _coll.DataManager.LastException

          End If

        Else
          Throw New InvalidOperationException("You do not have permission to perform this action.")

        End If

      Catch ex As Exception
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     objectName, objectWhere, c_connId, "Error deleting object", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                                     Constants.cEmptyString)
        Throw ex

      End Try

    End Function

#End Region

#Region "Views"


    <Compress>
    <BlacklistCheck>
    Public Function GetProcesses(ByVal ObjectName As String, ByVal ObjectWhere As String, Options As String) As ActionResult

      Dim c_connId As String = Constants.cEmptyString
      Dim _obj As IEntity
      Dim _nodes As NavigationNodes

      Try

        ' Both branches produce an IEntity, so the NavigationNode calls below work the same for
        ' single records and collections.
        If Not GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
          _obj = New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)

        Else
          _obj = New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)

        End If

        c_connId = _obj.Configuration.ConnStringId

        _nodes = New NavigationNodes
        ' A blank Options adds four nodes in the order New, Edit, Delete, FlxObject. "new", "edit"
        ' or "delete" (case-insensitive) adds only that node. Any other value returns an empty
        ' list.
        If Util.IsBlank(Options) Then
          _nodes.Add(_obj.NavigationNode(eNodeType.NewMaintForm))
          _nodes.Add(_obj.NavigationNode(eNodeType.EditMaintForm))
          _nodes.Add(_obj.NavigationNode(eNodeType.DeleteMaintForm))
          _nodes.Add(_obj.NavigationNode(eNodeType.FlxObject))
        ElseIf Options.ToLower() = "new" Then
          _nodes.Add(_obj.NavigationNode(eNodeType.NewMaintForm))
        ElseIf Options.ToLower() = "edit" Then
          _nodes.Add(_obj.NavigationNode(eNodeType.EditMaintForm))
        ElseIf Options.ToLower() = "delete" Then
          _nodes.Add(_obj.NavigationNode(eNodeType.DeleteMaintForm))
        End If

        Return Json(_nodes)

      Catch ex As Exception
        ' Unlike the CRUD actions, this action logs the error itself before returning the JSON
        ' error.
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     ObjectName, ObjectWhere, c_connId, "Error getting navigation nodes", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                                     Constants.cEmptyString)
        Return Json(AjaxError.AjaxException("There was an error getting the processes.", ex, Response))

      End Try

    End Function


    '   Returns the paged data of a form view.
    <Compress>
    <BlacklistCheck>
    Public Function GetView(ByVal ObjectName As String, ByVal ObjectWhere As String, ViewName As String, Page As String, PageSize As String,
                            Filter As String, OrderBy As String, Optional WithDescrips As Boolean = False) As ActionResult

      Dim c_connId As String = Constants.cEmptyString
      Dim _dt As DataTable

      Try
        If ObjectWhere Is Nothing Then
          ObjectWhere = Constants.cEmptyString
        End If
        ' Defaults: Page "0", PageSize 5000, empty Filter and OrderBy. Page and PageSize are later
        ' converted with CInt, so non-numeric text throws and comes back as a JSON error.
        If Util.IsBlank(Page) Then
          Page = "0"
        End If

        If Util.IsBlank(PageSize) Then
          PageSize = CN_DEF_PAGE_SIZE.ToString()
        End If

        If Util.IsBlank(Filter) Then
          Filter = Constants.cEmptyString
        End If

        If Util.IsBlank(OrderBy) Then
          OrderBy = Constants.cEmptyString
        End If

        ' Four paths, chosen by whether ViewName is blank and whether the object is configured as
        ' a collection.
        If Util.IsBlank(ViewName) Then
          If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
            Dim _coll As New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)
            ' Paged default data for the collection. WithDescrips is passed through from the
            ' request and defaults to False when omitted.
            _dt = _coll.GetPageData(CInt(Page), CInt(PageSize), Filter, WithDescrips, OrderBy, False)
            c_connId = _coll.Configuration.ConnStringId

            Return Json(OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(_dt, GlobalVars.ConfToken))

          Else
            Dim _ent As New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
            ' Without a view, a single entity returns the whole first table of GetData; Page,
            ' PageSize, Filter and OrderBy are not applied. When IsNew is True an empty list is
            ' returned instead and no view is logged.
            If Not _ent.IsNew Then
              _dt = _ent.GetData.Tables(0)
              c_connId = _ent.Configuration.ConnStringId
              _ent.LogView()

              Return Json(OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(_dt, GlobalVars.ConfToken))

            Else
              Return Json(New List(Of BaseCollection))

            End If
          End If

        Else
          If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
            Dim _coll As New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)
            ' A named view on a collection receives the paging, filter and ordering arguments
            ' directly.
            _dt = _coll.GetDataView(ViewName, CInt(Page), CInt(PageSize), Filter, OrderBy)
            c_connId = _coll.Configuration.ConnStringId

            Return Json(OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(_dt, GlobalVars.ConfToken))

          Else
            Dim _ent As New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
            _dt = _ent.GetDataView(ViewName, CInt(Page), CInt(PageSize), Filter, OrderBy, Constants.cEmptyString, Nothing)
            c_connId = _ent.Configuration.ConnStringId
            ' LogView is called on both single-entity paths after the data is read. The collection
            ' paths do not call it.
            _ent.LogView()

            Return Json(OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(_dt, GlobalVars.ConfToken))

          End If
        End If

      Catch ex As Exception
        ' The connection id is empty if the failure happened before the data was read, because it
        ' is assigned only after each fetch.
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     ObjectName, ObjectWhere, c_connId, "Error loading data", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                                     Constants.cEmptyString)
        Return Json(AjaxError.AjaxException("There was an error loading the data.", ex, Response))

      End Try

    End Function

    <BlacklistCheck>
    <Compress>
    Public Function GetViewCount(ByVal ObjectName As String, ByVal ObjectWhere As String, ViewName As String, Filter As String) As ActionResult
      Dim c_connId As String = Constants.cEmptyString

      Try
        If ObjectWhere Is Nothing Then
          ObjectWhere = Constants.cEmptyString
        End If

        ' ViewName and Filter are passed through unchanged here, with none of the defaulting
        ' GetView applies, so a Nothing filter reaches GetDataViewCount as Nothing.
        If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
          Dim _coll As New EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken)
          c_connId = _coll.Configuration.ConnStringId

          Return Json(_coll.GetDataViewCount(ViewName, Filter))

        Else
          Dim _ent As New EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken)
          c_connId = _ent.Configuration.ConnStringId

          Return Json(_ent.GetDataViewCount(ViewName, Filter))

        End If

      Catch ex As Exception
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     ObjectName, ObjectWhere, c_connId, "Error getting data count", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                                     Constants.cEmptyString)
        Return Json(AjaxError.AjaxException("There was an error getting the data count.", ex, Response))

      End Try

    End Function

#End Region


#Region "Templates"

    <Compress>
    <BlacklistCheck>
    Public Function GetViewColumnsNames(ObjectName As String, ViewName As String) As ActionResult

      Dim _ent As EntityObject

      Try
        ' For a collection, the column names are read from its child object's configuration, so
        ' the entity built below is always a single-record type.
        If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
          ObjectName = (New EntityCollection(ObjectName, GlobalVars.ConfToken)).ChildConfiguration.ObjectName
        End If
        ' A blank entity with no where clause is enough here, since only view metadata is read.
        _ent = New EntityObject(ObjectName, GlobalVars.ConfToken)

        Return Json(_ent.GetViewColumnsNames(ViewName, ""))

      Catch ex As Exception
        ' This action returns the JSON error without logging it.
        Return Json(AjaxError.AjaxException("There was an error loading the data.", ex, Response))

      End Try

    End Function

    <BlacklistCheck>
    <Compress>
    Public Function GetTemplateByType(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal TemplateType As String, Page As String, PageSize As String,
                                      Filter As String, OrderBy As String) As ActionResult

      Try


        ' Validates the inputs, then passes an empty template id so GetTemplate selects the
        ' template by type.
        If Util.IsBlank(ObjectName) Then Throw New LocalizedException("objectName parameter was not provided.", LocalizedException.SeverityTypes.Err, Nothing)
        If Util.IsBlank(TemplateType) Then Throw New LocalizedException("templateType was not provided.", LocalizedException.SeverityTypes.Err, Nothing)

        Return Json(GetTemplate(ObjectName, ObjectWhere, Constants.cEmptyString, TemplateType, Page, PageSize, Filter, OrderBy))

      Catch ex As Exception
        ' No entity was loaded at this level, so the literal "msgErrorGeneric" fills the logger's
        ' connection id slot.
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     ObjectName, ObjectWhere, "msgErrorGeneric", "Error getting template",
                                     GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Return Json(AjaxError.AjaxException("There was an error getting the data for the template.", ex, Response))

      End Try

    End Function

    <BlacklistCheck>
    <Compress>
    Public Function GetTemplateById(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal TemplateId As String, Page As String, PageSize As String,
                                    Filter As String, OrderBy As String) As ActionResult

      Try
        If Util.IsBlank(ObjectName) Then Throw New LocalizedException("objectName parameter was not provided.", LocalizedException.SeverityTypes.Err, Nothing)
        If Util.IsBlank(TemplateId) Then Throw New LocalizedException("templateId was not provided.", LocalizedException.SeverityTypes.Err, Nothing)

        ' Passes an empty template type, so GetTemplate selects by id instead.
        Return Json(GetTemplate(ObjectName, ObjectWhere, TemplateId, Constants.cEmptyString, Page, PageSize, Filter, OrderBy))

      Catch ex As Exception
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController",
                                     ObjectName, ObjectWhere, "msgErrorGeneric", "Error getting template",
                                     GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Return Json(AjaxError.AjaxException("There was an error getting the data for the template.", ex, Response))

      End Try

    End Function

    '   Returns the object Template and data.
    Private Function GetTemplate(ByVal objectName As String, ByVal objectWhere As String, ByVal templateId As String, ByVal templateType As String,
                                 Page As String, PageSize As String, Filter As String, OrderBy As String) As TemplateHelper

      ' Both start as Nothing because only one of them is created, depending on IsCollection, and
      ' the Finally block clears both.
      Dim _coll As EntityCollection = Nothing
      Dim _ent As EntityObject = Nothing
      Dim _template As Settings.Template
      Dim _useColl As Boolean

      Try
        If Util.IsBlank(objectName) Then Throw New LocalizedException("objectName parameter was not provided.", LocalizedException.SeverityTypes.Err, Nothing)

        ' The same defaults as GetView: page 0, page size 5000, empty filter and ordering.
        If objectWhere Is Nothing Then objectWhere = Constants.cEmptyString
        If Util.IsBlank(Page) Then Page = "0"
        If Util.IsBlank(PageSize) Then
          PageSize = CN_DEF_PAGE_SIZE.ToString()
        End If
        If Util.IsBlank(Filter) Then Filter = Constants.cEmptyString
        If Util.IsBlank(OrderBy) Then OrderBy = Constants.cEmptyString

        _useColl = False
        If GlobalVars.ConfToken.ObjectsConfiguration(objectName).IsCollection Then
          _coll = New EntityCollection(objectName, objectWhere, GlobalVars.ConfToken)
          _useColl = True
          ' Without an id, the first entry of GetTemplateList(templateType).Values is used; with
          ' an id, that template is fetched directly.
          If Util.IsBlank(templateId) Then
            _template = _coll.GetTemplateList(templateType).Values(0)
          Else
            _template = _coll.GetTemplate(templateId)
          End If

        Else
          _ent = New EntityObject(objectName, objectWhere, GlobalVars.ConfToken)
          ' On the single-entity path, CanView is checked before any template or data is read.
          If Not _ent.CanView Then
            Throw New InvalidOperationException("You do not have permission to perform this action.")
          End If

          If Util.IsBlank(templateId) Then
            _template = _ent.GetTemplateList(templateType).Values(0)
          Else
            _template = _ent.GetTemplate(templateId)
          End If
        End If

        Dim dt As DataTable
        ' Data source: a collection whose template has no DataViewName uses GetPageData with
        ' WithDescrips False, and one with a DataViewName uses that view. An entity with a view
        ' uses GetDataView. An entity without a view returns GetData's first table, with no paging
        ' applied.
        If _useColl Then
          If Util.IsBlank(_template.DataViewName) Then
            dt = _coll.GetPageData(CInt(Page), CInt(PageSize), Filter, False, OrderBy, False)
          Else
            dt = _coll.GetDataView(_template.DataViewName, CInt(Page), CInt(PageSize), Filter, OrderBy)
          End If

        Else
          If Not Util.IsBlank(_template.DataViewName) Then
            dt = _ent.GetDataView(_template.DataViewName, CInt(Page), CInt(PageSize), Filter, OrderBy, Constants.cEmptyString, Nothing)
          Else
            dt = _ent.GetData.Tables(0)
          End If

        End If

        ' Rows are converted to a list first, then SetTableDataKeys is applied using objectName
        ' with False.
        Return New TemplateHelper() With {.Template = _template, .TemplateData = OBRIVIA.UI.List.SetTableDataKeys(OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken), objectName, False)}

      Catch ex As Exception
        ' Every failure, including the permission and missing-parameter errors, is wrapped in a
        ' LocalizedException with a generic message and the original as its inner exception. The
        ' calling actions log it and return it as JSON.
        Throw New LocalizedException(ex, "There was an error loading the template data.", LocalizedException.SeverityTypes.Err, Nothing)

      Finally
        ' Runs after the return value has been built, so clearing these locals does not affect the
        ' TemplateHelper that was returned.
        _coll = Nothing
        _ent = Nothing
        _template = Nothing

      End Try

    End Function

#End Region

    ''' <summary>
    ''' For a collection, the basic configuration of its DefaultChild object is returned instead of
    ''' the collection's own. Unlike the other actions, this one carries no Compress or
    ''' BlacklistCheck attribute.
    ''' </summary>
    Public Function getConfig(ObjectName As String) As ActionResult

      Try
        If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
          ObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
        End If

        Return Json(GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).getObjBasicConfig())

      Catch ex As Exception
        Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Err, "EntityController", ObjectName, Constants.cEmptyString, "msgErrorGeneric", "There was an error getting the object configuration.",
                                     GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, Constants.cEmptyString)
        Return Json(AjaxError.AjaxException("There was an error processing the request.", ex, Response))

      End Try

    End Function

  End Class
End Namespace
