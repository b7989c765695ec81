Imports System.IO
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General

Namespace UI
    ''' <summary>Messages on an object's row, with replies; attachments are documents of the message (object sysChatterMessage).</summary>
    Public Class Chatter
        ''' <summary>
        ''' Object name of chat messages, used for the message EntityObject and as the ObjectName of
        ''' the documents_objects rows that tie attachments to a message.
        ''' </summary>
        Private Const Msg As String = "sysChatterMessage"

        ''' <summary>A file of a message: DocGuid of a stored one, or Name and Base64 content of a new one.</summary>
        Public Class Attachment
            ''' <summary>
            ''' A blank DocGuid marks a new attachment: Check and Attach only handle those, and
            ''' UpdateMessage keeps a stored document only while its DocGuid is listed here.
            ''' </summary>
            Public Property DocGuid As String
            Public Property Name As String
            Public Property Base64 As String
        End Class

        ''' <summary>The row's messages, oldest first, each with its attachments and its replies nested.</summary>
        Public Shared Function GetMessages(objectName As String, objectId As String) As Object
            Settings(objectName)
            ' Holds every message of the row, top-level messages and replies alike; node later
            ' picks each message's replies out of this one list by ParentMessageId.
            Dim msgs = Rows(Conf, "SELECT * FROM [chatter_messages] WHERE [ObjectName] = @p0 AND [ObjectId] = @p1 ORDER BY [Created]", objectName, objectId).Rows.Cast(Of DataRow)()
            ' One query brings the attachments of all messages on the row: links of object Msg
            ' whose ObjectId is a message of this row, inner-joined to revision 0 for the file
            ' path, so a document without that version row is left out.
            Dim files = Rows(Conf, "SELECT o.[ObjectId], d.[DocGuid], d.[Name], v.[FilePath] FROM [documents_objects] o JOIN [documents] d ON d.[DocGuid] = o.[DocGuid] " &
                             "JOIN [documents_versions] v ON v.[DocGuid] = o.[DocGuid] AND v.[Revision] = 0 JOIN [chatter_messages] m ON m.[MessageId] = o.[ObjectId] " &
                             "WHERE o.[ObjectName] = @p0 AND m.[ObjectName] = @p1 AND m.[ObjectId] = @p2", Msg, objectName, objectId).Rows.Cast(Of DataRow)()
            ' Declared before it is assigned so the lambda can reach itself through Select(node)
            ' and nest replies at any depth. An attachment's Name is the stored name plus the file
            ' path's extension, e.g. "report" and "x/1.pdf" give "report.pdf".
            Dim node As Func(Of DataRow, Object) = Nothing
            node = Function(r) New With {.MessageId = r("messageid"), .Content = r("content"), .UserName = V(r("username")), .Created = r("created"), .Updated = V(r("updated")),
                .Attachments = files.Where(Function(f) f("objectid").Equals(r("messageid"))).Select(Function(f) New With {.DocGuid = f("docguid"), .Name = f("name") & Path.GetExtension(f("filepath").ToString())}).ToList(),
                .Replies = msgs.Where(Function(c) r("messageid").Equals(c("parentmessageid"))).Select(node).ToList()}
            ' Roots are the messages with a null ParentMessageId; every list keeps msgs order,
            ' oldest first.
            Return msgs.Where(Function(r) IsDBNull(r("parentmessageid"))).Select(node).ToList()
        End Function

        ''' <summary>A new message on the row, or a reply to parentMessage (a message on the same row).</summary>
        Public Shared Function SetMessage(destObjectName As String, destObjectId As String, parentMessage As Guid?, content As String, attachments As Attachment()) As Object
            ' Runs before any lookup or write, so an empty message or an unnamed new attachment
            ' stores nothing.
            Check(content, attachments)
            ' The destination row is looked up through its key where; the result is not kept.
            Find(destObjectName, KeyWhere(destObjectName, destObjectId))
            Dim m As New EntityObject(Msg, Tok())
            If parentMessage.HasValue Then
                ' Upper-cased like the ids written at MessageId, so the existence check below
                ' compares the same form.
                m("ParentMessageId") = parentMessage.Value.ToString().ToUpper()
                ' The parent must be a message on the same row, so a reply can't tie messages of
                ' different rows together.
                If Exec(Conf, "SELECT COUNT(*) FROM [chatter_messages] WHERE [MessageId] = @p0 AND [ObjectName] = @p1 AND [ObjectId] = @p2", m("ParentMessageId"), destObjectName, destObjectId) = 0 Then Throw Fail("The message replied to is not on this row.")
            End If
            m("MessageId") = Guid.NewGuid().ToString().ToUpper()
            m("ObjectName") = destObjectName
            m("ObjectId") = destObjectId
            m("Content") = content
            m("UserId") = Tok().UserSecurity.UserId
            m("UserName") = Tok().UserSecurity.UserName
            ' The message row is inserted before Attach, so documents are linked to a MessageId
            ' that exists; if an attachment then fails, the message stays.
            If Not m.Insert() Then Throw m.LastException
            Attach(m("MessageId"), attachments)
            Return New With {.MessageId = m("MessageId")}
        End Function

        ''' <summary>New content; given attachments: those with a DocGuid stay, new ones are stored, the others are removed.</summary>
        Public Shared Function UpdateMessage(messageId As String, content As String, attachments As Attachment()) As Object
            Check(content, attachments)
            ' A null id becomes "" and is upper-cased to match the ids SetMessage writes.
            Dim m = Find(Msg, "[MessageId] = " & SqlLiteral(If(messageId, "").ToUpper()))
            m("Content") = content
            m("Updated") = Now
            If Not m.Update() Then Throw m.LastException
            ' Nothing leaves the documents as they are; an empty array removes every document of
            ' the message.
            If attachments IsNot Nothing Then
                Dim keep = attachments.Select(Function(a) a.DocGuid).ToList()
                For Each r As DataRow In Rows(Conf, "SELECT [DocGuid] FROM [documents_objects] WHERE [ObjectName] = @p0 AND [ObjectId] = @p1", Msg, m("MessageId")).Rows
                    ' Kept ids are compared as exact strings against the stored DocGuid text.
                    If Not keep.Contains(r(0).ToString()) Then DocumentManager.RemoveDocument(r(0).ToString(), Msg, m("MessageId"))
                Next
                ' New files are stored only after the removal loop, so their fresh DocGuids,
                ' absent from keep, are not removed again.
                Attach(m("MessageId"), attachments)
            End If
            Return New With {.MessageId = m("MessageId")}
        End Function

        Private Shared Sub Check(content As String, attachments As Attachment())
            If Util.IsBlank(content) Then Throw Fail("The message is empty.")
            ' Only new attachments are checked; a null array counts as none.
            For Each a In If(attachments, {}).Where(Function(x) Util.IsBlank(x.DocGuid))
                If Util.IsBlank(a.Name) Then Throw Fail("An attachment has no name.")
                ' The result is discarded; the call is made here so that whatever Bytes does with
                ' the text happens before the message is written.
                Bytes(a.Base64)
            Next
        End Sub

        Private Shared Sub Attach(messageId As String, attachments As Attachment())
            For Each a In If(attachments, {}).Where(Function(x) Util.IsBlank(x.DocGuid))
                DocumentManager.SetDocument(Msg, messageId, a.Name, "diskfile", a.Base64, confToken:=Tok(), subFolder:="Chatter")
            Next
        End Sub
    End Class
End Namespace
