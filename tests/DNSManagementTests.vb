' One class, so that the tests, which share the process's registry and zone folder, run one at a time.
Public Class DNSManagementTests

	''' <summary>
	''' Holds both the registry and the zone files for the tests; the constructor wipes it so each
	''' test starts empty.
	''' </summary>
	Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "DNSManagementTests")
	Private Const ConfigKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia"
	Private ReadOnly Dns As New DNSManagement

	Public Sub New()
		' Zones and the registry live in this test's own folder, not the machine's.
		Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"))
		' ZoneFile reads this variable on every call, so zone files land under Folder\zones, where
		' ZoneLines reads them.
		Environment.SetEnvironmentVariable("DNS_STUB_FOLDER", Path.Combine(Folder, "zones"))
		If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
		Dns.Connect(Environment.MachineName)
	End Sub

	Private Function ZoneLines(ByVal zone As String) As String()
		' ZoneFile names a new zone's file exactly as the zone name was given, so reading zone &
		' ".dns" needs the same case used at creation.
		Return File.ReadAllLines(Path.Combine(Folder, "zones", zone & ".dns"))
	End Function

	<Fact>
	Public Sub ConnectsToThisMachineByName()
		Assert.True(Dns.IsConnected())
	End Sub

	<Fact>
	Public Sub ConnectWithoutNameReadsConfiguredServerElseLocalhost()
		Registry.SetValue(ConfigKey, "Management DNS Server", "unknown-server")
		Dim configured As New DNSManagement With {.MaxAttempts = 0}
		configured.Connect()
		' With the registry value naming a server that Connect rejects, a nameless Connect is
		' expected to fail.
		Assert.False(configured.IsConnected())

		Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\CylaTia")
		Dim fallback As New DNSManagement
		fallback.Connect()
		Assert.True(fallback.IsConnected())
	End Sub

	<Fact>
	Public Sub ConnectToUnknownServerFails()
		Dim unknown As New DNSManagement With {.RetrySleep = 1}
		unknown.Connect("unknown-server")
		Assert.False(unknown.IsConnected())
		' The failure text is expected to name the server that was tried.
		Assert.Contains("unknown-server", unknown.LastError)
	End Sub

	<Fact>
	Public Sub CreateZoneWithDefaultAddress()
		Dns.CreateZone("example.test", "192.0.2.1")
		Assert.True(Dns.IsLocalZone("example.test"))
		' Each record is one line of owner, type and data; the default address becomes an A record
		' at the zone's own name.
		Assert.Equal({"example.test A 192.0.2.1"}, ZoneLines("example.test"))
	End Sub

	<Fact>
	Public Sub DeleteZone()
		Dns.CreateZone("example.test")
		Dns.DeleteZone("example.test")
		Assert.False(Dns.IsLocalZone("example.test"))
	End Sub

	<Fact>
	Public Sub IsLocalZoneFindsZoneByAnyCaseAndQuotedName()
		' The quote and backslash must be escaped in the query literal; Get removes the escapes,
		' and ZoneFile matches names without regard to case.
		Dns.CreateZone("o'brien\x.test")
		Assert.True(Dns.IsLocalZone("O'BRIEN\X.test"))
		Assert.True(Dns.IsLocalZone(New ManagementScope("\\localhost\root\MicrosoftDNS"), "o'brien\x.test"))
	End Sub

	<Fact>
	Public Sub IsLocalZoneWithoutConnection()
		Dim notConnected As New DNSManagement
		Assert.False(notConnected.IsLocalZone("example.test"))
		Assert.ThrowsAny(Of Exception)(Function() notConnected.IsLocalZone(Nothing, "example.test"))
	End Sub

	<Fact>
	Public Sub ConfigureARecordWithAndWithoutHostName()
		Dns.CreateZone("example.test")
		Dns.ConfigureARecord("example.test", "www", "192.0.2.2")
		' With no host name, the record is expected at the zone's own name, which passes the
		' owner-inside-zone check.
		Dns.ConfigureARecord("example.test", Nothing, "192.0.2.3")
		Assert.Equal({"www.example.test A 192.0.2.2", "example.test A 192.0.2.3"}, ZoneLines("example.test"))
	End Sub

	<Fact>
	Public Sub ConfigureMXRecord()
		Dns.CreateZone("example.test")
		Dns.ConfigureMXRecord("example.test", "mail.example.test")
		Assert.Equal({"example.test MX 10 mail.example.test"}, ZoneLines("example.test"))
	End Sub

	<Fact>
	Public Sub ConfigureSRVRecord()
		Dns.CreateZone("example.test")
		Dns.ConfigureSRVRecord("example.test", DNSManagement.GetAutoDiscoverLookupForDomain("example.test"), "mail.example.test", 443)
		' SRV data is written as Priority, Weight, Port, SRVDomainName, giving 0 0 443
		' mail.example.test.
		Assert.Equal({"_autodiscover._tcp.example.test SRV 0 0 443 mail.example.test"}, ZoneLines("example.test"))
	End Sub

	<Fact>
	Public Sub ConfigureCNAMERecord()
		Dns.CreateZone("example.test")
		Dns.ConfigureCNAMERecord("example.test", "autodiscover.example.test", "mail.example.test")
		Assert.Equal({"autodiscover.example.test CNAME mail.example.test"}, ZoneLines("example.test"))
	End Sub

	<Fact>
	Public Sub CreateZoneErrors()
		Dns.CreateZone("example.test")
		Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Dns.CreateZone("example.test"))
		Assert.Contains("already exists", ex.Message)

		' The A check rejects anything but a canonical IPv4 address; the zone file already exists
		' by then, so it stays.
		ex = Assert.ThrowsAny(Of Exception)(Sub() Dns.CreateZone("other.test", "not-an-address"))
		Assert.Contains("default ip address", ex.Message)
		Assert.True(Dns.IsLocalZone("other.test"))
	End Sub

	<Fact>
	Public Sub RecordInMissingZoneFails()
		' No file exists for missing.test, so adding the record throws "The zone does not exist".
		Assert.ThrowsAny(Of Exception)(Sub() Dns.ConfigureARecord("missing.test", "www", "192.0.2.1"))
	End Sub

End Class
