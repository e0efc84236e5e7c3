Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Data.Sql
Imports System.IO
Imports System.Net.Mail
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.UI

Partial Public Class DetailForm
    Inherits Page


    ''' <summary>
    ''' Works out which header icons and buttons the detail form shows from the mode, form type,
    ''' session permissions and picture state, then writes them as one HTML string into
    ''' divDetailFormButtons. In live mode MyReader must already be on the record's row, because its
    ''' columns are read for the move, booking, employee, asset and desk cases; cn is used only for
    ''' category lookups on bookings.
    ''' </summary>
    Public Sub ShowHideDetailButtons(sProjectName As String, _
                                     ByVal sMode As String, _
                                     ByVal bPictureLoaded As Boolean, _
                                     ByVal bPictureLocked As Boolean, _
                                     ByVal sRecID As String, _
                                     ByVal sFormType As String, _
                                     ByVal MyReader As Object, _
                                     ByVal cn As Object)

        ' Every flag starts False and only the mode branch below can set it; the picture checks
        ' further down can only clear flags, never set them.
        Dim EditButton As Boolean = False
        Dim DeleteButton As Boolean = False
        Dim SaveButton As Boolean = False
        Dim CancelButton As Boolean = False
        Dim UploadButton As Boolean = False
        Dim DeletePictureButton As Boolean = False
        Dim sHeading As String = ""
        Dim sButtonsHTML As String = ""
        Dim sBookingCategory As String = ""
        'sMode = live, new, edit

        If sMode = "live" Then

            ' The permissions object is fetched from Session under the key project name plus
            ' "_Permissions" and read late-bound, so each property named here must exist on
            ' whatever object is stored there.
            If sFormType = "employee" And Session(sProjectName & "_Permissions").Manage_Employees = True Then
                EditButton = True
            End If


            ''asset
            If sFormType = "asset" And Session(sProjectName & "_Permissions").Manage_Assets = True Then
                EditButton = True
            End If


            ''desks
            If sFormType = "desk" And Session(sProjectName & "_Permissions").Manage_Desks = True Then
                EditButton = True
            End If

            If sFormType = "move" Then
                ' Move records get their edit right from CanManageMove, judged against the
                ' employee on the move rather than a session flag.
                If CanManageMove(sProjectName, "" & MyReader.Item("employee_id"), cn) Then
                    EditButton = True
                End If
            End If

            If sFormType = "request" And Session(sProjectName & "_Permissions").Request_Service = True Then
                EditButton = True
            End If

            ''booking
            If sFormType = "booking" And Session(sProjectName & "_Permissions").Can_Book = True Then

                ' Without Book_For_Others, a user may edit or delete only their own bookings; the
                ' usernames are compared case-insensitively, so "JSmith" on the record matches a
                ' session user "jsmith".
                If Session(sProjectName & "_Permissions").Book_For_Others = False Then
                    'check permission etc. to make sure they have permission to modify this record
                    If LCase("" & MyReader.Item("username")) = LCase(Session(sProjectName & "_username")) Then
                        EditButton = True
                        DeleteButton = True
                    End If
                Else
                    EditButton = True
                    DeleteButton = True
                End If

            End If

            ' The recname attribute carries a display name for employees, assets and desks; an
            ' employee's is first and last name joined by one space.
            If sFormType = "employee" Then
                divDetailFormBody.Attributes("recname") = MyReader.Item("firstname") _
                                              & " " _
                                              & MyReader.Item("lastname")
            End If


            If sFormType = "asset" Then
                divDetailFormBody.Attributes("recname") = "" _
                                              & MyReader.Item("name")
            End If


            If sFormType = "desk" Then
                divDetailFormBody.Attributes("recname") = "" _
                                              & MyReader.Item("deskname")
            End If

        ElseIf sMode = "edit" Then
            ' In edit mode Save always appears; Cancel appears for every form type except move;
            ' upload and remove picture still depend on the picture checks below.
            SaveButton = True
            If sFormType <> "move" Then
                CancelButton = True
            End If

            UploadButton = True
            DeletePictureButton = True

        ElseIf Not (sFormType = "booking" And sMode = "new") _
                    AndAlso Not (sFormType = "move" And sMode = "new") _
                    AndAlso (sMode = "editprofile" Or sMode = "new") Then

            ' Reached for editprofile and for new records other than bookings and moves, which
            ' therefore get no Save button from here. Any other mode leaves every flag False, so
            ' only a heading can appear; for example sMode "new" with sFormType "asset" gives
            ' Save, Add Picture and Remove Picture.
            SaveButton = True
            UploadButton = True
            DeletePictureButton = True
        End If

        ' These checks run after the mode branches and override them: picture buttons need a
        ' loaded picture and must not be locked.
        If Not bPictureLoaded Then UploadButton = False
        If Not bPictureLoaded Then DeletePictureButton = False

        If bPictureLocked Then UploadButton = False
        If bPictureLocked Then DeletePictureButton = False


        If (sFormType = "booking") Then
            If (sMode = "new") Then
                ' A new booking has no record yet, so its category comes from the desk id posted
                ' in parm4; an existing booking looks its category up through sRecID.
                sBookingCategory = _Misc.GetCatNameFromDeskID(Request.Form("parm4"), cn)
                sHeading = "<div class=""DetailFormHeading"">" & sBookingCategory & " Booking</div>"
            Else
                sBookingCategory = _Misc.GetCatNameFromBookingID(sRecID, cn)
                sHeading = "<div class=""DetailFormHeading"">" & sBookingCategory & " Booking</div>"
            End If
        End If

        If (sFormType = "move") Then
            sHeading = "<div class=""DetailFormHeading"">Move Request</div>"
            ' Move and request forms also get a top border and margin on the fields div to
            ' separate it from the heading.
            divDetailFormFields.Style("border-top") = "1px solid #3c3c42"
            divDetailFormFields.Style("margin-top") = "5px"
        End If

        If (sFormType = "request") Then
            sHeading = "<div class=""DetailFormHeading"">Service Request</div>"
            divDetailFormFields.Style("border-top") = "1px solid #3c3c42"
            divDetailFormFields.Style("margin-top") = "5px"
        End If

        If sHeading <> "" Then
            ' The heading goes in first so it comes before the icons, which follow in this order:
            ' edit, copy link, delete, save, cancel, add picture, remove picture.
            sButtonsHTML = sButtonsHTML & sHeading
        End If

        ' Edit icon — only in live mode; opens inline form edit
        If EditButton Then
            sButtonsHTML = sButtonsHTML _
                            & "<span class=""sm-edit-btn"" onclick=""ShowDetailForm('" & sRecID & "','edit','" & sFormType & "')"" title=""Edit""><svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><path d=""M11 4H4a2 2 0 0 0-2 2v14a2 2 0 0 0 2 2h14a2 2 0 0 0 2-2v-7""/><path d=""M18.5 2.5a2.121 2.121 0 0 1 3 3L12 15l-4 1 1-4 9.5-9.5z""/></svg></span>"
        End If

        ' Copy-link icon — live mode only, entity pages only
        If sMode = "live" AndAlso (sFormType = "employee" OrElse sFormType = "desk" _
                                   OrElse sFormType = "asset" OrElse sFormType = "booking") Then
            ' Maps the form type to the hash prefix the page navigates by; only employee differs,
            ' using "emp". For example desk 42 gives "#desk_42".
            Dim sNavPage As String = ""
            Select Case sFormType
                Case "employee" : sNavPage = "emp"
                Case "desk" : sNavPage = "desk"
                Case "asset" : sNavPage = "asset"
                Case "booking" : sNavPage = "booking"
            End Select
            ' The click handler drops any fragment already on the current URL, copies URL plus the
            ' new fragment, turns the icon green for two seconds on success and ignores a
            ' clipboard failure.
            Dim sCopyOnclick As String = _
                "(function(el){" _
              & "navigator.clipboard.writeText(" _
              &   "window.location.href.split('#')[0]+'#" & sNavPage & "_" & sRecID & "')" _
              & ".then(function(){el.style.color='#28a745';setTimeout(function(){el.style.color='';},2000);})" _
              & ".catch(function(){});" _
              & "})(this);"
            sButtonsHTML = sButtonsHTML _
                & "<span class=""sm-icon-circle"" title=""Copy link"" " _
                & "onclick=""" & sCopyOnclick & """><svg xmlns=""http://www.w3.org/2000/svg"" width=""16"" height=""16"" viewBox=""0 0 24 24"" fill=""none"" stroke=""currentColor"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><path d=""M10 13a5 5 0 0 0 7.54.54l3-3a5 5 0 0 0-7.07-7.07l-1.72 1.71""/><path d=""M14 11a5 5 0 0 0-7.54-.54l-3 3a5 5 0 0 0 7.07 7.07l1.71-1.71""/></svg></span>"
        End If

        ' DeleteButton is only ever set on the live booking path, so this always calls
        ' DeleteBooking.
        If DeleteButton Then
            sButtonsHTML = sButtonsHTML _
                            & "<span class=""sm-delete-btn"" onclick=""DeleteBooking('" & sRecID & "')"" title=""Delete""><svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><polyline points=""3 6 5 6 21 6""/><path d=""M19 6l-1 14H6L5 6""/><line x1=""10"" y1=""11"" x2=""10"" y2=""17""/><line x1=""14"" y1=""11"" x2=""14"" y2=""17""/><path d=""M9 6V4h6v2""/></svg></span>"

        End If

        If SaveButton Then
            ' Passing the mode lets SaveDetailForm tell a new record from an edit of an existing
            ' one.
            sButtonsHTML = sButtonsHTML _
                            & "<button id=""btnDetailFormSaveButton"" type=""button"" class=""btn btn-success btn-sm"" style=""margin-right:6px"" onclick=""SaveDetailForm('" & sRecID & "','" & sMode & "','" & sFormType & "')"">Save</button>"
        End If

        If CancelButton Then
            ' Cancel redisplays the same record in live mode, with a fourth argument of true.
            sButtonsHTML = sButtonsHTML _
                            & "<button type=""button"" class=""btn btn-cancel btn-sm"" onclick=""ShowDetailForm('" & sRecID & "','live','" & sFormType & "',true)"">Cancel</button>"
        End If

        If UploadButton Then
            sButtonsHTML = sButtonsHTML _
                                    & "<span class=""sm-add-btn"" title=""Add Picture"" onclick=""UploadFile('" & sFormType & "', '" & sRecID & "')""><svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><rect x=""3"" y=""3"" width=""18"" height=""18"" rx=""2""/><circle cx=""8.5"" cy=""8.5"" r=""1.5""/><path d=""M21 15l-5-5L5 21""/></svg></span>"
        End If


        If DeletePictureButton Then
            sButtonsHTML = sButtonsHTML _
                                    & "<span class=""sm-delete-btn"" title=""Remove Picture"" onclick=""DeleteFormPicture('" & sRecID & "', '" & sFormType & "')""><svg xmlns=""http://www.w3.org/2000/svg"" width=""14"" height=""14"" viewBox=""0 0 24 24"" fill=""none"" stroke=""#fff"" stroke-width=""2.5"" stroke-linecap=""round"" stroke-linejoin=""round"" style=""display:block;pointer-events:none;""><rect x=""3"" y=""3"" width=""18"" height=""18"" rx=""2""/><line x1=""9"" y1=""9"" x2=""15"" y2=""15""/><line x1=""15"" y1=""9"" x2=""9"" y2=""15""/></svg></span>"
        End If

        'buttons div


        divDetailFormButtons.InnerHtml = sButtonsHTML

    End Sub


    ''' <summary>
    ''' Loads the field definitions for a form type from _FieldProperties in their [order] and
    ''' appends one string array per field to the caller's Fields list; nothing is returned. Each
    ''' array is laid out as GetField_Edit reads it: name, type, required attribute, default, list
    ''' items, locked, hidden categories, alias used as label.
    ''' </summary>
    Public Function GetFieldsArray(ByVal cn As Object, _
                                   ByVal sRecID As String, _
                                   ByVal sFormType As String, _
                                   ByVal sMode As String, _
                                   ByVal Fields As List(Of String()), _
                                   ByVal sProjectName As String) As Object

        Dim SQLselect As String

        ' The profile-editing branch is checked first, so an employee editing their own profile
        ' sees only fields flagged for it, minus the supervisor field, whatever their admin
        ' rights. Otherwise users without View_Admin_Fields see only fields whose adminonly is
        ' false, 0 or null. The flags are matched both as the text 'True' and as 1.
        If sFormType = "employee" And sMode = "editprofile" Then
            SQLselect = "Select * from [_FieldProperties] where [formtype] = @formtype and ([editprofile] = 'True' OR [editprofile] = 1) and LOWER([fieldname]) <> 'sys_supervisor_id' order by [order]"
        ElseIf Session(sProjectName & "_Permissions").View_Admin_Fields <> True Then
            SQLselect = "SELECT * from [_FieldProperties] where ([formtype] = @formtype) AND ([adminonly] = 'False' OR [adminonly] = 0 OR [adminonly] IS NULL) order by [order]"
        Else
            SQLselect = "Select * from [_FieldProperties] where [formtype] = @formtype order by [order]"
        End If

        Dim cmd As Object = cn.CreateCommand
        cmd.CommandText = SQLselect
        cmd.Parameters.AddWithValue("@formtype", sFormType)

        Dim MyReader As Object = cmd.ExecuteReader

        Do While MyReader.Read
            Dim sFieldName As String = "" & MyReader("fieldname")
            Dim sFieldType As String = LCase("" & MyReader("fieldtype"))

            Dim sRequired As String = ""
            ' sRequired is an HTML attribute string, not a boolean; GetField_Edit places it inside
            ' the input tags, and a null or false Required gives an empty string.
            If Not IsDBNull(MyReader("Required")) AndAlso MyReader("Required") = True Then
                sRequired = "fieldrequired='true'"
            End If

            Dim bLocked As Boolean = False
            ' The stored Locked flag is applied only for users without Edit_Locked_Fields; for
            ' them, or when the column is null, the field stays unlocked.
            If Not IsDBNull(MyReader("Locked")) AndAlso Session(sProjectName & "_Permissions").Edit_Locked_Fields <> True Then
                bLocked = MyReader("Locked")
            End If

            Dim sDefaultValue As String = "" & MyReader("defaultvalue")
            Dim sAlias As String = "" & MyReader("alias")
            Dim sListItems As String = "" & MyReader("ListItems")
            ' Lowercased once here so the hidecategories attribute written on the field row is
            ' always lowercase.
            Dim sHideCategories As String = LCase("" & MyReader("HideCategories"))

            If LCase(sFieldName) = "category" AndAlso (sFormType = "booking" And sMode = "new") Then
                ' On a new booking the category field defaults to the category of the desk posted
                ' in parm4.
                sDefaultValue = _Misc.GetCatNameFromDeskID(Request.Form("parm4"), cn)
            End If

            ' A booking's desk label is replaced by the category name, unless the alias ends in
            ' ".png", which GetField_Edit renders as an icon image and so must keep its path.
            If LCase(sFieldName) = "desk" And sFormType = "booking" AndAlso LCase(Right(sAlias, 4)) <> ".png" Then
                If sMode = "new" Then
                    sAlias = _Misc.GetCatNameFromDeskID(Request.Form("parm4"), cn)
                Else
                    sAlias = _Misc.GetCatNameFromBookingID(sRecID, cn)
                End If
            End If

            ' CStr turns the locked flag into "True" or "False"; GetField_Edit converts it back to
            ' Boolean.
            Fields.Add(New String() {sFieldName, sFieldType, sRequired, sDefaultValue, sListItems, CStr(bLocked), sHideCategories, sAlias})
        Loop

        ' The reader is closed before returning, which frees the connection for the caller's next
        ' query on cn.
        MyReader.Close()
        cmd.Dispose()

    End Function

End Class
