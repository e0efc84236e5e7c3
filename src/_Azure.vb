Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Microsoft.Identity.Client

Module _Azure
	'Declare Interface to Microsoft EntraID to manage Staff Group membership and verify login.
	'Rewritten to use MSAL instead of ADAL on 7/8/2019 because of =>
	'https://devblogs.microsoft.com/azuregov/support-timeline-update-for-the-azure-ad-authentication-library-adal-and-related-net-client-libraries/
	Public Sub GetAzureSettings(ByRef Az_ClientID As String, ByRef Az_ClientSecret As String, ByRef Az_Tenant As String, ByRef Az_Filter As String, ByRef Az_Group As String, ByRef Az_Nested As String, ByRef Az_Username As String, cn As Object)
		Dim sSQL = "SELECT * FROM _Properties"

		Dim cmd = cn.CreateCommand()
		cmd.CommandText = sSQL
		Dim rs = cmd.ExecuteReader()
		Do While rs.Read()
			' Property names match case-insensitively. A parameter is assigned only when its row
			' exists, so otherwise the caller's value stays. If names repeat, the last row read
			' wins.
			If LCase("" & rs.item("Property")) = "azureclientid" Then Az_ClientID = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azureclientsecret" Then Az_ClientSecret = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azuretenant" Then Az_Tenant = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azurefilter" Then Az_Filter = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azuregroup" Then Az_Group = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azurenested" Then Az_Nested = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azureusername" Then Az_Username = "" & rs.item("value")
		Loop
		rs.Close()
		cmd.Dispose()

		If Az_ClientSecret <> "" Then
			Try
				' If decryption throws, the secret is kept exactly as stored in the table.
				Az_ClientSecret = _Misc.Crypto.DecryptSecure(Az_ClientSecret)
			Catch ex As Exception : End Try
		End If

		Return
	End Sub

	Public Function GetAzureSetting(cn As Object, sProperty As String) As String
		'Added 1/31/2022
		'Replaces GetAzureSettings
		'Handy but not bulk items
		Try
			Dim cmd = cn.CreateCommand()
			cmd.CommandText = "SELECT [value] FROM [_Properties] WHERE [property] = @prop"
			cmd.Parameters.AddWithValue("@prop", sProperty)

			Dim xValue = cmd.ExecuteScalar()
			cmd.Dispose()

			' ExecuteScalar gives Nothing when no row matches and DBNull when the value is null.
			' Both cases, and any error, come back as "".
			If xValue Is Nothing OrElse TypeOf xValue Is DBNull Then Return ""

			Return "" & xValue
		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Same as GetAzureSettings but reads the *_test properties. The secret is returned without
	''' decryption.
	''' </summary>
	Public Sub GetAzureSettings_Test(ByRef Az_ClientID As String, ByRef Az_ClientSecret As String, ByRef Az_Tenant As String, ByRef Az_Filter As String, ByRef Az_Group As String, ByRef Az_Nested As String, ByRef Az_Username As String, cn As Object)
		Dim sSQL = "SELECT * FROM _Properties"

		Dim cmd = cn.CreateCommand()
		cmd.CommandText = sSQL
		Dim rs = cmd.ExecuteReader()
		Do While rs.Read()
			If LCase("" & rs.item("Property")) = "azureclientid_test" Then Az_ClientID = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azureclientsecret_test" Then Az_ClientSecret = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azuretenant_test" Then Az_Tenant = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azurefilter_test" Then Az_Filter = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azuregroup_test" Then Az_Group = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azurenested_test" Then Az_Nested = "" & rs.item("value")
			If LCase("" & rs.item("Property")) = "azureusername_test" Then Az_Username = "" & rs.item("value")
		Loop
		rs.Close()
		cmd.Dispose()

		Return
	End Sub

	' -------------------------------------------------------------------------------
	'
	'		Azure Sovereign Cloud  (US Gov, etc.)
	'
	'		Purpose:  Allows us to support multiple Azure clouds via a single codebase
	'		Startup date: 3/23/2026
	'
	'		NOTE!  Changing clouds on the Properties page CAN be brutal
	'		All Users and Groups must be manually moved from the old cloud to the new cloud
	'	-------------------------------------------------------------------------------
	Public Function GetAzureCloud(cn) As String
		' A missing AzureCloud setting yields "", which every helper below treats as the
		' commercial cloud.
		Return LCase(Trim(GetAzureSetting(cn, "AzureCloud")))
	End Function

	Public Function AzureLoginHost(sCloud As String) As String
		' Only "usgov", ignoring case and surrounding spaces, selects the US-government cloud. Any
		' other value, including empty, selects commercial.
		If LCase("" & Trim("" & sCloud)) = "usgov" Then
			Return "https://login.microsoftonline.us"
		End If

		Return "https://login.microsoftonline.com"
	End Function

	Public Function AzureGraphHost(sCloud As String) As String
		If LCase("" & Trim("" & sCloud)) = "usgov" Then
			Return "https://graph.microsoft.us"
		End If

		Return "https://graph.microsoft.com"
	End Function

	Public Function AzureQualifyScope(sScope As String, sCloud As String) As String
		If LCase("" & Trim("" & sCloud)) <> "usgov" Then Return sScope

		Select Case LCase(Trim(sScope))
			Case "openid", "profile", "email", "offline_access"
				Return sScope
		End Select

		If LCase(sScope).StartsWith("http") Then Return sScope

		Return AzureGraphHost(sCloud) & "/" & sScope
	End Function

	' -------------------------------------------------------------------------------
	'	Purpose:	Builds a URI for Azure authentication
	'	Called by: 	Azure.aspx.vb
	'	Called by:	Cron2.aspx.vb
	'	Calls:		None
	'	16150421, 		created
	'Updated to V2 endpoint on 6/19/2024
	'	-------------------------------------------------------------------------------
	Public Function AzureBuildAuthURL(sTenant As String, sClientID As String, sRedirectURI As String, sScope As String, sState As String, Optional sLoginHint As String = "", Optional sCloud As String = "") As String
		' Scopes are separated by single spaces. Each one is qualified for the cloud before the
		' list is joined back together.
		Dim scopes = sScope.Split(" "c)
		For i = 0 To scopes.Length - 1
			scopes(i) = AzureQualifyScope(scopes(i), sCloud)
		Next
		sScope = String.Join(" ", scopes)
		Dim sURL As String
		' With response_mode=form_post, the code and state come back as a POST to the redirect
		' URI, not in the query string.
		sURL = AzureLoginHost(sCloud) & "/" & Uri.EscapeDataString(sTenant) & "/oauth2/v2.0/authorize?" &
		"client_id=" & Uri.EscapeDataString(sClientID) &
		"&response_type=code" &
		"&redirect_uri=" & Uri.EscapeDataString(sRedirectURI) &
		"&response_mode=form_post" &
		"&scope=" & Uri.EscapeDataString(sScope) &
		"&state=" & Uri.EscapeDataString(sState)
		If sLoginHint <> "" Then
			sURL = sURL & "&login_hint=" & Uri.EscapeDataString(sLoginHint)
		End If
		Return sURL
	End Function

	' -------------------------------------------------------------------------------
	'	Purpose: 	Exchanges an Azure authorization code for an AUTHENTICATION resuult code
	'	Called by: Azure.aspx.vb
	'	Calls:		None
	'	16150421, 		created
	'	9/27/2017, 		Updated to use Microsoft Standard for authentication (MSAL), not ADAL.
	'Updated to V2 endpoint on 6/19/2024
	'3/23/2026.  Now supports Commercial and USGov clouds
	' -------------------------------------------------------------------------------
	Public Function AzureAcquireToken(sClientID As String, sClientSecret As String, sTenant As String, sRedirectURI As String, sAuthCode As String, scopes As String(), Optional sCloud As String = "") As AuthenticationResult
		' This sets the protocol for every ServicePointManager connection in the process, not just
		' this call.
		System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
		Dim builder As ConfidentialClientApplicationBuilder = ConfidentialClientApplicationBuilder.Create(sClientID) _
			.WithClientSecret(sClientSecret) _
			.WithRedirectUri(sRedirectURI)

		If LCase("" & Trim("" & sCloud)) = "usgov" Then
			' The US-government cloud needs a full authority on its own login host. WithTenantId
			' keeps MSAL's default commercial host.
			builder = builder.WithAuthority(AzureLoginHost(sCloud) & "/" & sTenant, True)
		Else
			builder = builder.WithTenantId(sTenant)
		End If
		Dim app As IConfidentialClientApplication = builder.Build()

		Dim authResult As Microsoft.Identity.Client.AuthenticationResult
		' The scopes are copied into a new array, so the caller's array is left unchanged.
		Dim qScopes(scopes.Length - 1) As String
		For i = 0 To scopes.Length - 1
			qScopes(i) = AzureQualifyScope(scopes(i), sCloud)
		Next
		' This blocks until MSAL answers. Failures are not caught here and reach the caller.
		authResult = app.AcquireTokenByAuthorizationCode(qScopes, sAuthCode).ExecuteAsync().GetAwaiter().GetResult()
		Return authResult
	End Function

	' -------------------------------------------------------------------------------
	'	Purpose: 	Acquires a token to read data from directory using client credentials (app context)
	'	Called by: Groups and Properties page of Admin.aspx
	'	Calls:		None
	'	16150421, 			created
	'	'Updated to V2 endpoint on 6/19/2024
	'3/23/2026.  Now supports Commercial and USGov clouds
	' -------------------------------------------------------------------------------
	Public Function AzureAcquireTokenClientCredentials(sClientID As String, sClientSecret As String, sTenant As String, Optional sCloud As String = "") As String
		Try
			System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
			Dim builder As ConfidentialClientApplicationBuilder = ConfidentialClientApplicationBuilder.Create(sClientID) _
				.WithClientSecret(sClientSecret)
			If LCase("" & Trim("" & sCloud)) = "usgov" Then
				builder = builder.WithAuthority(AzureLoginHost(sCloud) & "/" & sTenant, True)
			Else
				builder = builder.WithTenantId(sTenant)
			End If
			Dim app As IConfidentialClientApplication = builder.Build()

			Dim scopes As String() = {AzureGraphHost(sCloud) & "/.default"}

			Return app.AcquireTokenForClient(scopes).ExecuteAsync().GetAwaiter().GetResult().AccessToken
		Catch ex As Exception
		End Try

		' Any failure returns "", so callers must treat an empty string as no token.
		Return ""
	End Function

End Module
