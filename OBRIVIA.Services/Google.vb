' Reads and writes a user's contacts and calendar events on a remote REST service, using access
' tokens kept in the database for each user and token type. Each public operation first calls
' ReadToken. ReadToken checks that the caller may act for the user, loads the token with its
' expiry and refresh token, and renews and saves the token if it has expired. Only then are
' headers and parameters built and sent through APIActions. Outgoing lists are turned into one
' batch body by GetContactBody (with GetSectionContactXML for each section) or by GetEventBody,
' and calendar calls first resolve a calendar id through GetCalendarId, which caches that id in
' the database. Results go back through the ByRef ProcessHelper: Success, LastException, and for
' reads a JSCode string that wraps the returned data.
Imports RestSharp
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports Newtonsoft.Json
Imports OBRIVIA.Processing
Imports OBRIVIA.Configuration
Imports OBRIVIA.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports OBRIVIA.Localization
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects
Imports App.Resources

''' <summary>
''' Every member is Shared and the class has no fields, so calls never share state; the two methods
''' that open a DataManager close it in their own Finally block.
''' </summary>
Public Class Google

    ''' <summary>
    ''' Name/value pair that APIActions adds as one request header; ParamApi below has the same
    ''' shape for request parameters, and APIActions sends a few parameter names as the body.
    ''' </summary>
    Public Class HeaderApi
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class ParamApi
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' Builds the consent address for Service and returns it in Ret.JSCode once a request to that
    ''' address answers OK. The token is looked up under type CASE_ay joined to Service, and userId
    ''' is Nothing, so ReadToken uses the current user. The return value and Ret.Success agree on
    ''' every path.
    ''' </summary>
    Public Shared Function GetConsent(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, Service As String) As Boolean

        ' These two settings are read with the same keys that ReadToken reads as its consumer key
        ' and consumer secret.
        Dim _baseAddress As String = Config.AppSettings(StringTable.CASE_aX).Value
        Dim _client_id As String = Config.AppSettings(StringTable.CASE_ax).Value

        ' The redirect address is the application's full path plus a fixed suffix, so it follows
        ' wherever the app is deployed.
        Dim _redirect_uri As String = Ret.ConfToken.AppFullPath & StringTable.CASE_aY

        Dim ErrorMsg As String = StringTable.CASE_i

        Try

            Dim headers As New List(Of HeaderApi)
            Dim aHeader As HeaderApi
            Dim params As New List(Of ParamApi)
            Dim response As IRestResponse
            Dim State As String = StringTable.CASE_i
            Dim Prompt As String = StringTable.CASE_i

            ' Arguments go in ReadToken's order, so State receives the error text and ErrorMsg
            ' receives the token. The block below therefore runs only when Util.IsBlank finds the
            ' returned token blank. Otherwise nothing is requested and the method still returns
            ' True.
            ReadToken(StringTable.CASE_ay & Service, Nothing, State, ErrorMsg, Ret.ConfToken)

            If Util.IsBlank(ErrorMsg) Then
                ' Any other Service leaves Prompt at its initial value. These are the same two
                ' values that ReadToken stores under CASE_CJ for token types CASE_Bf and CASE_bK
                ' respectively.
                If Service = StringTable.CASE_aZ Then
                    Prompt = StringTable.CASE_az
                ElseIf Service = StringTable.CASE_BA Then
                    Prompt = StringTable.CASE_Ba
                End If

                aHeader = New HeaderApi With {.Name = StringTable.CASE_BB, .Value = StringTable.CASE_Bb}
                headers.Add(aHeader)

                Dim consentUrl As String = ""

                consentUrl = String.Format(StringTable.CASE_BC, _baseAddress, _redirect_uri, StringTable.CASE_Bc, Prompt, StringTable.CASE_BD, StringTable.CASE_Bd)

                ' Sent with the CASE_BE method value and no parameters; only the returned status
                ' code is used.
                response = APIActions(consentUrl, headers, params, StringTable.CASE_BE)

                If response.StatusCode = Net.HttpStatusCode.OK Then
                    ' On OK the address is placed between two fixed fragments as script for the
                    ' caller; on any other status, RestSharp's ErrorMessage becomes the exception
                    ' text.
                    Ret.JSCode = StringTable.CASE_Be & consentUrl & StringTable.CASE_BF
                Else
                    Ret.Success = False
                    Ret.LastException = New ArgumentException(response.ErrorMessage)
                    Return False
                End If
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception

            ' Exceptions from building or sending the request end here as a failed Ret instead of
            ' reaching the caller.
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

#Region "Contacts"
    ''' <summary>
    ''' Fetches the user's contacts as XML and returns them to the caller as script in Ret.JSCode,
    ''' while response receives the raw IRestResponse. A userId of Nothing means the current user,
    ''' because ReadToken substitutes that user.
    ''' </summary>
    Public Shared Function GetGoogleContacts(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, Optional ByRef response As Object = Nothing, Optional userId As Object = Nothing) As Boolean

        Dim Token As String = StringTable.CASE_i

        Dim ErrorMsg As String = StringTable.CASE_i

        Dim headers As New List(Of HeaderApi)
        Dim objHeader As HeaderApi
        Dim params As New List(Of ParamApi)

        Try
            ' CASE_Bf is the token type shared with SendContactsToGoogleApi; when ReadToken renews
            ' a token of this type it records scope CASE_az.
            If ReadToken(StringTable.CASE_Bf, userId, ErrorMsg, Token, Ret.ConfToken) Then

                'Auth Settings	
                objHeader = New HeaderApi With {.Name = StringTable.CASE_BG, .Value = String.Format(StringTable.CASE_Bg, Token)}
                headers.Add(objHeader)

                response = APIActions(StringTable.CASE_BH, headers, params, StringTable.CASE_BE)
                Dim xmlDoc As New Xml.XmlDocument()
                ' LoadXml throws XmlException when the reply is not XML, and the catch below turns
                ' that into a failed Ret.
                xmlDoc.LoadXml(response.Content)

                ' The XML becomes JSON text, which is parsed, printed indented by ToString, and
                ' then serialized again as a string. For example, <a>1</a> ends up as the literal
                ' "{\r\n  \"a\": \"1\"\r\n}", which the client must parse a second time.
                Ret.JSCode = StringTable.CASE_BI & JsonConvert.SerializeObject(JsonConvert.DeserializeObject(JsonConvert.SerializeXmlNode(xmlDoc)).ToString) & StringTable.CASE_Bi
            Else
                ' ReadToken's translated message becomes the exception text.
                Ret.Success = False
                Ret.LastException = New LocalizedException(ErrorMsg)
                Return False
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends the contacts, or their deletions when isdelete is True, as one POSTed batch body. The
    ''' XML reply is returned through response as a parsed JSON object. An empty list is refused
    ''' before any token lookup.
    ''' </summary>
    Public Shared Function SendContactsToGoogleApi(Contacts As List(Of GoogleResourceTypes.GoogleContact), ByRef Ret As ProcessManager.ProcessHelper, userId As String, ByRef response As Object, Optional isdelete As Boolean = False) As Boolean

        Dim Token As String = StringTable.CASE_i

        Dim ErrorMsg As String = StringTable.CASE_i

        Dim headers As New List(Of HeaderApi)
        Dim objHeader As HeaderApi
        Dim params As New List(Of ParamApi)
        Dim objParam As ParamApi

        Try
            ' Throwing here lands in the catch, so an empty list gives False with an
            ' ArgumentException in Ret and no call to the service.
            If Contacts.Count = 0 Then
                Throw New ArgumentException(StringTable.CASE_BJ)
            End If

            If ReadToken(StringTable.CASE_Bf, userId, ErrorMsg, Token, Ret.ConfToken) Then

                ' CASE_Bj is used twice, as this header's value and as the name of the body
                ' parameter below. RestSharp takes a RequestBody parameter's name as the body's
                ' content type, so the two stay in step.
                objHeader = New HeaderApi With {.Name = StringTable.CASE_BB, .Value = StringTable.CASE_Bj}
                headers.Add(objHeader)

                objHeader = New HeaderApi With {.Name = StringTable.CASE_BG, .Value = String.Format(StringTable.CASE_Bg, Token)}
                headers.Add(objHeader)

                objHeader = New HeaderApi With {.Name = StringTable.CASE_BK, .Value = StringTable.CASE_Bk}
                headers.Add(objHeader)

                ' GetContactBody builds the whole batch text, and APIActions sends it as the raw
                ' body because CASE_Bj is one of the names it routes there.
                objParam = New ParamApi With {.Name = StringTable.CASE_Bj, .Value = GetContactBody(Contacts, isdelete)}
                params.Add(objParam)

                ' Held in an Object local, so .Content below is late-bound.
                Dim response1 As Object = APIActions(StringTable.CASE_BL, headers, params, StringTable.CASE_Bl)

                Dim xmlDoc As New Xml.XmlDocument()
                xmlDoc.LoadXml(response1.Content)

                ' response receives the parsed JSON of the XML reply, not the IRestResponse that
                ' GetGoogleContacts returns.
                response = JsonConvert.DeserializeObject(JsonConvert.SerializeXmlNode(xmlDoc))

            Else
                Ret.Success = False
                Ret.LastException = New LocalizedException(ErrorMsg)
                Return False
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Concatenates one batch entry per contact, in list order and skipping none, between the fixed
    ''' opening CASE_BM and the closing CASE_bj. Each entry is a delete, a create or an update.
    ''' </summary>
    Public Shared Function GetContactBody(Contacts As List(Of GoogleResourceTypes.GoogleContact), Optional deleteContact As Boolean = False)

        Dim Body As String = StringTable.CASE_BM
        Dim content As String = StringTable.CASE_i

        For Each objContact As GoogleResourceTypes.GoogleContact In Contacts

            ' A delete needs both the flag and an id. A contact with no id while deleteContact is
            ' True falls to the Else branch and, because it has no id, is written as a create
            ' entry.
            If deleteContact And Not Util.IsBlank(objContact.id) Then
                Body += String.Format(StringTable.CASE_Bm, objContact.id)
            Else
                ' Each section is built by GetSectionContactXML from the named properties and
                ' labels of that part of the contact, then wrapped with CASE_BN. A blank section
                ' still goes through the wrapper, holding whatever GetSectionContactXML returns
                ' for it. Both emails share one list, and so do both phone numbers.
                content = String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.name, StringTable.CASE_Bn, New List(Of String), New List(Of String) From {StringTable.CASE_BO, StringTable.CASE_Bo, StringTable.CASE_BP, StringTable.CASE_Bp, StringTable.CASE_BQ, StringTable.CASE_Bq}))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.email1, StringTable.CASE_BR, New List(Of String) From {StringTable.CASE_Br, StringTable.CASE_BS, StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_Bt}, New List(Of String)))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.email2, StringTable.CASE_BR, New List(Of String) From {StringTable.CASE_Br, StringTable.CASE_BS, StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_Bt}, New List(Of String)))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.extendedProperty, StringTable.CASE_BU, New List(Of String) From {StringTable.CASE_Bn, StringTable.CASE_Bu, StringTable.CASE_BV}, New List(Of String)))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.im, StringTable.CASE_Bv, New List(Of String) From {StringTable.CASE_Br, StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_BW, StringTable.CASE_Bt}, New List(Of String)))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.organization, StringTable.CASE_Bw, New List(Of String) From {StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_Bt}, New List(Of String) From {StringTable.CASE_BX, StringTable.CASE_Bx, StringTable.CASE_BY, StringTable.CASE_By, StringTable.CASE_BZ, StringTable.CASE_Bz}))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.phoneNumber1, StringTable.CASE_bA, New List(Of String) From {StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_ba, StringTable.CASE_Bt}, New List(Of String)))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.phoneNumber2, StringTable.CASE_bA, New List(Of String) From {StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_ba, StringTable.CASE_Bt}, New List(Of String)))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.structuredPostalAddress, StringTable.CASE_bB, New List(Of String) From {StringTable.CASE_bb, StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_bC, StringTable.CASE_Bt}, New List(Of String) From {StringTable.CASE_bc, StringTable.CASE_bD, StringTable.CASE_bd, StringTable.CASE_bE, StringTable.CASE_be, StringTable.CASE_bF, StringTable.CASE_bf, StringTable.CASE_bG, StringTable.CASE_bg, StringTable.CASE_bH, StringTable.CASE_bh}))
                content += String.Format(StringTable.CASE_BN, GetSectionContactXML(objContact.where, StringTable.CASE_Bz, New List(Of String) From {StringTable.CASE_Bs, StringTable.CASE_BT, StringTable.CASE_bI}, New List(Of String)))

                ' With no id the contact is new, and the entry carries category scheme and term,
                ' title, content and sections; with an id, only the id and sections are written.
                If Util.IsBlank(objContact.id) Then
                    ' category is tested with Util.IsBlank before scheme and term are read, so a
                    ' missing category gives CASE_i for both.
                    Body += String.Format(StringTable.CASE_bi, If(Not Util.IsBlank(objContact.category), objContact.category.scheme, StringTable.CASE_i), If(Not Util.IsBlank(objContact.category), objContact.category.term, StringTable.CASE_i), objContact.title, objContact.content, content)
                Else
                    Body += String.Format(StringTable.CASE_bJ, objContact.id, content)
                End If

            End If
        Next

        Body += StringTable.CASE_bj

        Return Body
    End Function
#End Region

#Region "Calendar"
    ''' <summary>
    ''' Reads the events of the user's calendar and passes the reply text to the caller as a JSON
    ''' string literal in Ret.JSCode; response receives the IRestResponse.
    ''' </summary>
    Public Shared Function GetGoogleCalendar(Entity As EntityObject, ByRef Ret As ProcessManager.ProcessHelper, Optional ByRef response As Object = Nothing, Optional userId As Object = Nothing) As Boolean

        Dim Token As String = StringTable.CASE_i

        Dim ErrorMsg As String = StringTable.CASE_i

        Dim headers As New List(Of HeaderApi)
        Dim objHeader As HeaderApi
        Dim params As New List(Of ParamApi)

        Try
            ' ReadToken runs here and again inside GetCalendarId with the same type and user. If
            ' this call renews and saves the token, the second call reads the saved expiry instead
            ' of the old one.
            If ReadToken(StringTable.CASE_bK, userId, ErrorMsg, Token, Ret.ConfToken) Then
                ' ReadToken takes userId ByVal and substitutes the current user only in its own
                ' copy, so the default must be applied again here before GetCalendarId.
                If Util.IsBlank(userId) Then
                    userId = Ret.ConfToken.UserSecurity.UserId
                End If

                ' On failure GetCalendarId has already set Ret.Success and Ret.LastException, so
                ' returning False passes its error through unchanged.
                Dim CalendarId As String = StringTable.CASE_i

                'Obtiene el calendario ID asociado al usuario actual
                If Not GetCalendarId(userId, Ret, CalendarId) Then Return False

                'Auth Settings	
                objHeader = New HeaderApi With {.Name = StringTable.CASE_BG, .Value = String.Format(StringTable.CASE_Bg, Token)}
                headers.Add(objHeader)

                response = APIActions(String.Format(StringTable.CASE_bk, CalendarId), headers, params, StringTable.CASE_BE)

                ' Serializing a string yields a quoted, escaped literal, so the script gets the
                ' reply as one string: {"a":1} becomes "{\"a\":1}".
                Ret.JSCode = StringTable.CASE_bL & JsonConvert.SerializeObject(response.Content) & StringTable.CASE_Bi
            Else
                Ret.Success = False
                Ret.LastException = New LocalizedException(ErrorMsg)
                Return False
            End If



            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resolves the calendar id for userId from the database through query CASE_bm. If none is
    ''' stored, it takes the id from the service's calendar list and saves it with CASE_bQ, so later
    ''' calls use the stored value.
    ''' </summary>
    Public Shared Function GetCalendarId(userId As String, ByRef Ret As ProcessManager.ProcessHelper, ByRef calendarId As String) As Boolean
        ' Both DataManager objects are closed in Finally, whatever path is taken.
        Dim Data As New DataManager(StringTable.CASE_C, False)
        Dim Config As New DataManager(StringTable.CASE_bl, False)

        Dim headers As New List(Of HeaderApi)
        Dim params As New List(Of ParamApi)
        Dim response As Object
        Dim responseData As Object

        Dim Token As String = StringTable.CASE_i
        Dim ErrorMsg As String = StringTable.CASE_i

        Try

            ' The token is read before the database lookup, so a missing or unusable token fails
            ' the call even when an id is stored.
            If ReadToken(StringTable.CASE_bK, userId, ErrorMsg, Token, Ret.ConfToken) Then
                Dim Pars As New List(Of DbParameter)
                Pars.Add(New SqlParameter(StringTable.CASE_bM, SqlDbType.NVarChar, 128) With {.Value = userId})

                Dim responseToken As Object = Data.GetValue(StringTable.CASE_bm, Pars)
                If Not Util.IsBlank(responseToken) Then
                    calendarId = responseToken
                Else
                    Dim objHeader As New HeaderApi With {.Name = StringTable.CASE_BG, .Value = String.Format(StringTable.CASE_Bg, Token)}
                    headers.Add(objHeader)

                    response = APIActions(StringTable.CASE_bN, headers, params, StringTable.CASE_BE)

                    responseData = JsonConvert.DeserializeObject(response.Content)

                    ' Entries are scanned in reply order, and the first whose CASE_bO field equals
                    ' CASE_bo wins. If the reply has no CASE_bn element, the late-bound For Each
                    ' gets Nothing and throws, and the catch reports it.
                    For Each item In responseData(StringTable.CASE_bn)
                        If item(StringTable.CASE_bO) = StringTable.CASE_bo Then
                            calendarId = item(StringTable.CASE_bP).ToString()
                            Exit For
                        End If
                    Next

                    ' The id is saved even when no entry matched; in that case it is the value the
                    ' caller passed in.
                    Dim calendarParams As New List(Of DbParameter)
                    calendarParams.Add(New SqlParameter(StringTable.CASE_bp, SqlDbType.NVarChar, 255) With {.Value = calendarId})
                    calendarParams.Add(New SqlParameter(StringTable.CASE_bM, SqlDbType.NVarChar, 128) With {.Value = userId})

                    Data.ExecuteSql(StringTable.CASE_bQ, calendarParams)
                End If
            Else
                Ret.Success = False
                Ret.LastException = New LocalizedException(ErrorMsg)
                Return False
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        Finally
            If Data IsNot Nothing Then
                Data.Close()
            End If
            If Config IsNot Nothing Then
                Config.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends the events as one POSTed batch to the user's calendar, creating, updating or deleting
    ''' each. response receives the reply body text; unlike in SendContactsToGoogleApi, the reply is
    ''' not parsed.
    ''' </summary>
    Public Shared Function SendEventsToGoogleApi(Events As List(Of GoogleResourceTypes.GoogleEvent), ByRef Ret As ProcessManager.ProcessHelper, userId As String, ByRef response As Object, Optional isdelete As Boolean = False) As Boolean

        Dim Token As String = StringTable.CASE_i

        Dim ErrorMsg As String = StringTable.CASE_i

        Dim headers As New List(Of HeaderApi)
        Dim objHeader As HeaderApi
        Dim params As New List(Of ParamApi)

        Try
            If Events.Count = 0 Then
                Throw New ArgumentException(StringTable.CASE_bq)
            End If

            If ReadToken(StringTable.CASE_bK, userId, ErrorMsg, Token, Ret.ConfToken) Then
                Dim CalendarId As String = StringTable.CASE_i

                ' The calendar id is needed in each batch part and in the address the batch is
                ' posted to.
                If Not GetCalendarId(userId, Ret, CalendarId) Then Return False

                ' CASE_bR is both this header's value and the body parameter's name, which
                ' RestSharp uses as the body's content type.
                objHeader = New HeaderApi With {.Name = StringTable.CASE_BB, .Value = StringTable.CASE_bR}
                headers.Add(objHeader)

                objHeader = New HeaderApi With {.Name = StringTable.CASE_BG, .Value = String.Format(StringTable.CASE_Bg, Token)}
                headers.Add(objHeader)

                objHeader = New HeaderApi With {.Name = StringTable.CASE_br, .Value = StringTable.CASE_bS}
                headers.Add(objHeader)

                Dim objParam As New ParamApi With {.Name = StringTable.CASE_bR, .Value = GetEventBody(Events, CalendarId, isdelete)}
                params.Add(objParam)

                ' .Content is taken at once, so response holds the reply text rather than the
                ' response object.
                response = APIActions(String.Format(StringTable.CASE_bs, CalendarId), headers, params, StringTable.CASE_Bl).Content
            Else
                Ret.Success = False
                Ret.LastException = New LocalizedException(ErrorMsg)
                Return False
            End If

            Ret.Success = True
            Return True
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For each event, writes a part made of CASE_bT, a header numbered by index with the calendar
    ''' id, a delete, create or update request, and CASE_bU; the whole ends with CASE_bx. The
    ''' caller's event objects are changed in place, because their start and end times are
    ''' rewritten.
    ''' </summary>
    Public Shared Function GetEventBody(Events As List(Of GoogleResourceTypes.GoogleEvent), calendarId As String, Optional deleteEvent As Boolean = False)

        Dim Body As String = StringTable.CASE_i
        ' index starts at 1 and rises for every event, deletes included, so three events give
        ' parts 1, 2 and 3 in list order.
        Dim index As Integer = 1

        ' Ignore leaves Nothing properties out of the JSON, which keeps IdFlx, cleared below, and
        ' any unset fields out of the request.
        Dim jsonSetting As New JsonSerializerSettings
        jsonSetting.NullValueHandling = NullValueHandling.Ignore

        For Each objEvent As GoogleResourceTypes.GoogleEvent In Events

            ' As with contacts, the delete flag without an id does not delete; such an event is
            ' sent as a create.
            If (deleteEvent And Not Util.IsBlank(objEvent.id)) Then
                Body += StringTable.CASE_bT & String.Format(StringTable.CASE_bt, index, calendarId) & StringTable.CASE_bU & String.Format(StringTable.CASE_bu, calendarId, objEvent.id) & StringTable.CASE_bU
            Else
                ' Date.Parse reads the text with the current culture and throws FormatException on
                ' text it cannot read, which SendEventsToGoogleApi's catch turns into a failed
                ' Ret.
                objEvent.start.dateTime = Date.Parse(objEvent.start.dateTime).ToString(StringTable.CASE_bV)
                objEvent.end.dateTime = Date.Parse(objEvent.end.dateTime).ToString(StringTable.CASE_bV)

                ' IdFlx is cleared on the object Clone returns, and that object is the one
                ' serialized.
                Dim objEventAux As GoogleResourceTypes.GoogleEvent = objEvent.Clone
                objEventAux.IdFlx = Nothing

                Dim eventJson As String = JsonConvert.SerializeObject(objEventAux, jsonSetting)
                ' With no id, a create request is addressed by calendar only, with the JSON after
                ' CASE_bW; with an id, an update request is addressed by calendar and event id,
                ' with the JSON after CASE_bX.
                If Util.IsBlank(objEvent.id) Then
                    Body += StringTable.CASE_bT & String.Format(StringTable.CASE_bt, index, calendarId) & StringTable.CASE_bU & String.Format(StringTable.CASE_bv, calendarId) & StringTable.CASE_bW & String.Format(StringTable.CASE_BN, eventJson) & StringTable.CASE_bU
                Else
                    Body += StringTable.CASE_bT & String.Format(StringTable.CASE_bt, index, calendarId) & StringTable.CASE_bU & String.Format(StringTable.CASE_bw, calendarId, objEvent.id) & StringTable.CASE_bX & String.Format(StringTable.CASE_BN, eventJson) & StringTable.CASE_bU
                End If
            End If

            index += 1
        Next

        Body += StringTable.CASE_bx

        Return Body

    End Function

#End Region

    ''' <summary>
    ''' Replaces every CASE_bY in content with CASE_aA; GetSectionContactXML passes every property
    ''' and label value through this before placing it in a template.
    ''' </summary>
    Public Shared Function GetFormatXML(content As String) As String
        Return content.Replace(StringTable.CASE_bY, StringTable.CASE_aA)
    End Function

    ''' <summary>
    ''' Each name in properties becomes a CASE_by fragment of name and value, and each name in
    ''' labels becomes a CASE_bZ fragment with the label as both first and third argument. The
    ''' result is wrapped by CASE_bz with section likewise as first and last argument, and a blank
    ''' section gives CASE_i.
    ''' </summary>
    Public Shared Function GetSectionContactXML(contactSection As Object, section As String, properties As List(Of String), labels As List(Of String)) As String

        Dim XMLSection As String = StringTable.CASE_i
        Dim content As String = StringTable.CASE_i

        If Not Util.IsBlank(contactSection) Then
            ' Serializing and parsing again turns the section, whatever its type, into a Json.NET
            ' token whose fields can be read by name. A name missing from it reads as Nothing, and
            ' its ToString throws into the caller's catch.
            Dim itemSection As Object = JsonConvert.DeserializeObject(JsonConvert.SerializeObject(contactSection))

            For Each prop In properties
                XMLSection += String.Format(StringTable.CASE_by, prop, GetFormatXML(itemSection(prop).ToString()))
            Next

            For Each label In labels
                content += String.Format(StringTable.CASE_bZ, label, GetFormatXML(itemSection(label).ToString()), label)
            Next

            ' For a CASE_bA section the inner text is its CASE_CA field instead of label content;
            ' GetContactBody passes no labels for those sections.
            If section = StringTable.CASE_bA Then
                Return String.Format(StringTable.CASE_bz, section, XMLSection, GetFormatXML(itemSection(StringTable.CASE_CA).ToString()), section)
            Else
                Return String.Format(StringTable.CASE_bz, section, XMLSection, content, section)
            End If
        Else
            Return StringTable.CASE_i
        End If

    End Function

    ''' <summary>
    ''' Sends one request to API_URL and returns RestSharp's response as it is. Transport errors
    ''' appear in the response rather than as exceptions, so callers must inspect it.
    ''' </summary>
    Public Shared Function APIActions(API_URL As String, headers As List(Of HeaderApi), params As List(Of ParamApi), Optional MethodType As String = "GET") As IRestResponse

        Dim objCliente As New RestClient(API_URL)
        Dim objMetodo As New RestRequest()

        ' Only CASE_Bl and CASE_Ca are recognized; any other value, including the "GET" default,
        ' sends a GET.
        If MethodType = StringTable.CASE_Bl Then
            objMetodo.Method = Method.POST
        ElseIf MethodType = StringTable.CASE_Ca Then
            objMetodo.Method = Method.PUT
        Else
            objMetodo.Method = Method.GET
        End If

        For Each objHeader In headers
            objMetodo.AddHeader(objHeader.Name, objHeader.Value)
        Next

        If params.ToString <> StringTable.CASE_CB Then
            For Each objParam In params
                ' Parameters named CASE_Cb, CASE_Bj or CASE_bR go out as the raw body, with the
                ' name serving as content type. Other parameters go into the query string for a
                ' GET or into a form body for a POST.
                If objParam.Name = StringTable.CASE_Cb OrElse objParam.Name = StringTable.CASE_Bj OrElse objParam.Name = StringTable.CASE_bR Then
                    objMetodo.AddParameter(objParam.Name, objParam.Value, ParameterType.RequestBody)
                Else
                    objMetodo.AddParameter(objParam.Name, objParam.Value)
                End If
            Next
        End If

        Return objCliente.Execute(objMetodo)
    End Function

    ''' <summary>
    ''' Returns True with token set for userId and tokenType, first renewing and saving the token if
    ''' its stored expiry has passed. It returns False with a translated errorMsg when access is
    ''' refused, a token is missing, renewal gives nothing or cannot be saved, or anything throws.
    ''' Nothing is thrown to the caller.
    ''' </summary>
    Public Shared Function ReadToken(tokenType As String, userId As Object, ByRef errorMsg As String, ByRef token As String, aConfToken As Configuration.Tokens.ConfToken) As Boolean

        Dim Data As New DataManager(StringTable.CASE_C, False)
        Dim translator As New Localization.Translator

        Try
            ' The consumer key and secret are read on every call, even when no renewal follows.
            Dim consumerKey As String = Config.AppSettings(StringTable.CASE_aX).Value
            Dim consumerSecret As String = Config.AppSettings(StringTable.CASE_ax).Value

            If Util.IsBlank(userId) Then
                userId = aConfToken.UserSecurity.UserId
            End If

            ' A user may read only their own tokens, unless their RoleId equals CASE_CC, in which
            ' case they may read anyone's.
            If (userId = aConfToken.UserSecurity.UserId) OrElse aConfToken.UserSecurity.RoleId = StringTable.CASE_CC Then

                Dim Params As New List(Of DbParameter)

                ' Token, expiry and refresh token come from three queries, each with its own
                ' parameter list, because an SqlParameter can belong to only one collection and
                ' adding it to another would throw.
                Params.Add(New SqlParameter(StringTable.CASE_bM, SqlDbType.NVarChar, 128) With {.Value = userId})
                Params.Add(New SqlParameter(StringTable.CASE_Cc, SqlDbType.NVarChar, 64) With {.Value = tokenType})

                token = Data.GetValue(StringTable.CASE_CD, Params)

                Dim Params1 As New List(Of DbParameter)

                Params1.Add(New SqlParameter(StringTable.CASE_bM, SqlDbType.NVarChar, 128) With {.Value = userId})
                Params1.Add(New SqlParameter(StringTable.CASE_Cc, SqlDbType.NVarChar, 64) With {.Value = tokenType})

                ' The value is assigned straight to a Date, so a stored value that cannot convert
                ' throws into the catch and is reported as CASE_CN.
                Dim expiresIn As Date = Data.GetValue(StringTable.CASE_Cd, Params1)

                Dim Params2 As New List(Of DbParameter)

                Params2.Add(New SqlParameter(StringTable.CASE_bM, SqlDbType.NVarChar, 128) With {.Value = userId})
                Params2.Add(New SqlParameter(StringTable.CASE_Cc, SqlDbType.NVarChar, 64) With {.Value = tokenType})

                Dim refreshToken As Object = Data.GetValue(StringTable.CASE_CE, Params2)

                ' Both values must be present even when the token has not expired; if either is
                ' blank, the call fails with CASE_CM.
                If Not Util.IsBlank(token) AndAlso Not Util.IsBlank(refreshToken) Then
                    ' Compared against local time, so the stored expiry is expected in local time;
                    ' an unexpired token is returned as read.
                    If expiresIn < Global.System.DateTime.Now Then
                        Dim fullClient As New RestClient(StringTable.CASE_Ce)
                        Dim fullRequest As New RestRequest(Method.POST)

                        fullRequest.AddHeader(StringTable.CASE_BB, StringTable.CASE_Bb)
                        ' Renewal posts the consumer key, the refresh token, a grant value and the
                        ' consumer secret, and the grant value reuses CASE_Cf, the refresh token
                        ' parameter's name.
                        fullRequest.AddParameter(StringTable.CASE_CF, consumerKey)
                        fullRequest.AddParameter(StringTable.CASE_Cf, refreshToken)
                        fullRequest.AddParameter(StringTable.CASE_CG, StringTable.CASE_Cf)
                        fullRequest.AddParameter(StringTable.CASE_Cg, consumerSecret)

                        Dim Response As String = fullClient.Execute(fullRequest).Content

                        ' The reply must be a JSON object; other text either throws or yields
                        ' Nothing, and both end in the catch.
                        Dim objResponse As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Response)

                        ' The new access token is saved together with the unchanged refresh token.
                        ' Types other than CASE_Bf and CASE_bK get no scope entry.
                        If objResponse.ContainsKey(StringTable.CASE_CH) Then
                            token = objResponse(StringTable.CASE_CH).ToString()

                            Dim info As New BaseCollection
                            info.Add(StringTable.CASE_F, userId)
                            info.Add(StringTable.CASE_Ch, tokenType)
                            info.Add(StringTable.CASE_CI, objResponse(StringTable.CASE_CH).ToString())
                            info.Add(StringTable.CASE_Ci, refreshToken)

                            If tokenType = StringTable.CASE_Bf Then
                                info.Add(StringTable.CASE_CJ, StringTable.CASE_az)
                            ElseIf tokenType = StringTable.CASE_bK Then
                                info.Add(StringTable.CASE_CJ, StringTable.CASE_Ba)
                            End If
                            ' The expiry is now plus the reply's CASE_CK seconds, so 3600 at
                            ' 10:00:00 gives 11:00:00. A missing CASE_CK throws into the catch,
                            ' and token already holds the new value at that point.
                            info.Add(StringTable.CASE_Cj, DateAdd(DateInterval.Second, CType(objResponse(StringTable.CASE_CK), Double), Global.System.DateTime.Now))

                            ' If the stored procedure reports failure, the call returns False with
                            ' CASE_CL, even though token already holds the renewed value.
                            If Data.ExecuteStored(StringTable.CASE_Ck, info) Then

                            Else
                                errorMsg = translator.Translate(StringTable.CASE_CL, Localization.eTranslation_Areas.Login)
                                Return False
                            End If
                        Else
                            errorMsg = translator.Translate(StringTable.CASE_Cl, Localization.eTranslation_Areas.Login)
                            token = StringTable.CASE_i
                            Return False
                        End If
                    End If

                    Return True
                Else
                    errorMsg = translator.Translate(StringTable.CASE_CM, Localization.eTranslation_Areas.Login)
                    token = StringTable.CASE_i
                    Return False
                End If
            Else
                ' Reached when the access rule above refuses the caller.
                errorMsg = translator.Translate(StringTable.CASE_Cm, Localization.eTranslation_Areas.Login)
                token = StringTable.CASE_i
                Return False
            End If
        Catch ex As Exception
            errorMsg = translator.Translate(StringTable.CASE_CN, Localization.eTranslation_Areas.Login)
            Return False
        Finally
            If Data IsNot Nothing Then
                Data.Close()
            End If
        End Try
    End Function

End Class
