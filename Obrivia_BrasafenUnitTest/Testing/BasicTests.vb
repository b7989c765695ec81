' Checks that each active culture other than en-gb has no pending translations, by calling a
' stored procedure for each culture and collecting one line for each culture that returns rows.
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Web
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports System.Text
Imports OBRIVIA.Entity
Imports OBRIVIA.Processing

Namespace Testing
<TestClass()> Public Class BasicTests
    Inherits UnitTest


    Public Sub New()
        MyBase.New()

    End Sub

    <TestMethod(), TestCategory("ExcludeClient")>
    Public Sub TestMissingTranslations()
        Dim dm As New DataManager("ConfConnectionString")
        Try

            Dim sbFailed As StringBuilder = New StringBuilder()

            Dim dt As DataTable = dm.DataTable("Select CultureId From Cultures where active<>0 and cultureId<>'en-gb'")
            For Each row As DataRow In dt.Rows
                Dim filter As New BaseCollection()
                filter.Add("CultureId", row("CultureId").ToString())
                filter.Add("Origin", 1)
                Dim result As New DataTable
                dm.ExecuteStoredResult("pNet_TestCultureEntries", filter, result)
                If result.Rows.Count > 0 Then
                    sbFailed.AppendLine(String.Format("{0} Pending Translations for culture: {1}", result.Rows.Count, row("CultureId").ToString()))
                End If
            Next

            If (sbFailed.Length > 0) Then
                If Me.FormatedExceptions Then
                    Assert.Fail("<ul>" & sbFailed.ToString() & "</ul>")
                Else
                    Assert.Fail(sbFailed.ToString())
                End If
            End If

        Catch ex As Exception
            ' Assert.Fail throws, so a failure raised inside the Try is also caught here and
            ' reported again through the same formatting.
            If Me.FormatedExceptions Then
                Assert.Fail("<ul>" & ex.Message & "</ul>")
            Else
                Assert.Fail(ex.Message)
            End If

        Finally
            ' Closes the connection whether the checks pass, fail or throw.
            dm.Close()
        End Try
    End Sub

End Class
End Namespace
