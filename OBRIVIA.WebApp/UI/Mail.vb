Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security
Imports MimeKit
Imports MimeKit.Text
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>The user's mail over IMAP (MailKit), account in mail_accounts; DownloadMails stores headers in mail_headers for GetMailHeaders.</summary>
    Public Class Mail
        ''' <summary>A message's header; its fields are columns of mail_headers.</summary>
        Public Class MailHeader
            ''' <summary>
            ''' Field names must equal mail_headers columns: the same Fields array builds the INSERT
            ''' column list and its values, and fills headers back from rows.
            ''' </summary>
            Public Uid As Long, MessageId, Folder, FromAddress, FromName, ToAddress, Subject As String, MailDate As Date?, Seen As Boolean, Attachments As Integer
        End Class

        ''' <summary>
        ''' What Fetch asks the server for: Header needs the UID, envelope and flags, and the body
        ''' structure gives the attachments and the text or HTML body part.
        ''' </summary>
        Private Const Items As MessageSummaryItems = MessageSummaryItems.UniqueId Or MessageSummaryItems.Envelope Or MessageSummaryItems.Flags Or MessageSummaryItems.BodyStructure
        ''' <summary>
        ''' Public fields of MailHeader, read once and shared by the insert and the read-back.
        ''' </summary>
        Private Shared ReadOnly Fields As Reflection.FieldInfo() = GetType(MailHeader).GetFields()

        ''' <summary>The module's folder and page size, the user's account (no password) and, when the module names an address property, the address of objectName's row objectWhere.</summary>
        Public Shared Function GetMailConfig(moduleName As String, pageName As String, objectName As String, objectWhere As String) As Object
            ' Account throws when the user has none, so the config fails without an account.
            Dim m = ModuleRow(moduleName, objectName), a = Account(Tok().UserSecurity.UserId)
            ' The address is only looked up when the module names an address property and a row
            ' where is given.
            Dim address = If(IsDBNull(m("addressproperty")) OrElse Util.IsBlank(objectWhere), Nothing, Find(objectName, objectWhere)(m("addressproperty").ToString()))
            ' Folder and page size default to INBOX and 50; the account's password is not
            ' returned.
            Return New With {.Title = m("title"), .Folder = If(V(m("folder")), "INBOX"), .PageSize = If(V(m("pagesize")), 50), .MailAddress = address,
                .Account = New With {.Server = a("server"), .Port = a("port"), .Security = a("security"), .UserName = a("username")}}
        End Function

        ''' <summary>Full names of the account's selectable folders, INBOX first.</summary>
        Public Shared Function GetMailFolders() As Object
            Return Run(Tok().UserSecurity.UserId, Function(c) Folders(c).Select(Function(f) f.FullName).ToList())
        End Function

        ''' <summary>Headers of the folder's messages with a UID above uid, at most pageSize, in UID order, narrowed by the filters given (seen: read ones only).</summary>
        Public Shared Function GetMails(uid As Long, pageSize As Integer, folder As String, seen As Boolean, mailAddress As String, subject As String, body As String, mailDateMin As Object, mailDateMax As Object) As Object
            ' Built before connecting, so a bad date fails without opening a session.
            Dim q = Query(seen, mailAddress, subject, body, mailDateMin, mailDateMax)
            Return Run(Tok().UserSecurity.UserId, Function(c)
                ' After gives matching UIDs in ascending order and Take keeps the lowest pageSize,
                ' so paging goes on with the last UID: uid 100, pageSize 2 and matches 101, 105,
                ' 110 give 101 and 105; the next call passes 105.
                Dim f = Open(c, folder, FolderAccess.ReadOnly), ids = After(f, uid, q).Take(pageSize).ToList()
                ' An empty set skips Fetch.
                If ids.Count = 0 Then Return New List(Of MailHeader)
                ' Fetch results are sorted by UID again, as the server need not answer in that
                ' order.
                Return f.Fetch(ids, Items).OrderBy(Function(s) s.UniqueId.Id).Select(Function(s) Header(f, s)).ToList()
            End Function)
        End Function

        ''' <summary>Stores the headers (and text body) of at most pageSize messages of the folder newer than the stored ones; rows of an older UIDVALIDITY go.</summary>
        Public Shared Function DownloadMails(folder As String, pageSize As Integer) As Object
            Dim user = Tok().UserSecurity.UserId
            Return Run(user, Function(c)
                ' UIDs are only valid for one UIDVALIDITY, so it is stored with each header.
                Dim f = Open(c, folder, FolderAccess.ReadOnly), v = CLng(f.UidValidity)
                ' Headers from another UIDVALIDITY go first, so the MAX below only sees current
                ' UIDs.
                Exec(Conf, "DELETE FROM [mail_headers] WHERE [UserId] = @p0 AND [Folder] = @p1 AND [UidValidity] <> @p2", user, f.FullName, v)
                ' With no stored header MAX is 0 and every message of the folder is new.
                Dim ids = After(f, CLng(Exec(Conf, "SELECT ISNULL(MAX([Uid]), 0) FROM [mail_headers] WHERE [UserId] = @p0 AND [Folder] = @p1", user, f.FullName)), SearchQuery.All)
                ' Columns are UserId, UidValidity, Body, then the header fields, so there are
                ' three more parameters than fields: 10 fields give @p0 to @p12.
                Dim sql = "INSERT INTO [mail_headers] ([UserId], [UidValidity], [Body], " & String.Join(", ", Fields.Select(Function(x) "[" & x.Name & "]")) &
                    ") VALUES (" & String.Join(", ", Enumerable.Range(0, Fields.Length + 3).Select(Function(i) "@p" & i)) & ")"
                ' The lowest pageSize new UIDs are stored, so repeated calls move from older to
                ' newer messages.
                For Each s In If(ids.Count = 0, New List(Of IMessageSummary), f.Fetch(ids.Take(pageSize).ToList(), Items))
                    ' The text body is preferred; without one the HTML part's text is stored, with
                    ' its markup.
                    Dim b = If(s.TextBody, s.HtmlBody), h = Header(f, s)
                    Exec(Conf, sql, {user, v, If(b Is Nothing, Nothing, CType(f.GetBodyPart(s.UniqueId, b), TextPart).Text)}.Concat(Fields.Select(Function(x) x.GetValue(h))).ToArray())
                Next
                ' With 120 new messages and pageSize 50: Downloaded 50, Remaining 70.
                Return New With {.Downloaded = Math.Min(pageSize, ids.Count), .Remaining = Math.Max(0, ids.Count - pageSize)}
            End Function)
        End Function

        ''' <summary>Page page (from 0) of the folder's stored headers, newest first, narrowed as in GetMails.</summary>
        Public Shared Function GetMailHeaders(page As Integer, pageSize As Integer, folder As String, seen As Boolean, mailAddress As String, subject As String, body As String, mailDateMin As Object, mailDateMax As Object) As Object
            ' The folder is normalized so blank or any case of inbox matches "INBOX", the name
            ' stored for the inbox.
            Dim p As New List(Of Object) From {Tok().UserSecurity.UserId, Norm(folder)}, w = ""
            Dim add = Sub(cond As String, x As Object)
                p.Add(x)
                ' The value is added first, so Count - 1 is its index: the first add after the two
                ' fixed parameters becomes @p2.
                w &= " AND " & cond.Replace("@x", "@p" & (p.Count - 1))
            End Sub
            If seen Then w &= " AND [Seen] = 1"
            ' Both sides are lower-cased for a case-insensitive contains; one parameter serves
            ' both columns.
            If Not Util.IsBlank(mailAddress) Then add("(LOWER([FromAddress]) LIKE @x OR LOWER([ToAddress]) LIKE @x)", "%" & mailAddress.ToLower() & "%")
            If Not Util.IsBlank(subject) Then add("LOWER([Subject]) LIKE @x", "%" & subject.ToLower() & "%")
            If Not Util.IsBlank(body) Then add("LOWER([Body]) LIKE @x", "%" & body.ToLower() & "%")
            Dim d = AsDay(mailDateMin)
            If d.HasValue Then add("[MailDate] >= @x", d.Value)
            d = AsDay(mailDateMax)
            ' The last day is included by comparing below the next day: max 5 March gives MailDate
            ' < 6 March.
            If d.HasValue Then add("[MailDate] < @x", d.Value.AddDays(1))
            ' A negative page counts as 0; page 2 of size 50 skips 100 rows.
            Dim t = Rows(Conf, "SELECT * FROM [mail_headers] WHERE [UserId] = @p0 AND [Folder] = @p1" & w & " ORDER BY [MailDate] DESC, [Uid] DESC OFFSET " &
                Math.Max(0, page) * pageSize & " ROWS FETCH NEXT " & pageSize & " ROWS ONLY", p.ToArray())
            Return t.Rows.Cast(Of DataRow)().Select(Function(r)
                Dim h As New MailHeader
                For Each x In Fields
                    ' Each field is filled from the column of its name, so every field needs a
                    ' column.
                    x.SetValue(h, V(r(x.Name)))
                Next
                Return h
            End Function).ToList()
        End Function

        ''' <summary>The message with that Message-ID in the account's folders, marked read: body as "html" (also blank) or "text", attachments in base64.</summary>
        Public Shared Function GetMail(messageId As String, mode As String) As Object
            ' A blank mode means html.
            Dim html = Util.IsBlank(mode) OrElse mode.Equals("html", StringComparison.OrdinalIgnoreCase)
            If Not html AndAlso Not mode.Equals("text", StringComparison.OrdinalIgnoreCase) Then Throw Fail("Unknown mode '{0}': html or text.", mode)
            If Util.IsBlank(messageId) Then Throw Fail("No message id given.")
            Dim user = Tok().UserSecurity.UserId
            Return Run(user, Function(c)
                For Each f In Folders(c)
                    ' Opened for writing so the Seen flag can be set.
                    f.Open(FolderAccess.ReadWrite)
                    ' HeaderContains matches parts of the header, so each candidate is compared
                    ' exactly below; the first exact match, in Folders order, is returned.
                    For Each u In f.Search(SearchQuery.HeaderContains("Message-ID", messageId))
                        Dim m = f.GetMessage(u)
                        If m.MessageId <> messageId Then Continue For
                        ' Marked read on the server and in the stored headers; the stored row only
                        ' changes if it was downloaded.
                        f.AddFlags(u, MessageFlags.Seen, True)
                        Exec(Conf, "UPDATE [mail_headers] SET [Seen] = 1 WHERE [UserId] = @p0 AND [Folder] = @p1 AND [Uid] = @p2", user, f.FullName, CLng(u.Id))
                        ' html mode: the HTML body, or the text body converted; text mode: the
                        ' text body, or the HTML body with tags stripped and entities decoded.
                        ' Attachments are the MIME parts, content decoded.
                        Return New With {.MessageId = m.MessageId, .Folder = f.FullName, .Uid = u.Id, .From = m.From.ToString(), .To = m.To.ToString(), .Cc = m.Cc.ToString(),
                            .Subject = m.Subject, .MailDate = m.Date.UtcDateTime, .Body = If(html, If(m.HtmlBody, New TextToHtml().Convert(If(m.TextBody, ""))), If(m.TextBody, WebUtility.HtmlDecode(Regex.Replace(If(m.HtmlBody, ""), "<[^>]*>", "")))),
                            .Attachments = m.Attachments.OfType(Of MimePart)().Select(Function(a) New With {.Name = a.FileName, .ContentType = a.ContentType.MimeType, .Base64 = Base64(a)}).ToList()}
                    Next
                Next
                ' Reached only after every folder was searched without an exact match.
                Throw Fail("No message '{0}' is in the account's folders.", messageId)
            End Function)
        End Function

        ''' <summary>Unread messages in the INBOX of userId's account; 0 without an account.</summary>
        Public Shared Function GetMailBadgeValue(userId As String) As Integer
            ' Without an account 0 is returned before Run, whose Account call would throw.
            If CInt(Exec(Conf, "SELECT COUNT(*) FROM [mail_accounts] WHERE [UserId] = @p0", userId)) = 0 Then Return 0
            Return Run(userId, Function(c)
                ' Status asks the server for the unread count so that Unread is current.
                c.Inbox.Status(StatusItems.Unread)
                Return c.Inbox.Unread
            End Function)
        End Function

        Private Shared Function Account(userId As String) As DataRow
            Dim t = Rows(Conf, "SELECT * FROM [mail_accounts] WHERE [UserId] = @p0", userId)
            If t.Rows.Count = 0 Then Throw Fail("The user has no mail account.")
            Return t.Rows(0)
        End Function

        ''' <summary>work on a session signed in to userId's account; the server's refusals go to the user.</summary>
        Private Shared Function Run(Of T)(userId As String, work As Func(Of ImapClient, T)) As T
            Dim a = Account(userId)
            Using c As New ImapClient()
                Try
                    ' The stored security name is parsed ignoring case into SecureSocketOptions.
                    c.Connect(CStr(a("server")), CInt(a("port")), CType([Enum].Parse(GetType(SecureSocketOptions), CStr(a("security")), True), SecureSocketOptions))
                    c.Authenticate(CStr(a("username")), CStr(a("password")))
                    Dim r = work(c)
                    ' Logs out cleanly only on success; on the failure paths the Using disposes
                    ' the client.
                    c.Disconnect(True)
                    Return r
                Catch ex As AuthenticationException
                    Throw Fail("The mail server refused the account's user name or password.")
                Catch ex As FolderNotFoundException
                    Throw Fail("The folder '{0}' does not exist.", ex.FolderName)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is CommandException OrElse TypeOf ex Is ProtocolException
                    Throw Fail("The mail server {0}:{1} failed: {2}", a("server"), a("port"), ex.Message)
                End Try
            End Using
        End Function

        Private Shared Function Norm(folder As String) As String
            Return If(Util.IsBlank(folder) OrElse folder.Equals("INBOX", StringComparison.OrdinalIgnoreCase), "INBOX", folder)
        End Function

        Private Shared Function Open(c As ImapClient, folder As String, access As FolderAccess) As IMailFolder
            ' Any folder other than the inbox is looked up by name; one that does not exist
            ' surfaces through Run as "does not exist".
            Dim f = If(Norm(folder) = "INBOX", c.Inbox, c.GetFolder(folder))
            f.Open(access)
            Return f
        End Function

        Private Shared Function Folders(c As ImapClient) As IEnumerable(Of IMailFolder)
            ' Folders of the first personal namespace that can be selected; sorting INBOX as ""
            ' puts it first.
            Return c.GetFolders(c.PersonalNamespaces(0)).Where(Function(f) Not f.Attributes.HasFlag(FolderAttributes.NoSelect)).OrderBy(Function(f) If(f.FullName = "INBOX", "", f.FullName)).ToList()
        End Function

        ''' <summary>UIDs above uid matching q, ascending (the server answers "n:*" with the last message even below n).</summary>
        Private Shared Function After(f As IMailFolder, uid As Long, q As SearchQuery) As List(Of UniqueId)
            ' The range starts at uid + 1 and the filter drops what the server adds below it: with
            ' uid 500 and a highest UID of 480, the server returns 480, which is removed. uid must
            ' stay below UInt32.MaxValue for CUInt.
            Return f.Search(q.And(SearchQuery.Uids(New UniqueIdRange(New UniqueId(CUInt(uid + 1)), UniqueId.MaxValue)))).Where(Function(u) u.Id > uid).OrderBy(Function(u) u.Id).ToList()
        End Function

        Private Shared Function Query(seen As Boolean, mailAddress As String, subject As String, body As String, min As Object, max As Object) As SearchQuery
            ' Each given filter is ANDed on; with none every message matches.
            Dim q = SearchQuery.All
            If seen Then q = q.And(SearchQuery.Seen)
            If Not Util.IsBlank(mailAddress) Then q = q.And(SearchQuery.FromContains(mailAddress).Or(SearchQuery.ToContains(mailAddress)))
            If Not Util.IsBlank(subject) Then q = q.And(SearchQuery.SubjectContains(subject))
            If Not Util.IsBlank(body) Then q = q.And(SearchQuery.BodyContains(body))
            Dim d = AsDay(min)
            If d.HasValue Then q = q.And(SearchQuery.SentSince(d.Value))
            d = AsDay(max)
            ' Dates are compared on the sent date; the max day is included by searching before the
            ' next day.
            If d.HasValue Then q = q.And(SearchQuery.SentBefore(d.Value.AddDays(1)))
            Return q
        End Function

        Private Shared Function Header(f As IMailFolder, s As IMessageSummary) As MailHeader
            ' The first From mailbox; with none, address and name stay Nothing.
            Dim e = s.Envelope, from = e.From.Mailboxes.FirstOrDefault()
            ' Flags was requested in Items, so Value is present; MailDate is kept in UTC.
            Return New MailHeader With {.Uid = s.UniqueId.Id, .MessageId = e.MessageId, .Folder = f.FullName, .FromAddress = from?.Address, .FromName = from?.Name,
                .ToAddress = e.To.ToString(), .Subject = e.Subject, .MailDate = e.Date?.UtcDateTime, .Seen = s.Flags.Value.HasFlag(MessageFlags.Seen), .Attachments = s.Attachments.Count()}
        End Function

        ''' <summary>The day of a date filter value (blank: none).</summary>
        Private Shared Function AsDay(v As Object) As Date?
            ' The value goes through One first; a blank value means no filter, and anything that
            ' isn't a date throws.
            v = One(v)
            If Util.IsBlank(v) Then Return Nothing
            If Not IsDate(v) Then Throw Fail("'{0}' is not a date.", v)
            ' The time part is dropped, so a filter always starts at midnight.
            Return CDate(v).Date
        End Function

        Private Shared Function Base64(a As MimePart) As String
            Using ms As New MemoryStream()
                ' DecodeTo undoes the part's transfer encoding, so the Base64 holds the raw file
                ' bytes.
                a.Content.DecodeTo(ms)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function
    End Class
End Namespace
