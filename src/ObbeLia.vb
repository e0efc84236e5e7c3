Imports System.Web, System.Data.SQLite, System.Data.OleDb, System.IO, System.Xml, System.Security.Cryptography, System.Text
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Net.Http
Imports System.Security.Claims

''' <summary>
''' Every flag starts False, so a role grants only the rights set explicitly; Tools.aspx reads
''' Edit_Side_Menu from the session entry "&lt;project&gt;_Permissions".
''' </summary>
Public Class Permissions
    Public Manage_Employees As Boolean = False
    Public Manage_Desks As Boolean = False
    Public Manage_Assets As Boolean = False
    Public Request_Move As Boolean = False
    Public Manage_Moves As Boolean = False
    Public Approve_Team_Moves As Boolean = False
    Public Can_Book As Boolean = False
    Public Book_For_Others As Boolean = False
    Public Request_Service As Boolean = False
    Public Manage_Service_Requests As Boolean = False
    Public Edit_Fields As Boolean = False
    Public Edit_Locked_Fields As Boolean = False
    Public View_Admin_Fields As Boolean = False
    Public Edit_Side_Menu As Boolean = False
    Public View_Recycle_Bin As Boolean = False
End Class

''' <summary>
''' The counters start at zero and Unmatched starts with no entries, so a new instance reports
''' nothing until a caller fills it in.
''' </summary>
Public Class SupervisorLinkSummary
    Public Linked As Integer = 0
    Public NotFound As Integer = 0
    Public NotChecked As Integer = 0
    Public Unmatched As New List(Of String)
End Class

''' <summary>
''' The rules are held as text, not numbers, so callers must convert them before comparing them with
''' dates or counts.
''' </summary>
Public Class BookingRules
    Public Booking_Allowed_Days As String = ""
    Public Booking_Max_Advance_Days As String = ""
    Public Booking_Max_Active As String = ""
End Class
