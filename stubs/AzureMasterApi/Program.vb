' Stand-in for the sign-in master and tenant web API process that KHAzureAuthentication calls: starts the server from command-line settings.
''' <summary>
''' AzureMasterApi --port N --user EMAIL --password PW --connection "SQL connection string"
''' [--tenant CODE] [--phone NUMBER] [--maxage 3600]. With --phone, a password sign-in asks for a
''' one-time code, which is printed here. The sam.ini RestAPI/RestPort pair points the program at
''' http://127.0.0.1:N/. Runs until Ctrl+C.
''' </summary>
Public Module Program
    Public Function Main(args As String()) As Integer
        Dim oSettings As New ServerSettings
        Try
            For i As Integer = 0 To args.Length - 2 Step 2
                Dim sValue As String = args(i + 1)
                Select Case args(i).ToLowerInvariant
                    Case "--port" : oSettings.Port = CInt(sValue)
                    Case "--user" : oSettings.Username = sValue
                    Case "--password" : oSettings.Password = sValue
                    Case "--connection" : oSettings.ConnectionString = sValue
                    Case "--tenant" : oSettings.TenantCode = sValue
                    Case "--phone" : oSettings.PhoneNo = sValue
                    Case "--maxage" : oSettings.MaxAge = CInt(sValue)
                    Case Else : Throw New ArgumentException("Unknown option " & args(i))
                End Select
            Next
            If oSettings.Port <= 0 OrElse String.IsNullOrEmpty(oSettings.Username) OrElse oSettings.Password Is Nothing OrElse String.IsNullOrEmpty(oSettings.ConnectionString) Then
                Throw New ArgumentException("--port, --user, --password and --connection are needed")
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine("AzureMasterApi --port N --user EMAIL --password PW --connection CS [--tenant CODE] [--phone NUMBER] [--maxage SECONDS]")
            Return 2
        End Try

        Dim oServer As New AzureMasterServer(oSettings)
        AddHandler oServer.OneTimeCodeIssued, Sub(sUser, sCode) Console.WriteLine("One-time code for " & sUser & ": " & sCode)
        oServer.Start()
        Console.WriteLine("Listening on " & oServer.Address)
        Dim oDone As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                              e.Cancel = True
                                              oDone.Set()
                                          End Sub
        oDone.WaitOne()
        oServer.Stop()
        Return 0
    End Function
End Module
