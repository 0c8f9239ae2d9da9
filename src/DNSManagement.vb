#Region "Imports"

Imports System.Management

#End Region

Public Class DNSManagement

#Region "Declarations"

	Private DnsServerName As String = ""
	Private DnsServerScope As ManagementScope = Nothing
	Public ReadOnly Property LastError
		Get
			Return _LastError
		End Get
	End Property

	''' <summary>
	''' Only a failed Connect sets this. A later success does not clear it.
	''' </summary>
	Private _LastError As String = Nothing
	Private _MaxAttempts As Long = 5

	''' <summary>
	''' Retries allowed after the first connect attempt.
	''' </summary>
	Public Property MaxAttempts() As Long
		Get
			Return _MaxAttempts
		End Get
		Set(ByVal value As Long)
			_MaxAttempts = value
		End Set
	End Property

	Private _RetrySleep As Long = 1000

	''' <summary>
	''' Pause between connect attempts, in milliseconds.
	''' </summary>
	Public Property RetrySleep() As Long
		Get
			Return _RetrySleep
		End Get
		Set(ByVal value As Long)
			_RetrySleep = value
		End Set
	End Property

#End Region

#Region "Public"
	''' <summary>
	''' Connects to the DNS server indicated or to the local machine if no server indicated.
	''' </summary>
	''' <param name="ServerName">IP or hostname of the DNS server</param>
	Public Sub Connect(Optional ByVal ServerName = "")

		Try

			If ServerName.Length > 0 Then

				'we connect to the specified server
				DnsServerName = ServerName

			Else

				'Connect to the default configured DNS server

				If DnsServerName = "" Then

					' Read only when no server name has been kept yet. A name set by an earlier
					' call is reused by later calls without one.
					DnsServerName = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Management DNS Server", "", "")

					If DnsServerName = "" Then
						'We use the local machine
						DnsServerName = "localhost"
					End If

				End If

			End If

			Dim connOptions As New ConnectionOptions
			connOptions.Authentication = AuthenticationLevel.Packet
			connOptions.Impersonation = ImpersonationLevel.Impersonate

			' Calls run under the caller's identity on the target server. With "localhost" the
			' path is \\localhost\root\MicrosoftDNS.
			DnsServerScope = New ManagementScope(String.Format("\\{0}\root\MicrosoftDNS", DnsServerName), connOptions)

			Dim bSuccessConnect As Boolean = False
			Dim bFailedConnect As Boolean = False
			Dim myCounter As Long = 0

			' With the defaults (5 and 1000) this makes up to 6 attempts with 5 one-second sleeps
			' between them. MaxAttempts 0 gives a single attempt.
			While bSuccessConnect = False And bFailedConnect = False
				Try
					DnsServerScope.Connect()
					bSuccessConnect = True
				Catch ex As Exception
					If myCounter >= _MaxAttempts Then
						bFailedConnect = True
						bSuccessConnect = False
						' The outer Catch takes this, so Connect never throws. Callers must check
						' IsConnected or LastError instead.
						Throw ex
					Else
						If bSuccessConnect = False And bFailedConnect = False Then
							Threading.Thread.Sleep(_RetrySleep)
							'increase

							myCounter += 1
						End If
					End If
				End Try
			End While

		Catch ex As Exception
			_LastError = ex.Message
			' Clearing the scope is what makes IsConnected return False after a failed connect.
			DnsServerScope = Nothing
		End Try
	End Sub

	''' <summary>
	''' Returns an indications of we have been able to connect to the target DNS server
	''' </summary>
	''' <returns>Returns an indication of we have connected to the DNS server</returns>
	Public Function IsConnected() As Boolean

		IsConnected = Not DnsServerScope Is Nothing

	End Function

	''' <summary>
	''' Deletes the specified zone.
	''' </summary>
	''' <param name="domainName">Name of the zone to delete</param>
	Public Sub DeleteZone(ByVal domainName As String)

		' Every zone with this name is deleted. If none matches, nothing happens.
		Dim query As String = "SELECT * FROM MicrosoftDNS_Zone WHERE Name = '" & EscapeWqlString(domainName) & "'"
		Dim q As New ObjectQuery(query)

		Using searcher As New ManagementObjectSearcher(DnsServerScope, q)
			Using coll As ManagementObjectCollection = searcher.Get()

				For Each obj As ManagementObject In coll
					Using obj
						obj.Delete()
					End Using
				Next
			End Using
		End Using

	End Sub

	''' <summary>
	''' Creates the zone using its name
	''' </summary>
	''' <param name="domainName">Name of the zone to create</param>
	''' <param name="domainDefaultIP">Optional IP address for the default A record of the zone</param>
	Public Sub CreateZone(ByVal domainName As String, Optional ByVal domainDefaultIP As String = Nothing)

		Dim path As New ManagementPath("MicrosoftDNS_Zone")

		Using managementClass As New ManagementClass(DnsServerScope, path, Nothing)
			' The zone is looked up first, so an existing zone is reported as an error rather than
			' passed to CreateZone.
			If Not IsLocalZone(DnsServerScope, domainName) Then

				'Set the method parameters.
				Using methodParams As ManagementBaseObject = managementClass.GetMethodParameters("CreateZone")
					methodParams("ZoneName") = domainName
					' ZoneType 0 asks for a primary zone.
					methodParams("ZoneType") = 0

					'Invoke the method on the DNS object. 
					managementClass.InvokeMethod("CreateZone", methodParams, Nothing)
				End Using

			Else

				Throw New Exception("The domain you are trying to add already exists on this server")

			End If
		End Using

		If Not String.IsNullOrEmpty(domainDefaultIP) Then
			Try
				' An empty HostName puts the record at the zone apex. If this fails, the zone
				' created above stays in place.
				ConfigureARecord(ZoneName:=domainName, HostName:="", IPAddress:=domainDefaultIP)
			Catch ex As Exception
				Throw New Exception("Failed to create the default ip address for the domain")
			End Try
		End If

	End Sub

	''' <summary>
	''' We configure an MX record for the domain
	''' </summary>
	''' <param name="ZoneName">Zone (Domain) to configure MX record on</param>
	''' <param name="FQHostName">Fully qualified domain name for resource</param>
	''' <param name="Preference">The preferences of the dns resource</param>
	Public Sub ConfigureMXRecord(ByVal ZoneName As String, ByVal FQHostName As String, Optional ByVal Preference As Long = 10)

		Dim path As New ManagementPath("MicrosoftDNS_MXType")

		Using managementClass As New ManagementClass(DnsServerScope, path, Nothing)

			'Set the method parameters.
			Using methodParams As ManagementBaseObject = managementClass.GetMethodParameters("CreateInstanceFromPropertyData")

				methodParams("DnsServerName") = DnsServerName
				methodParams("ContainerName") = ZoneName
				' The MX record is always owned by the zone apex.
				methodParams("OwnerName") = ZoneName
				methodParams("Preference") = Preference
				methodParams("MailExchange") = FQHostName

				managementClass.InvokeMethod("CreateInstanceFromPropertyData", methodParams, Nothing)
			End Using

		End Using

	End Sub

	''' <summary>
	''' We configure an A record for the domain
	''' </summary>
	''' <param name="ZoneName">Domain (Zone) to configure A record on</param>
	''' <param name="HostName">Resource Hostname we are trying to configure</param>
	''' <param name="IPAddress">IP Address on which to configure</param>
	Public Sub ConfigureARecord(ByVal ZoneName As String, ByVal HostName As String, ByVal IPAddress As String)

		Dim path As New ManagementPath("MicrosoftDNS_AType")

		Using managementClass As New ManagementClass(DnsServerScope, path, Nothing)

			'MicrosoftDNS_AType
			Using methodParams As ManagementBaseObject = managementClass.GetMethodParameters("CreateInstanceFromPropertyData")

				methodParams("DnsServerName") = DnsServerName
				methodParams("ContainerName") = ZoneName
				' For example, "mail" in "example.com" gives "mail.example.com". An empty or
				' Nothing HostName gives "example.com".
				methodParams("OwnerName") = IIf(Not String.IsNullOrEmpty(HostName), HostName & "." & ZoneName, ZoneName)
				methodParams("IPAddress") = IPAddress

				managementClass.InvokeMethod("CreateInstanceFromPropertyData", methodParams, Nothing)
			End Using
		End Using

	End Sub

	''' <summary>
	''' We configure an SRV record on the specified domain.
	''' </summary>
	''' <param name="DomainName">Domain (Zone) on which we will be configuraing the SRV record</param>
	''' <param name="OwnerName">Owner Name (Name of resource) of the SRV record</param>
	''' <param name="SRVDomainName">Domain Name of SRV record (default gateway)</param>
	''' <param name="PortNumber">Port Number where we will connect for domain</param>
	Public Sub ConfigureSRVRecord(ByVal DomainName As String, _
																ByVal OwnerName As String, _
																ByVal SRVDomainName As String, _
																ByVal PortNumber As Long)

		Dim path As New ManagementPath("MicrosoftDNS_SrvType")

		Using managementClass As New ManagementClass(DnsServerScope, path, Nothing)
			Using methodParams As ManagementBaseObject = managementClass.GetMethodParameters("CreateInstanceFromPropertyData")

				methodParams("DnsServerName") = DnsServerName
				methodParams("ContainerName") = DomainName
				' Unlike the A record, the owner name is used as given, so it must be the full
				' name. GetAutoDiscoverLookupForDomain builds one.
				methodParams("OwnerName") = OwnerName
				methodParams("SRVDomainName") = SRVDomainName
				methodParams("Port") = PortNumber
				' Priority and weight are always 0.
				methodParams("Priority") = 0
				methodParams("Weight") = 0

				managementClass.InvokeMethod("CreateInstanceFromPropertyData", methodParams, Nothing)
			End Using
		End Using

	End Sub

	''' <summary>
	''' We configure a canonical name record on the specified domain.
	''' </summary>
	''' <param name="DomainName">Domain (Zone) on which we will be configuraing the canonical name record</param>
	''' <param name="OwnerName">Owner Name (Name of resource) of the canonical name record</param>
	''' <param name="PrimaryName">Full Qualified Domain Name (Primary name).</param>
	Public Sub ConfigureCNAMERecord(ByVal DomainName As String, _
																ByVal OwnerName As String, _
																ByVal PrimaryName As String)

		Dim path As New ManagementPath("MicrosoftDNS_CNAMEType")

		Using managementClass As New ManagementClass(DnsServerScope, path, Nothing)
			Using methodParams As ManagementBaseObject = managementClass.GetMethodParameters("CreateInstanceFromPropertyData")
				methodParams("DnsServerName") = DnsServerName
				methodParams("ContainerName") = DomainName
				' Used as given, not joined to the zone name.
				methodParams("OwnerName") = OwnerName
				methodParams("PrimaryName") = PrimaryName
				managementClass.InvokeMethod("CreateInstanceFromPropertyData", methodParams, Nothing)
			End Using
		End Using

	End Sub

	''' <summary>
	''' Check if the zone exists on the given server or not
	''' </summary>
	''' <param name="ms">Scope of the DNS server to query</param>
	''' <param name="domainName">Name of the zone to look for</param>
	Public Function IsLocalZone(ByRef ms As ManagementScope, ByVal domainName As String) As Boolean

		Dim query As String = "SELECT * FROM MicrosoftDNS_Zone WHERE Name = '" & EscapeWqlString(domainName) & "'"
		Dim q As New ObjectQuery(query)

		Using searcher As New ManagementObjectSearcher(ms, q)
			Using coll As ManagementObjectCollection = searcher.Get()

				' Query errors are not caught here and reach the caller.
				IsLocalZone = coll.Count > 0
			End Using
		End Using

	End Function

	''' <summary>
	''' Check if the zone exists on the connected server or not
	''' </summary>
	''' <param name="domainName">Name of the zone to look for</param>
	Public Function IsLocalZone(ByVal domainName As String) As Boolean

		Try

			Dim query As String = "SELECT * FROM MicrosoftDNS_Zone WHERE Name = '" & EscapeWqlString(domainName) & "'"
			Dim q As New ObjectQuery(query)

			Using searcher As New ManagementObjectSearcher(DnsServerScope, q)
				Using coll As ManagementObjectCollection = searcher.Get()

					Return coll.Count > 0
				End Using
			End Using

		Catch ex As Exception
			' A query failure, including having no connection, reads as "zone not found".
			Return False
		End Try

	End Function
#End Region

#Region "Public Shared"

	Public Shared Function GetAutoDiscoverLookupForDomain(ByVal DomainName As String) As String
		' For example, "example.com" gives "_autodiscover._tcp.example.com", the owner name for an
		' SRV record.
		Return "_autodiscover._tcp." & DomainName
	End Function

#End Region

#Region "Private"

	Private Shared Function EscapeWqlString(ByVal value As String) As String
		If value Is Nothing Then Return ""
		' Backslashes are doubled before quotes are escaped, so the backslash added before a quote
		' is not doubled again. O'Br\x becomes O\'Br\\x. Nothing becomes an empty literal.
		Return value.Replace("\", "\\").Replace("'", "\'")
	End Function

#End Region

End Class
