' Stand-in for the WMI provider of a Windows DNS Server (namespace root\MicrosoftDNS), for machines where
' System.Management cannot reach one. The server runs on this machine: each zone is a text file ZONE.dns in
' the folder that DNS_STUB_FOLDER names (else MicrosoftDNS in the temp folder), one record a line:
' owner, type, data. Only the members that DNSManagement calls are here.

Namespace Global.System.Management

	Public Enum AuthenticationLevel
		Packet
	End Enum

	Public Enum ImpersonationLevel
		Impersonate
	End Enum

	Public Class ConnectionOptions
		Public Property Authentication As AuthenticationLevel
		Public Property Impersonation As ImpersonationLevel
	End Class

	Public Class ManagementScope

		Private ReadOnly Path As String

		Public Sub New(ByVal path As String)
			Me.Path = path
		End Sub

		Public Sub New(ByVal path As String, ByVal options As ConnectionOptions)
			Me.Path = path
		End Sub

		Public Sub Connect()
			Dim m = Text.RegularExpressions.Regex.Match(Path, "^\\\\([^\\]+)\\root\\MicrosoftDNS$", Text.RegularExpressions.RegexOptions.IgnoreCase)
			If Not m.Success OrElse Not {"localhost", "127.0.0.1", Environment.MachineName}.Contains(m.Groups(1).Value, StringComparer.OrdinalIgnoreCase) Then
				Throw New Exception("No DNS server answers at " & Path)
			End If
		End Sub

		' Connects, then returns the file of the zone named zoneName (names compare without regard to case),
		' or the file that a new zone of that name takes.
		Friend Shared Function ZoneFile(ByVal scope As ManagementScope, ByVal zoneName As String) As String
			If scope Is Nothing Then Throw New Exception("Not connected to a DNS server")
			scope.Connect()
			Dim folder As String = Environment.GetEnvironmentVariable("DNS_STUB_FOLDER")
			If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(IO.Path.GetTempPath(), "MicrosoftDNS")
			IO.Directory.CreateDirectory(folder)
			For Each file As String In IO.Directory.GetFiles(folder, "*.dns")
				If String.Equals(IO.Path.GetFileNameWithoutExtension(file), zoneName, StringComparison.OrdinalIgnoreCase) Then Return file
			Next
			Return IO.Path.Combine(folder, zoneName & ".dns")
		End Function

	End Class

	Public Class ObjectQuery

		Friend ReadOnly QueryString As String

		Public Sub New(ByVal query As String)
			QueryString = query
		End Sub

	End Class

	Public Class ManagementObjectSearcher
		Implements IDisposable

		Private ReadOnly Scope As ManagementScope
		Private ReadOnly Query As ObjectQuery

		Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery)
			Me.Scope = scope
			Me.Query = query
		End Sub

		' Answers SELECT * FROM MicrosoftDNS_Zone WHERE Name = '...', with \\ and \' in the literal.
		Public Function [Get]() As ManagementObjectCollection
			Dim m = Text.RegularExpressions.Regex.Match(Query.QueryString, "^SELECT \* FROM MicrosoftDNS_Zone WHERE Name = '((?:[^\\']|\\.)*)'$", Text.RegularExpressions.RegexOptions.IgnoreCase)
			If Not m.Success Then Throw New Exception("Invalid query: " & Query.QueryString)
			Dim file As String = ManagementScope.ZoneFile(Scope, Text.RegularExpressions.Regex.Replace(m.Groups(1).Value, "\\(.)", "$1"))
			Dim found As New ManagementObjectCollection
			If IO.File.Exists(file) Then found.Add(New ManagementObject(file))
			Return found
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class

	Public Class ManagementObjectCollection
		Inherits List(Of ManagementObject)
		Implements IDisposable

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub
	End Class

	' A zone, kept in its file.
	Public Class ManagementObject
		Implements IDisposable

		Private ReadOnly ZonePath As String

		Friend Sub New(ByVal zonePath As String)
			Me.ZonePath = zonePath
		End Sub

		Public Sub Delete()
			IO.File.Delete(ZonePath)
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class

	Public Class ManagementPath

		Friend ReadOnly ClassName As String

		Public Sub New(ByVal className As String)
			Me.ClassName = className
		End Sub

	End Class

	Public Class ManagementClass
		Implements IDisposable

		' For each record class, the parameters that make the data of its line, in order.
		Private Shared ReadOnly RecordData As New Dictionary(Of String, String()) From {
			{"MicrosoftDNS_AType", {"IPAddress"}},
			{"MicrosoftDNS_MXType", {"Preference", "MailExchange"}},
			{"MicrosoftDNS_SrvType", {"Priority", "Weight", "Port", "SRVDomainName"}},
			{"MicrosoftDNS_CNAMEType", {"PrimaryName"}}}

		Private ReadOnly Scope As ManagementScope
		Private ReadOnly ClassName As String

		Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As Object)
			Me.Scope = scope
			ClassName = path.ClassName
		End Sub

		Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
			Return New ManagementBaseObject
		End Function

		Public Sub InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As Object)
			If ClassName = "MicrosoftDNS_Zone" AndAlso methodName = "CreateZone" Then
				Dim file As String = ManagementScope.ZoneFile(Scope, inParameters("ZoneName"))
				If IO.File.Exists(file) Then Throw New Exception("The zone already exists: " & inParameters("ZoneName"))
				IO.File.WriteAllText(file, "")
			ElseIf RecordData.ContainsKey(ClassName) AndAlso methodName = "CreateInstanceFromPropertyData" Then
				Dim zone As String = inParameters("ContainerName")
				Dim owner As String = inParameters("OwnerName")
				' The server that takes the record must be named; a missing name throws. This one serves this machine only.
				Call New ManagementScope("\\" & CStr(inParameters("DnsServerName")) & "\root\MicrosoftDNS").Connect()
				Dim file As String = ManagementScope.ZoneFile(Scope, zone)
				If Not IO.File.Exists(file) Then Throw New Exception("The zone does not exist: " & zone)
				If Not (String.Equals(owner, zone, StringComparison.OrdinalIgnoreCase) OrElse owner.EndsWith("." & zone, StringComparison.OrdinalIgnoreCase)) Then
					Throw New Exception("The owner name is outside the zone: " & owner)
				End If
				If ClassName = "MicrosoftDNS_AType" Then
					Dim address As Net.IPAddress = Nothing
					Dim text As String = inParameters("IPAddress")
					If Not Net.IPAddress.TryParse(text, address) OrElse address.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork OrElse address.ToString() <> text Then
						Throw New Exception("Not an IP address: " & text)
					End If
				End If
				' MicrosoftDNS_SrvType gives SRV, MicrosoftDNS_CNAMEType gives CNAME.
				Dim type As String = ClassName.Substring(13, ClassName.Length - 17).ToUpperInvariant()
				Dim data = RecordData(ClassName).Select(Function(name) CStr(inParameters(name)))
				IO.File.AppendAllText(file, owner & " " & type & " " & String.Join(" ", data) & Environment.NewLine)
			Else
				Throw New Exception("No such method: " & ClassName & "." & methodName)
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class

	' Method parameters, by name without regard to case.
	Public Class ManagementBaseObject
		Implements IDisposable

		Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

		Default Public Property Item(ByVal propertyName As String) As Object
			Get
				Return Values(propertyName)
			End Get
			Set(ByVal value As Object)
				Values(propertyName) = value
			End Set
		End Property

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class

End Namespace
