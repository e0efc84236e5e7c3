' Builds the HTML for the desk field of a booking form. In "new" mode it picks a default desk:
' first the selected desk if it is still free, then the first free desk the user's department may
' book on the selected floor, then the first such desk on any floor. The list of taken desks comes
' from GetBookingUnAvailableDesks for the booking window and is filled before any candidate is
' checked. In other modes the desk comes from the booking row already open in assetReader. "live"
' mode returns only the encoded name, while other modes wrap it in an editable field with a
' dropdown and a link.
Imports System.Security.Cryptography
Imports HtmlAgilityPack
Imports System.IO.Compression
Imports System.Net.Http.Formatting
Imports System.Net.Mail
Imports System.Web

Partial Public Class DetailForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' cn must be an open connection. assetReader is read only outside "new" mode. The session key
    ''' sProjectName &amp; "_userdepartment" gives the department used for the bookability checks.
    ''' </summary>
    Public Function GetBookingDesk(sBookingID As String, assetReader As Object, cn As Object, sMode As String, sSelDeskID As String, sSelFloorID As String, sStart As String, sEnd As String, sProjectName As String) As String

        '######################################################
        '### Get Desk details

        Dim sSQL As String
        Dim cmd
        Dim dr

        Dim sDeskName As String = ""
        Dim sDeskID As String = ""
        Dim sFloorID As String = ""
        Dim sReturnHtml As String

        ' Holds desk IDs that are already taken in the window. Each candidate desk is looked up
        ' here with IndexOf, and a result of -1 means it is free.
        Dim arBookedAssetDesk As New ArrayList

        If sMode = "new" Then

            GetBookingUnAvailableDesks(cn, sEnd, sStart, arBookedAssetDesk)

            If sSelDeskID <> "" Then
                '###########################
                '### Load defaults - meaning something was selected but it has since been booked by another user.
                sSQL = "SELECT _Floors.FloorName, _Desks.deskname, _Desks.desk_id, _Desks.floor_id, _Employees.Id FROM  _Desks INNER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id"
                sSQL = sSQL + " where _Desks.desk_id = @seldeskid"
                cmd = cn.CreateCommand
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@seldeskid", sSelDeskID)
                dr = cmd.ExecuteReader
                If dr.Read = True Then
                    ' sDeskID is set even when the desk turns out to be taken. Only sDeskName
                    ' decides whether the floor and global fallbacks below run.
                    sDeskID = dr.Item("desk_id")
                    'check that the item is not in our unavailable array - defaults could be booked by another user in the meantime
                    If arBookedAssetDesk.IndexOf(sDeskID) = -1 Then
                        sDeskName = "" & HttpUtility.HtmlEncode("" & dr.Item("floorName")) & " - " & HttpUtility.HtmlEncode("" & dr.Item("deskname"))
                        sFloorID = dr.Item("floor_id")
                    End If
                End If
                ' Each reader is closed before the next query creates a new command on the same
                ' connection.
                dr.Close()
                cmd.Dispose()
            End If


            '###########################
            '### Load defaults - meaning a floor was selected
            '### Only load the first bookable desk on that floor.

            If sDeskName = "" And sSelFloorID <> "" Then
                sSQL = "SELECT _Floors.FloorName, _Desks.deskname, _Desks.desk_id, _Desks.floor_id, _Desks.depts_can_book, _Employees.Id FROM  _Desks INNER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id"
                sSQL = sSQL + " where _Desks.floor_id = @selfloorid"
                cmd = cn.CreateCommand
                cmd.CommandText = sSQL
                cmd.Parameters.AddWithValue("@selfloorid", sSelFloorID)
                dr = cmd.ExecuteReader
                Dim deptscanbookvalue As String
                While dr.Read
                    sDeskID = dr.Item("desk_id")
                    ' A null or empty depts_can_book becomes "[none]". That value matches neither
                    ' "[all]" nor a normal department name, so such desks are skipped.
                    deptscanbookvalue = "" & dr.item("depts_can_book")
                    If deptscanbookvalue = "" Then deptscanbookvalue = "[none]"
                    If arBookedAssetDesk.IndexOf(sDeskID) = -1 Then

                        ' The list is split on commas and compared exactly, without trimming. For
                        ' example, "Sales,HR" with user department "HR" gives index 1, so the desk
                        ' is bookable.
                        If deptscanbookvalue = "[all]" Or deptscanbookvalue.Split(",").ToList().IndexOf(Session(sProjectName & "_userdepartment")) > -1 Then
                            sDeskName = "" & HttpUtility.HtmlEncode("" & dr.Item("floorName")) & " - " & HttpUtility.HtmlEncode("" & dr.Item("deskname"))
                            sFloorID = dr.Item("floor_id")

                            ' The first qualifying row wins. The query has no ORDER BY, so which
                            ' desk that is depends on the order the database returns rows.
                            Exit While
                        End If

                    End If
                End While
                dr.Close()
                cmd.Dispose()
            End If

            ' This is the last resort: the same free-and-bookable test, applied across every desk
            ' on every floor.
            If sDeskName = "" Then
                sSQL = "SELECT _Floors.FloorName, _Desks.deskname, _Desks.desk_id, _Desks.floor_id, _Desks.depts_can_book, _Employees.Id FROM  _Desks INNER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id LEFT OUTER JOIN _Employees ON _Desks.desk_id = _Employees.Desk_id"
                cmd = cn.CreateCommand
                cmd.CommandText = sSQL
                dr = cmd.ExecuteReader
                Dim deptscanbookvalue As String
                While dr.Read
                    sDeskID = dr.Item("desk_id")
                    deptscanbookvalue = "" & dr.item("depts_can_book")
                    If deptscanbookvalue = "" Then deptscanbookvalue = "[none]"
                    If arBookedAssetDesk.IndexOf(sDeskID) = -1 Then
                        If deptscanbookvalue = "[all]" Or deptscanbookvalue.Split(",").ToList().IndexOf(Session(sProjectName & "_userdepartment")) > -1 Then
                            sDeskName = "" & HttpUtility.HtmlEncode("" & dr.Item("floorName")) & " - " & HttpUtility.HtmlEncode("" & dr.Item("deskname"))
                            sFloorID = dr.Item("floor_id")

                            Exit While
                        End If

                    End If
                End While
                dr.Close()
                cmd.Dispose()
            End If

        Else

            ' Concatenating with "" turns a null desk_id into an empty string instead of failing.
            sDeskID = "" & assetReader.Item("desk_id")

            sSQL = "SELECT _Desks.deskname, _Desks.floor_id, _Floors.FloorName FROM  _Desks INNER JOIN _Floors ON _Desks.floor_id = _Floors.floor_id where [desk_id] = @deskid"
            cmd = cn.CreateCommand
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("@deskid", sDeskID)
            dr = cmd.ExecuteReader
            If dr.Read = True Then
                sDeskName = "" & HttpUtility.HtmlEncode("" & dr.Item("floorname")) & " - " & HttpUtility.HtmlEncode("" & dr.Item("deskname"))
                sFloorID = "" & dr.Item("floor_id")
                If sMode = "live" Then
                    ' The desk ID is JavaScript-string-encoded and then attribute-encoded because
                    ' it sits in a JS string inside an HTML attribute.
                    sDeskName = "<a href=""javascript:void(0)"" onclick=""sethash('#desk_" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sDeskID)) & "')"">" & sDeskName & "</a>"
                End If
            End If
            dr.Close()
            cmd = Nothing

        End If

        ' Live output may be an empty string when the desk row is not found. No placeholder is
        ' produced in this mode.
        If sMode = "live" Then
            sReturnHtml = sDeskName
        Else
            If sDeskName = "" Then
                sReturnHtml = ""
                sReturnHtml = sReturnHtml & "<div class=""fldValue nodrag"">"
                ' deskid "none" marks the field as having no selectable desk, in place of a real
                ' ID.
                sReturnHtml = sReturnHtml & "<div fieldname=""desk_id"" deskid=""" & "none" & """ fieldtype=""readonly"">No Available Desks</div>"
                sReturnHtml = sReturnHtml & "</div>"
            Else


                sReturnHtml = ""
                sReturnHtml = sReturnHtml & "<div class=""fldValue nodrag"">"
                '###dropdown menu
                sReturnHtml = sReturnHtml & "<svg class=""imgdropdown"" xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" onclick=""" & "BuildPopupDeskList('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sBookingID)) & "','booking')" & """><polyline points=""6 9 12 15 18 9"" style=""pointer-events:none""/></svg>"
                '###hyperlink
                sReturnHtml = sReturnHtml & "<a href=""javascript:void(0)"" onclick=""sethash('#desk_' + $(this).find('div').attr('deskid'))"">"
                '###div
                sReturnHtml = sReturnHtml & "<div fieldname=""desk_id"" deskid=""" & HttpUtility.HtmlAttributeEncode(sDeskID) & """ floorid=""" & HttpUtility.HtmlAttributeEncode(sFloorID) & """ fieldtype=""readonly"" style=""display:inline-block"">"

                ' sDeskName was already HTML-encoded when it was built, so it is appended without
                ' further encoding.
                sReturnHtml = sReturnHtml & sDeskName
                sReturnHtml = sReturnHtml & "</div>"

                sReturnHtml = sReturnHtml & "</a>"
                sReturnHtml = sReturnHtml & "</div>"

            End If
        End If

        Return sReturnHtml

    End Function




End Class
