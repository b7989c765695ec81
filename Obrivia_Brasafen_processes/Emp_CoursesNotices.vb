' After a course is saved, posts a system notice for all users that links back to the course's
' view page, with a title translated through Translator.
Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Processing
Imports OBRIVIA.Exceptions
Imports OBRIVIA.SysProcess
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Data

Public Class Emp_CoursesNotices

	Public Shared Function UpdateCourses(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper) As Boolean
		Try
			If Entity.CanUpdate = False Then
				Ret.LastException = New LocalizedException("You do Not have enough credentials to update this Object.", LocalizedException.SeverityTypes.Error, Nothing)
				Return False
			End If
			' When the standard update fails, no branch returns, so the function falls through and
			' returns False without setting Ret.
			If Entity.UpdateProcess(ObjectSettings.eUpdateType.Standard, "") Then

				Dim oNotice As New EntityObject("sysNotice", Ret.ConfToken)
				Dim tr As New Translator()

				oNotice("Title") = tr.Translate("A course has been modified", eTranslation_Areas.SysNotice)
				oNotice("Message") = Entity("Title")
				' The notice reminds from the course's last update time and expires at the
				' course's start date.
				oNotice("ReminderTime") = Entity("LastUpdate")
				oNotice("ExpiryTime") = Entity("StartDate")
				oNotice("AllUsers") = "true"
				oNotice("AllUsersIsSent") = "true"
				oNotice("MethodName") = "app"
				oNotice("TypeId") = "object"
				oNotice("PageTypeId") = "View"
				oNotice("ObjectName") = "emp_Course"
				' This is the filter the notice uses to open the course; for example, CourseId 7
				' gives "Courses.CourseId=7".
				oNotice("ObjectWhere") = "Courses.CourseId=" + Entity("CourseId").ToString()
				oNotice("TargetId") = "current"
				oNotice("InsertDate") = Entity("Inserted")


				' Ret.Success follows the notice insert only, because the course update is already
				' saved either way.
				If oNotice.Insert(True) Then
					Ret.Success = True
					Return True
				Else
					Ret.Success = False
					Ret.LastException = oNotice.LastException
					Return False
				End If



			End If
		Catch ex As Exception
			Ret.Success = False
			Ret.LastException = ex
			Return False
		End Try
	End Function

End Class
