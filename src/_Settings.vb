''' <summary>
''' Plain settings holders with public fields and no logic. ADDomainSettings groups server, filter,
''' credential and SSL values; its strings default to empty and SSL defaults to off. ProjectSettings
''' keeps every per-project option as a string, including flags and numbers. Only autorefresh has a
''' default ("true"); every other field stays Nothing until assigned.
''' </summary>
Public Class ADDomainSettings

    Public Server As String = ""
    Public Filter As String = ""
    Public Username As String = ""
    Public Password As String = ""
    Public UseSSL As Boolean = False

End Class

Public Class ProjectSettings

    Public restricted As String
    Public allowfieldhtml As String
    Public showsidemenu As String
    Public autorefresh As String = "true"
    Public restrictbookings As String
    Public theme As String
    Public mapkey As String

    Public maxsearchrows As String
    Public activitylogevents As String
    Public enableicalfor As String
    Public smtpserver As String
    Public smtpusername As String
    Public smtppassword As String
    Public smtpenablessl As String
    Public smtpport As String
    Public smtpfromemail As String
    Public ssoenabled As String
    Public ssofallbackenabled As String
    Public ssoautoprovision As String
    Public ssoemailfield As String
    Public timezone As String
    Public dateformat As String
    Public deskicon As String
    Public teamspresence As String
    Public azurecloud As String
    Public emailprovider As String
    Public emailapikey As String
    Public emaildomain As String
    Public bookingnotifications As String
    Public notificationevents As String
    Public emailnotificationevents As String

End Class
