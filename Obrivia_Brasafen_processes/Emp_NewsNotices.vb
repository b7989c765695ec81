' Saves news articles through the standard insert and update processes and, for articles of TypeId
' 1, keeps a matching system notice for all users that opens the article. InsertNews creates that
' notice after the article row is inserted. UpdateNews finds the notice again by the ObjectName
' and ObjectWhere text that InsertNews wrote. Errors from the article or the notice, and any
' exception, end up in Ret with a False result.
Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Processing
Imports OBRIVIA.Exceptions
Imports OBRIVIA.SysProcess
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Data

Public Class Emp_NewsNotices

	Public Shared Function InsertNews(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
		Try
			If Entity.CanInsert = False Then
				Ret.LastException = New LocalizedException("You do Not have enough credentials to insert this Object.", LocalizedException.SeverityTypes.Error, Nothing)
				Return False
			End If
			If Entity.InsertProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, "") Then
					' Articles of other types are saved without a notice and still report success.
					If Entity("TypeId") = 1 Then

						Dim oNotice As New EntityObject("sysNotice", Ret.ConfToken)
						Dim tr As New Translator()

						oNotice("Title") = tr.Translate("You have a new article you must read ", eTranslation_Areas.SysNotice)
						oNotice("Message") = Entity("Title")
						' The notice shows from the article's publication date until its end date.
						oNotice("ReminderTime") = Entity("PubDate")
						oNotice("ExpiryTime") = Entity("EndDate")
						oNotice("AllUsers") = "true"
						oNotice("AllUsersIsSent") = "true"
						oNotice("MethodName") = "app"
						oNotice("TypeId") = "object"
						oNotice("PageTypeId") = "View"
						oNotice("ObjectName") = "emp_News_Article"
						' UpdateNews filters on this exact text; for example, NewsId 15 gives
						' "News_Articles.NewsId=15".
						oNotice("ObjectWhere") = "News_Articles.NewsId=" + Entity("NewsId").ToString()
						oNotice("TargetId") = "current"
						oNotice("InsertDate") = Entity("Inserted")


						' From here the result depends only on the notice insert, because the
						' article is already saved.
						If oNotice.Insert(True) Then
							Ret.Success = True
							Return True
						Else
							Ret.Success = False
							Ret.LastException = oNotice.LastException
							Return False
						End If

					End If
					Ret.Success = True
					Return True

			Else
				Ret.Success = False
				Ret.LastException = Entity.LastException
				Return False
			End If
		Catch ex As Exception
			Ret.Success = False
			Ret.LastException = ex
			Return False
		End Try
	End Function

	''' <summary>
	''' Saves article edits and, for TypeId 1, writes the fields of the article's notice again (posts
	''' one when it has none).
	''' </summary>
	Public Shared Function UpdateNews(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
		Try
			If Entity.CanUpdate = False Then
				Ret.LastException = New LocalizedException("You do Not have enough credentials to update this Object.", LocalizedException.SeverityTypes.Error, Nothing)
				Return False
			End If

			Dim dt = Entity.GetData.Tables(0).GetChanges

			If Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, "") Then
				If Entity("TypeId") = 1 Then

					' The notice is loaded by the same ObjectName and ObjectWhere text that
					' InsertNews stored, and CLng makes the id in the filter render as a plain
					' integer.
					Dim oNotice As New EntityObject("sysNotice", "ObjectName='emp_News_Article' AND ObjectWhere='News_Articles.NewsId=" & CLng(Entity("NewsId")) & "'", Ret.ConfToken)
					Dim tr As New Translator()

					oNotice("Title") = tr.Translate("You have a new article you must read ", eTranslation_Areas.SysNotice)
					oNotice("Message") = Entity("Title")
					oNotice("ReminderTime") = Entity("PubDate")
					oNotice("ExpiryTime") = Entity("EndDate")
					' Unlike InsertNews, this method does not write AllUsersIsSent.
					oNotice("AllUsers") = "true"
					oNotice("MethodName") = "app"
					oNotice("TypeId") = "object"
					oNotice("PageTypeId") = "View"
					oNotice("ObjectName") = "emp_News_Article"
					oNotice("ObjectWhere") = "News_Articles.NewsId=" + Entity("NewsId").ToString()
					oNotice("TargetId") = "current"
					oNotice("InsertDate") = Entity("Inserted")

					' Title and Message are rewritten from the current article, so an edited title
					' reaches the notice.
					If oNotice.Update(True) Then
						Ret.Success = True
						Return True
					Else
						Ret.Success = False
						Ret.LastException = oNotice.LastException
						Return False
					End If
				End If
				Ret.Success = True
				Return True
			Else
				Ret.Success = False
				Ret.LastException = Entity.LastException
				Return False
			End If
		Catch ex As Exception
			Ret.Success = False
			Ret.LastException = ex
			Return False
		End Try
	End Function

End Class
