' Stand-in for the iManage Work server process: starts the REST stand-in from command-line settings.
''' <summary>
''' IManageRest --data DIR --port N --user ID --password PW [--database MAIN] [--customer 1]
''' [--name "Full Name"] [--email a@b] [--maxage 3600] [--workspace NAME]...
''' Directories under DIR are the workspaces and folders; --workspace adds one. Runs until Ctrl+C.
''' </summary>
Public Module Program
    Public Function Main(args As String()) As Integer
        Dim oSettings As New ServerSettings
        Dim oWorkspaces As New List(Of String)
        Try
            For i As Integer = 0 To args.Length - 2 Step 2
                Dim sValue As String = args(i + 1)
                Select Case args(i).ToLowerInvariant
                    Case "--data" : oSettings.DataFolder = sValue
                    Case "--port" : oSettings.Port = CInt(sValue)
                    Case "--user" : oSettings.UserId = sValue
                    Case "--password" : oSettings.Password = sValue
                    Case "--database" : oSettings.Database = sValue
                    Case "--customer" : oSettings.CustomerId = CInt(sValue)
                    Case "--name" : oSettings.FullName = sValue
                    Case "--email" : oSettings.Email = sValue
                    Case "--maxage" : oSettings.MaxAge = CInt(sValue)
                    Case "--workspace" : oWorkspaces.Add(sValue)
                    Case Else : Throw New ArgumentException("Unknown option " & args(i))
                End Select
            Next
            If String.IsNullOrEmpty(oSettings.DataFolder) OrElse oSettings.Port <= 0 OrElse String.IsNullOrEmpty(oSettings.UserId) OrElse oSettings.Password Is Nothing Then
                Throw New ArgumentException("--data, --port, --user and --password are needed")
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine("IManageRest --data DIR --port N --user ID --password PW [--database MAIN] [--customer 1] [--name NAME] [--email MAIL] [--maxage SECONDS] [--workspace NAME]...")
            Return 2
        End Try

        Dim oServer As New IManageRestServer(oSettings)
        For Each sName As String In oWorkspaces
            oServer.Store.AddWorkspace(sName)
        Next
        oServer.Start()
        Console.WriteLine("Listening on " & oServer.Address)
        For Each sDir As String In oServer.Store.AllContainers()
            Console.WriteLine(oServer.Store.IdOfDir(sDir) & vbTab & sDir)
        Next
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
