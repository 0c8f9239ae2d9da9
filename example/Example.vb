' Example ZONE IP [SERVER]: creates ZONE with IP as its default address, then its www, MX, autodiscover SRV and CNAME records.
' Example -delete ZONE [SERVER]: deletes ZONE. With no SERVER, connects to the configured DNS server.
Module Example

	Function Main(ByVal args() As String) As Integer

		If args.Length < 2 Then
			Console.WriteLine("Usage: Example ZONE IP [SERVER] | Example -delete ZONE [SERVER]")
			Return 2
		End If

		Try
			Dim deleting As Boolean = args(0) = "-delete"
			Dim zone As String = args(If(deleting, 1, 0))
			Dim dns As New CylaTia.Platform.DNSManagement

			dns.Connect(If(args.Length > 2, args(2), ""))
			If Not dns.IsConnected() Then
				Console.WriteLine("Cannot connect: " & dns.LastError)
				Return 1
			End If

			If deleting Then
				dns.DeleteZone(zone)
			Else
				dns.CreateZone(zone, args(1))
				dns.ConfigureARecord(zone, "www", args(1))
				dns.ConfigureMXRecord(zone, "mail." & zone)
				dns.ConfigureSRVRecord(zone, CylaTia.Platform.DNSManagement.GetAutoDiscoverLookupForDomain(zone), "mail." & zone, 443)
				dns.ConfigureCNAMERecord(zone, "autodiscover." & zone, "mail." & zone)
			End If

			Console.WriteLine(zone & " exists: " & dns.IsLocalZone(zone))
			Return 0

		Catch ex As Exception
			Console.WriteLine(ex.Message)
			Return 1
		End Try

	End Function

End Module
