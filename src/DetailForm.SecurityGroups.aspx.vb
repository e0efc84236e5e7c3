' Builds HTML fragments for the detail page: a security-group dropdown read from the
' _SecurityGroups table, and a multi-line address from an employee reader row. Both functions
' return markup strings and HTML-encode every database value they output. The caller supplies an
' open connection or an already positioned reader.
Imports System.Net.Http
Imports System.Web.Http
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Threading.Thread
Imports HtmlAgilityPack
Imports System.Net.Mail
Partial Public Class DetailForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns a select inside a fldValue div. An id with no matching row falls back to "public".
    ''' An empty id preselects the row whose group name is "staff", compared case-insensitively.
    ''' </summary>
    Public Function BuildSecurityGroupList(ByVal cn As Object,
                                           ByVal sSecurityGroup_id As String) As String

        Dim sql As String
        Dim cmd As Object
        Dim reader As Object

        ' The existence check runs first, so a stale id is replaced before the list is built and
        ' compared against each row.
        If sSecurityGroup_id <> "" Then
            sql = "SELECT * from [_SecurityGroups] " &
                            "where [securitygroup_id] = @securitygroup_id"
            cmd = cn.CreateCommand()
            cmd.CommandText = sql
            Dim prm As Object = cmd.CreateParameter()
            prm.ParameterName = "@securitygroup_id"
            prm.Value = sSecurityGroup_id
            cmd.Parameters.Add(prm)
            reader = cmd.ExecuteReader()
            If reader.Read() = False Then
                sSecurityGroup_id = "public"
            End If
            ' The first reader is closed before the second command runs on the same connection.
            reader.Close()
            cmd.Dispose()
        End If

        sql = "SELECT * from [_SecurityGroups]"
        cmd = cn.CreateCommand()
        cmd.CommandText = sql
        reader = cmd.ExecuteReader()

        Dim s As String = ""

        While reader.Read()
            Dim sSelected As String = ""
            If sSecurityGroup_id = reader("securitygroup_id") Then
                sSelected = " selected "
            ElseIf sSecurityGroup_id = "" And LCase("" & reader("security group")) = "staff" Then
                sSelected = " selected "
            End If
            s = s & "<option value=""" & HttpUtility.HtmlEncode("" & reader("securitygroup_id")) & """" & sSelected & ">" & HttpUtility.HtmlEncode("" & reader("security group")) & "</option>"
        End While
        reader.Close()
        cmd.Dispose()

        Dim sHTML As String = "<div class=""fldValue"">" &
                    "<select fieldname=""securitygroup_id"" class=""nodrag"" fieldtype=""list"" onchange=""FieldChanged(this)"">" & s & "</select></div>"

        BuildSecurityGroupList = sHTML

    End Function



    ''' <summary>
    ''' Puts the street on one line, city, state and zip joined by ", " on the next, and the country
    ''' last. It returns "" when all five fields are blank after encoding.
    ''' </summary>
    Public Function GetEmpAddress_Live(ByVal EmpReader As Object) As String

        Dim s1 As String = HttpUtility.HtmlEncode("" & EmpReader("address"))
        Dim s2 As String = HttpUtility.HtmlEncode("" & EmpReader("city"))
        Dim s3 As String = HttpUtility.HtmlEncode("" & EmpReader("state"))
        Dim s4 As String = HttpUtility.HtmlEncode("" & EmpReader("zip"))
        Dim s5 As String = HttpUtility.HtmlEncode("" & EmpReader("country"))
        Dim s6 As String

        If s1 = "" And s2 = "" And s3 = "" And s4 = "" And s5 = "" Then
            GetEmpAddress_Live = ""
        Else
            If s1 <> "" Then
                s6 = s6 & s1 & "<br/>"
            End If
            If s2 <> "" Then
                s6 = s6 & s2 & ", "
            End If
            If s3 <> "" Then
                s6 = s6 & s3 & ", "
            End If
            If s4 <> "" Then
                s6 = s6 & s4 & ", "
            End If
            ' This trims the separator left after the last of city, state or zip. For example,
            ' "Austin" with an empty state and zip "78701" gives "Austin, 78701, ", which becomes
            ' "Austin, 78701".
            If Right(s6, 2) = ", " Then
                s6 = Left(s6, Len(s6) - 2)
            End If
            If s2 <> "" Or s3 <> "" Or s4 <> "" Then
                s6 = s6 & "<br/>"
            End If
            If s5 <> "" Then
                s6 = s6 & s5 & "<br/>"
            End If
            If Right(s6, 2) = ", " Then
                s6 = Left(s6, Len(s6) - 2)
            End If
            GetEmpAddress_Live = s6
        End If

    End Function
End Class
