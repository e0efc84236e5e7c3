' Upgrades an existing database in place through a connection supplied by the caller.
' UpgradeSecurityGroupsTable makes employee group ids match the security group rows, rewrites
' stored permission names and adds booking limit columns to the security group table.
' Upgrade_DesksTable replaces the desk bookable flag with a depts_can_book field. AddToPerms adds
' a new permission name to a list when the current reader row grants the matching old flag.
' Exceptions are caught and dropped per Try block, so a failed statement skips the rest of its
' block but not the blocks after it.
Imports System.Data.OleDb
Imports System.Web.UI

Partial Public Class _default
    Inherits System.Web.UI.Page



    ''' <summary>
    ''' cn is late-bound and only needs CreateCommand. The steps run in order: admin first gets the
    ''' '[all]' permission, then employees are moved onto valid group ids before group rows are
    ''' rewritten.
    ''' </summary>
    Public Function UpgradeSecurityGroupsTable(cn) As String


        Try
            ' change special 'all' permission to 'admin'
            Dim sql As String = "update [_SecurityGroups] set [permissions] = '[all]' where [SecurityGroup_id] = 'admin'"
            Dim cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing

            ' LOWER makes this catch '[all]' in any letter case. Those employees move to the admin
            ' group that the statement above just set up.
            sql = "update [_Employees] set [SecurityGroup_id] = 'admin' where LOWER([SecurityGroup_id]) = '[all]'"
            cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing


            ' This copies a group's exact id onto employees whose id differs only in case. For
            ' example, an employee stored as 'Staff' becomes 'staff' when that is the group row's
            ' id. MIN picks one id when several group ids differ only in case.
            sql = "UPDATE [_Employees] SET [SecurityGroup_id] = (SELECT MIN(g.[SecurityGroup_id]) FROM [_SecurityGroups] g WHERE LOWER(g.[SecurityGroup_id]) = LOWER([_Employees].[SecurityGroup_id])) WHERE EXISTS (SELECT 1 FROM [_SecurityGroups] g WHERE LOWER(g.[SecurityGroup_id]) = LOWER([_Employees].[SecurityGroup_id]))"
            cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing

            ' Employees with a non-empty id that matches no group move to the group whose name is
            ' 'staff'. The last EXISTS stops this from setting ids to NULL when no such group
            ' exists.
            sql = "UPDATE [_Employees] SET [SecurityGroup_id] = (SELECT MIN(g.[SecurityGroup_id]) FROM [_SecurityGroups] g WHERE LOWER(g.[Security Group]) = 'staff') WHERE NOT ([SecurityGroup_id] IS NULL) AND [SecurityGroup_id] <> '' AND NOT EXISTS (SELECT 1 FROM [_SecurityGroups] g WHERE LOWER(g.[SecurityGroup_id]) = LOWER([_Employees].[SecurityGroup_id])) AND EXISTS (SELECT 1 FROM [_SecurityGroups] WHERE LOWER([Security Group]) = 'staff')"
            cmd = cn.CreateCommand
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing

            sql = "Select * from [_SecurityGroups]"
            cmd = cn.CreateCommand
            cmd.CommandText = sql
            Dim myreader = cmd.ExecuteReader

            Do While myreader.Read
                Dim groupname As String = "" & myreader.item("security group")
                Dim hiddenpages As String = "" & myreader.item("hidden pages")
                Dim permissions As String = "" & myreader.item("permissions")

                ' 2018-07-19 adjustments to staff to compare new and old permissions
                If LCase(groupname) = "staff" Then
                    ' These entry checks stop the pages and permission from being appended
                    ' again if the upgrade is rerun.
                    If Array.IndexOf(hiddenpages.Split(","c), "list_openrequests") = -1 Then
                        ' Split and IndexOf match whole comma-separated entries. An empty
                        ' hiddenpages value becomes ",list_openrequests", with a leading comma.
                        hiddenpages += ",list_openrequests"
                    End If
                    If Array.IndexOf(hiddenpages.Split(","c), "list_closedrequests") = -1 Then
                        hiddenpages += ",list_closedrequests"
                    End If
                    ' This is a substring check, unlike the entry checks above, so any permission
                    ' text containing request_service counts as present.
                    If permissions.IndexOf("request_service") = -1 Then
                        permissions += ",request_service"
                    End If
                End If

                ' look for manage desks Permission
                permissions = permissions.ToLower.Replace("manageemployees", "manage_employees")
                ' Each Replace first lowercases the whole string, so the stored permissions always
                ' come out lowercase. The underscored names no longer contain the old forms, so a
                ' rerun leaves them unchanged.
                permissions = permissions.ToLower.Replace("managedesks", "manage_desks")
                permissions = permissions.ToLower.Replace("manageassets", "manage_assets")

                permissions = permissions.ToLower.Replace("canbook", "can_book")
                permissions = permissions.ToLower.Replace("bookforothers", "book_for_others")

                permissions = permissions.ToLower.Replace("editfields", "edit_fields")
                permissions = permissions.ToLower.Replace("editlockedfields", "edit_locked_fields")
                permissions = permissions.ToLower.Replace("viewadminfields", "view_admin_fields")
                permissions = permissions.ToLower.Replace("editsidemenu", "edit_side_menu")

                permissions = permissions.ToLower.Replace("requestmove", "request_move")
                ' This rename is not just underscoring: approvemove becomes manage_moves.
                permissions = permissions.ToLower.Replace("approvemove", "manage_moves")

                ' Rows are matched by group name, so groups that share a name all get the values
                ' from the last of them read.
                sql = "update [_SecurityGroups] set [hidden pages] = @hiddenpages, [permissions] = @permissions WHERE [Security Group] = @groupname"
                Dim cmd2 = cn.CreateCommand
                cmd2.CommandText = sql
                cmd2.Parameters.AddWithValue("@groupname", groupname)
                cmd2.Parameters.AddWithValue("@hiddenpages", hiddenpages)
                cmd2.Parameters.AddWithValue("@permissions", permissions)
                cmd2.ExecuteNonQuery()
                cmd2.Dispose()
                cmd2 = Nothing
            Loop

            myreader.Close()
            cmd.Dispose()
            cmd = Nothing
        Catch ex As Exception

        End Try

        ' Each column has its own Try, so one failed add does not stop the others.
        For Each bookingField In {"Booking_Allowed_Days", "Booking_Max_Advance_Days", "Booking_Max_Active"}
            Try
                'add field

                Dim strsql As String = _Misc.AlterAddColumnSQL(cn, "_SecurityGroups", bookingField, "TEXT", "NVARCHAR(MAX)")
                _Misc.ExecuteStatement(cn, strsql)

            Catch ex As Exception
            End Try
        Next

        ' The method always returns an empty string, so it reports no status to the caller.
        Return ""

    End Function

    ''' <summary>
    ''' An admin row always gets sNewPermName. Any other row gets it only when its sOldPermName
    ''' column is not DBNull and is true; a False or DBNull value adds nothing.
    ''' </summary>
    Public Sub AddToPerms(sOldPermName As String, sNewPermName As String, myreader As Object, ByRef PermArray As ArrayList)
        ' check if original permission is admin
        If LCase(myreader.item("security group")) = "admin" Then
            ' admin has all permissions so add the new one
            PermArray.Add(sNewPermName)
        Else
            ' see if database is an old database with separate manage and request
            If IsDBNull(myreader.item(sOldPermName)) = False Then
                ' if any group had the permission then add it
                If myreader.item(sOldPermName) Then
                    PermArray.Add(sNewPermName)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Adding the column comes first, so if depts_can_book already exists the ALTER fails and the
    ''' whole conversion is skipped. The function has no Return statement, so it returns Nothing.
    ''' </summary>
    Function Upgrade_DesksTable(cn) As String

        Try
            ' add new booking field
            Dim sqlstring As String = "alter Table [_Desks] add [depts_can_book] ntext"
            Dim mycmd = cn.CreateCommand
            mycmd.CommandText = sqlstring
            mycmd.ExecuteNonQuery()

            AddUpgradeFieldProp("depts_can_book", "Bookable By", "memo", False, "", "", "", False, False, False, False, "desk", 18, cn)

            ' make all existing desks bookable by everyone - since we (should) have already established that db version is ver#100 then all desks should be bookable
            sqlstring = "UPDATE [_Desks] SET [depts_can_book] = '[all]' where [bookable] = 'true' OR [bookable] = 1"
            ' Desks with bookable stored as 'true' or 1 get '[all]' before the column is dropped.
            mycmd = cn.CreateCommand
            mycmd.CommandText = sqlstring
            mycmd.ExecuteNonQuery()

            ' delete bookable field
            sqlstring = "alter Table [_Desks] drop column [bookable]"
            ' The bookable column is dropped only after its values are copied above. Reversing
            ' these steps would lose which desks were bookable.
            mycmd = cn.CreateCommand
            mycmd.CommandText = sqlstring
            mycmd.ExecuteNonQuery()

            ' This removes the form property row for the dropped column.
            sqlstring = "delete from [_FieldProperties] where [fieldname]='bookable' and [formtype]='desk'"
            mycmd = cn.CreateCommand
            mycmd.CommandText = sqlstring
            mycmd.ExecuteNonQuery()


            mycmd.Dispose()

        Catch ex As Exception
        End Try

        ' change the Display name for depts_can_book if it has been upgraded - only rename if not customised by user
        Try
            ' This runs in its own Try, so it also runs when the conversion block was skipped. It
            ' changes only rows that still have the old default name.
            Dim sqlstring As String = "UPDATE [_FieldProperties] SET [DisplayName] = 'Bookable By' WHERE [FieldName] = 'depts_can_book' AND [FormType] = 'desk' AND [DisplayName] = 'Departments Can Book'"
            Dim mycmd = cn.CreateCommand
            mycmd.CommandText = sqlstring
            mycmd.ExecuteNonQuery()
            mycmd.Dispose()

        Catch
        End Try

    End Function


End Class
