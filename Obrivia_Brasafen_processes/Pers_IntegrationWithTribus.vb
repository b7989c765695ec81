' Registers and removes the page modules tied to the TribusConnectionString connection.
' InsertTribusModules first activates the emp_TribusTracing and emp_TribusTracings objects, then
' inserts eight sysPageModules rows spread over four pages. Every inserted row carries
' ConnStringID 'TribusConnectionString', and that value is the only filter DeleteTribusModules
' uses, which keeps the two methods paired. Both report through the ProcessHelper's Success,
' LastException and Refresh, and a complete insert also sets JSCode.
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Processing.ProcessManager

Public Class Pers_IntegrationWithTribus
    ''' <summary>
    ''' Inserts are chained so each one runs only after the previous one succeeds. The first failure
    ''' copies that object's LastException into Ret and returns False, leaving earlier rows and the
    ''' activated objects in place.
    ''' </summary>
    Public Shared Function InsertTribusModules(Entity As EntityObject, Ret As ProcessHelper) As Boolean
        'insert Modules and activate objects
        Dim dmConf As New DataManager("ConfConnectionString", False)
        ' The two activation updates go through the ConfConnectionString connection before the
        ' Try, so an exception from them reaches the caller instead of being stored in Ret.
        dmConf.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_TribusTracing'")
        dmConf.ExecuteSql("update objects set Active=1 where ObjectName = 'emp_TribusTracings'")
        Try


            'create page modules
            Dim ObjMod As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
            ' Layout of the eight rows: emp_InitPage LeftPosition at orders 6 and 8, emp_MyCV
            ' RightPosition at 7 and 8, Emp_All_Precences and Pers_Tribus_ERP_Presences_HR at
            ' TopPosition with orders 0 and 1.
            ObjMod("PageName") = "emp_InitPage"
            ObjMod("ModuleName") = "Pers_Tribus_Precenses_Tab"
            ObjMod("LayoutPositionId") = "LeftPosition"
            ObjMod("Order") = 6
            ' This ConnStringID is the key DeleteTribusModules deletes by, so every row inserted
            ' here sets the same value.
            ObjMod("ConnStringID") = "TribusConnectionString"
            If ObjMod.Insert(True) Then

                Dim ObjMod2 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                ObjMod2("PageName") = "emp_InitPage"
                ObjMod2("ModuleName") = "Pers_emp_TribusTracing"
                ObjMod2("LayoutPositionId") = "LeftPosition"
                ObjMod2("Order") = 8
                ObjMod2("ConnStringID") = "TribusConnectionString"
                If ObjMod2.Insert(True) Then

                    Dim ObjMod3 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                    ObjMod3("PageName") = "emp_MyCV"
                    ObjMod3("ModuleName") = "Pers_Top_weekly_tribus_presences_hours"
                    ObjMod3("LayoutPositionId") = "RightPosition"
                    ObjMod3("Order") = 7
                    ObjMod3("ConnStringID") = "TribusConnectionString"
                    If ObjMod3.Insert(True) Then

                        Dim ObjMod4 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                        ObjMod4("PageName") = "emp_MyCV"
                        ObjMod4("ModuleName") = "Pers_emp_weeklyTribushours"
                        ObjMod4("LayoutPositionId") = "RightPosition"
                        ObjMod4("Order") = 8
                        ObjMod4("ConnStringID") = "TribusConnectionString"
                        If ObjMod4.Insert(True) Then

                            Dim ObjMod5 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                            ObjMod5("PageName") = "Emp_All_Precences"
                            ObjMod5("ModuleName") = "Pers_All_Tribus_Presences_tabAdmin"
                            ObjMod5("LayoutPositionId") = "TopPosition"
                            ObjMod5("Order") = 0
                            ObjMod5("ConnStringID") = "TribusConnectionString"
                            If ObjMod5.Insert(True) Then

                                Dim ObjMod6 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                                ObjMod6("PageName") = "Emp_All_Precences"
                                ObjMod6("ModuleName") = "Pers_emp_AllTribusTracingAdmin"
                                ObjMod6("LayoutPositionId") = "TopPosition"
                                ObjMod6("Order") = 1
                                ObjMod6("ConnStringID") = "TribusConnectionString"
                                If ObjMod6.Insert(True) Then

                                    Dim ObjMod7 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                                    ObjMod7("PageName") = "Pers_Tribus_ERP_Presences_HR"
                                    ObjMod7("ModuleName") = "Pers_All_Tribus_Presences_tabHR"
                                    ObjMod7("LayoutPositionId") = "TopPosition"
                                    ObjMod7("Order") = 0
                                    ObjMod7("ConnStringID") = "TribusConnectionString"
                                    If ObjMod7.Insert(True) Then

                                        Dim ObjMod8 As New OBRIVIA.Objects.EntityObject("sysPageModules", Ret.ConfToken)
                                        ObjMod8("PageName") = "Pers_Tribus_ERP_Presences_HR"
                                        ObjMod8("ModuleName") = "Pers_emp_AllTribusTracingHR"
                                        ObjMod8("LayoutPositionId") = "TopPosition"
                                        ObjMod8("Order") = 1
                                        ObjMod8("ConnStringID") = "TribusConnectionString"
                                        If ObjMod8.Insert(True) Then
                                            ' Only after all eight inserts succeed is a refresh
                                            ' requested and the GoHome process run in the current
                                            ' view.
                                            Ret.Success = True
                                            Ret.Refresh = True
                                            Ret.JSCode = "obrivia.nav.execProcess('GoHome','','',null,null,'current',false,$(this));"
                                            Return True
                                        Else
                                            ' Each else branch reports the LastException of the
                                            ' one module whose insert failed; modules after it are
                                            ' never created.
                                            Ret.Success = False
                                            Ret.LastException = ObjMod8.LastException
                                            Return False
                                        End If
                                    Else
                                        Ret.Success = False
                                        Ret.LastException = ObjMod7.LastException
                                        Return False
                                    End If
                                Else
                                    Ret.Success = False
                                    Ret.LastException = ObjMod6.LastException
                                    Return False
                                End If
                            Else
                                Ret.Success = False
                                Ret.LastException = ObjMod5.LastException
                                Return False
                            End If

                        Else
                            Ret.Success = False
                            Ret.LastException = ObjMod4.LastException
                            Return False
                        End If
                    Else
                        Ret.Success = False
                        Ret.LastException = ObjMod3.LastException
                        Return False
                    End If
                Else
                    Ret.Success = False
                    Ret.LastException = ObjMod2.LastException
                    Return False
                End If
            Else
                Ret.Success = False
                Ret.LastException = ObjMod.LastException
                Return False
            End If

        Catch ex As Exception
            ' Exceptions thrown while building or inserting any module end up here; rows inserted
            ' before the exception stay.
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every sysPageModules row whose ConnStringID is 'TribusConnectionString', including
    ''' rows that InsertTribusModules did not add; the objects it activated stay active.
    ''' </summary>
    Public Shared Function DeleteTribusModules(Entity As EntityObject, Ret As ProcessHelper) As Boolean
        Try

            'delete page modules
            Dim ObjCol As New EntityCollection("sysPageModules", "ConnStringID='TribusConnectionString'", Ret.ConfToken)
            ' The Entity argument plays no part; the whole matching collection is deleted in one
            ' call.
            If ObjCol.Delete(False) Then
                Ret.Success = True
                Ret.Refresh = True
                Return True

            Else
                ' A failed delete sets no LastException, so the caller only sees Success False,
                ' and Refresh is still requested as in the other branches.
                Ret.Success = False
                Ret.Refresh = True
                Return False
            End If


        Catch ex As Exception
            Ret.Success = False
            Ret.Refresh = True
            Ret.LastException = ex
            Return False
        End Try
    End Function
End Class
