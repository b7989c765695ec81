' Copies one course into a new course with a fresh id and, when asked, its document links, one
' programme entry and one timetable entry. A single joined query on the data connection reads the
' course, programme and timetable values up front, and the configuration connection supplies the
' document links. The new course is inserted first so that its CourseId can be stamped on each
' child record. Any failure after the permission check goes to the Catch, which stores it in Ret,
' and Finally closes both connections on every path.
Imports OBRIVIA.Objects
Imports OBRIVIA.Security
Imports OBRIVIA.Processing
Imports OBRIVIA.Exceptions
Imports OBRIVIA.SysProcess
Imports OBRIVIA.Localization
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Data
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class Emp_CloneCourses

	Public Shared Function CloneCourse(ByVal Entity As EntityObject, ByVal Ret As ProcessManager.ProcessHelper, ByVal AllClone As Boolean, ByVal Program As Boolean, ByVal Timetable As Boolean, ByVal Documments As Boolean) As Boolean


		' DM reads and numbers the course, programme and timetable rows, while DMConf reads
		' Documents_Objects.
		Dim DM As New OBRIVIA.Data.DataManager("DataConnectionString", False, Nothing)
		Dim DMConf As New OBRIVIA.Data.DataManager("ConfConnectionString", False, Nothing)
		Try
			' The check runs before any query, so a caller without insert rights gets the error in
			' Ret and nothing is read or written.
			If Entity.CanInsert = False Then
				Ret.LastException = New LocalizedException("You do Not have enough credentials to insert this Object.", LocalizedException.SeverityTypes.Error, Nothing)
				Return False
			End If

			' Aliases tableDescrip, tableRegId, progDescrip, progRegId and programTitle keep the child
			' columns apart from courses.Descrip and Title, which the copy reads below, and from each
			' other. A missing course makes Rows(0) throw, which the Catch reports.
			Dim r As DataRow = DM.DataTable("select ct.Descrip as tableDescrip,ct.[End],ct.Inserted,ct.InsertedBy,ct.LastUpdate,ct.RegId as tableRegId,ct.Start,ct.UpdateBy,cp.RegId as progRegId,cp.Date,cp.Descrip as progDescrip,cp.InsertedBy," & vbCrLf &
                "                                                cp.InsertedBy,cp.LastUpdate,cp.Teacher,cp.Title as programTitle,cp.UpdateBy,courses.* from courses " & vbCrLf &
                "                                                left join Courses_Program cp on cp.CourseId=courses.CourseId " & vbCrLf &
                "                                                left join Courses_TimeTable ct on ct.CourseId=Courses.CourseId " & vbCrLf &
                "                                                where courses.CourseId=@CourseId", New List(Of DbParameter) From {New SqlParameter("@CourseId", Entity("CourseId"))}).Rows(0)


			Dim coursesDestiny As New EntityObject("emp_Course", Ret.ConfToken)
			' The next id is the highest existing CourseId plus one, and ISNULL gives 1 when
			' courses is empty; for example, a maximum of 41 gives 42.
			coursesDestiny("CourseId") = DM.GetValue($"select ISNULL(MAX(CourseId)+1, 1) from courses", Nothing)
			' The copy always starts at Status 0 whatever the source's status, and the audit
			' fields below name the current user, not the source's author.
			coursesDestiny("Status") = 0
			coursesDestiny("StartDate") = r("StartDate")
			coursesDestiny("EndDateDate") = r("EndDateDate")
			coursesDestiny("EndInscripcionDate") = r("EndInscripcionDate")
			coursesDestiny("MaxAtendants") = r("MaxAtendants")
			coursesDestiny("Descrip") = r("Descrip")
			coursesDestiny("CategoryId") = r("CategoryId")
			coursesDestiny("Address") = r("Address")
			coursesDestiny("Type") = r("Type")
			coursesDestiny("MainTeacher") = r("MainTeacher")
			coursesDestiny("CourseContent") = r("CourseContent")
			coursesDestiny("CostType") = r("CostType")
			coursesDestiny("Price") = r("Price")
			coursesDestiny("Title") = r("Title")
			coursesDestiny("InsertedBy") = Ret.ConfToken.UserSecurity.Reference
			coursesDestiny("UpdateBy") = Ret.ConfToken.UserSecurity.Reference
			coursesDestiny("Inserted") = Date.Now
			coursesDestiny("LastUpdate") = Date.Now
			coursesDestiny("FolderId") = r("FolderId")
			coursesDestiny("OriginId") = 2 'insertat desde una copia


			' Throwing here skips every child copy, and the Catch hands the exception to the
			' caller through Ret.
			If Not coursesDestiny.Insert(True) Then Throw coursesDestiny.LastException

			' Only the link rows are duplicated: each new row reuses the source DocGuid with the
			' new CourseId, so both courses point at the same documents.
			If Documments = True Or AllClone = True Then
				Dim dt As DataTable = DMConf.DataTable("select DocGuid,ObjectName,ObjectId from Documents_Objects where ObjectId=@ObjectId and ObjectName='emp_Course'", New List(Of DbParameter) From {New SqlParameter("@ObjectId", Entity("CourseId"))})
				For Each rd As DataRow In dt.Rows
					Dim docobj As New EntityObject("Document_Object", Ret.ConfToken)
					docobj("DocGuid") = rd("DocGuid")
					docobj("ObjectName") = rd("ObjectName")
					docobj("ObjectId") = coursesDestiny("CourseId")
					docobj.Insert(True)
				Next

			End If
			' With no programme row, the left join leaves these source values as DBNull: nothing to copy.
			If (AllClone = True OrElse Program = True) AndAlso Not IsDBNull(r("progRegId")) Then
				' The query returns one row per combination of programme and timetable rows, but
				' only Rows(0) is read, so at most one programme entry and one timetable entry are
				' copied.
				Dim programDestiny As New EntityObject("emp_Course_Program", Ret.ConfToken)
				' The numbering works like the course id: the highest RegId in Courses_Program
				' plus one, or 1 for an empty table.
				programDestiny("RegId") = DM.GetValue($"select ISNULL(MAX(RegId)+1, 1) from Courses_Program", Nothing)
				programDestiny("CourseId") = coursesDestiny("CourseId")
				programDestiny("Title") = r("programTitle")
				programDestiny("Descrip") = r("progDescrip")
				programDestiny("Date") = r("Date")
				programDestiny("Teacher") = r("Teacher")

				programDestiny("InsertedBy") = Ret.ConfToken.UserSecurity.Reference
				programDestiny("UpdateBy") = Ret.ConfToken.UserSecurity.Reference
				programDestiny("Inserted") = Date.Now
				programDestiny("LastUpdate") = Date.Now
				programDestiny("OriginId") = 2 'insertat desde una copia

				If Not programDestiny.Insert(True) Then Throw programDestiny.LastException
			End If

			If (AllClone = True OrElse Timetable = True) AndAlso Not IsDBNull(r("tableRegId")) Then
				Dim timetableDestiny As New EntityObject("emp_Courses_TimeTable", Ret.ConfToken)
				timetableDestiny("CourseId") = coursesDestiny("CourseId")

				timetableDestiny("Start") = r("Start")
				timetableDestiny("End") = r("End")
				timetableDestiny("Descrip") = r("tableDescrip")
				' The same MAX plus one numbering is used here, against Courses_TimeTable.
				timetableDestiny("RegId") = DM.GetValue($"select ISNULL(MAX(RegId)+1, 1) from Courses_TimeTable", Nothing)
				timetableDestiny("InsertedBy") = Ret.ConfToken.UserSecurity.Reference
				timetableDestiny("UpdateBy") = Ret.ConfToken.UserSecurity.Reference
				timetableDestiny("Inserted") = Date.Now
				timetableDestiny("LastUpdate") = Date.Now
				timetableDestiny("OriginId") = 2 'insertat desde una copia

				If Not timetableDestiny.Insert(True) Then Throw timetableDestiny.LastException
			End If

			ReloadCache(Entity, Ret)

			' This client script opens the new course's view page in the current target once the
			' process reports back.
			Ret.JSCode = "obrivia.nav.openPage('view','emp_course','CourseId=" & coursesDestiny("CourseId") & "','','current');"
			Ret.SuccessMessage = "Course cloned"


			Return True
		Catch ex As Exception
			' Rows inserted before the exception, such as the new course, are not removed in this
			' handler.
			Ret.Success = False
			Ret.LastException = ex
			Return False
		Finally
			If DM IsNot Nothing Then DM.Close()
			If DMConf IsNot Nothing Then DMConf.Close()
		End Try
	End Function


End Class
