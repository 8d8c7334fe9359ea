' Gathers static helpers for the add-in's environment checks and lookups: a cached test of whether
' the framework is installed, reading text files, loading a view file beside the assembly, and
' resolving the current handler's logon, code and team. HasFramework walks the current-user
' registry and then queries the database through a KHData object from DBManager. GetHandlerLogon
' relies on HasFramework to choose between the logon handler and a fresh KHData logon.
' GetHandlerCode feeds that logon into the GetHandlerFromLogin query unless
' ComponentLogon.LogonHandler.sHandler is already set. The query helpers get their object from
' DBManager.GetGalvoNixObject and release it with KillKHDataObject once done.
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml
Imports DalvaNia.BL

Public Class IOManager
    ''' <summary>
    ''' Tri-state cache for HasFramework: -1 means not yet determined, 0 means absent and 1 means
    ''' present. While it is -1, the getter repeats the whole check on the next read.
    ''' </summary>
    Private Shared mnHasFramework As Int32 = -1
    Public Shared Property HasFramework() As Boolean
        Get
            ' If DBManager returns no KHData object, the value stays -1, so this read gives False
            ' and the next read checks again.
            If mnHasFramework = -1 Then
                ' Can now attempt to determine if the framework has been installed for the current user.
                Dim oKeyCU As RegistryKey = Nothing
                Try
                    ' A failure here, for example when write access to the key is refused, is
                    ' swallowed so the CreateSubKey fallback below can try instead.
                    oKeyCU = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                End Try

                If oKeyCU Is Nothing Then
                    Try
                        ' CreateSubKey also opens a key that already exists, so this path covers
                        ' an existing Software key that OpenSubKey could not open.
                        oKeyCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                        mnHasFramework = 0
                        Return False
                    End Try
                End If

                If oKeyCU Is Nothing Then
                    mnHasFramework = 0
                    Return False
                End If

                ' Can now attempt to open the Evlavel registry key
                Dim oEvlavelKeyCU As RegistryKey = Nothing
                Try
                    oEvlavelKeyCU = oKeyCU.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                End Try

                ' Creating Software\Evlavel here is a side effect of a read-only check. The key
                ' is left in place even when the framework is absent.
                If oEvlavelKeyCU Is Nothing Then
                    Try
                        oEvlavelKeyCU = oKeyCU.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                        oKeyCU.Close()
                        mnHasFramework = 0
                        Return False
                    End Try
                End If
                oKeyCU.Close()

                If oEvlavelKeyCU Is Nothing Then
                    mnHasFramework = 0
                    Return False
                End If

                ' Can now attempt to open the KHFramework key.
                ' If the key is missing then the framework has not been installed.
                Dim oKHFrameworkKeyCU As RegistryKey = Nothing
                Try
                    oKHFrameworkKeyCU = oEvlavelKeyCU.OpenSubKey("KHFramework", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                End Try
                oEvlavelKeyCU.Close()

                ' Reaching the database queries requires KHFramework to exist. Its handle is
                ' closed at once because only its existence matters.
                If oKHFrameworkKeyCU Is Nothing Then
                    mnHasFramework = 0
                    Return False
                End If
                oKHFrameworkKeyCU.Close()

                Dim koKh As GalvoNix.KHData = DBManager.GetGalvoNixObject
                If koKh Is Nothing = False Then
                    Dim strQuery As String
                    Dim koDS As DataSet = Nothing
                    Try
                        strQuery = Globals.GetSQLStatement("CheckFramework")
                        ' Any exception here is caught below and caches 0. This includes an empty
                        ' first table, which makes Rows(0) throw.
                        koDS = koKh.FillDataSetFromStatementWithoutTransaction(strQuery)
                        If koDS Is Nothing Then
                            mnHasFramework = 0
                        Else
                            ' A value of 0 skips the clear-key query and stays 0 through the check
                            ' below. A value of 1 goes on to the second query. Any other nonzero
                            ' value skips that query and is turned into 1 by the check below.
                            mnHasFramework = CType(koDS.Tables(0).Rows(0).Item("HasFramework"), Int32)
                            If mnHasFramework = 1 Then
                                'framework installed => check clearkey is correctly set
                                mnHasFramework = -1
                                strQuery = "EXEC [dbo].[ky_NETGetCK]"
                                koDS = koKh.FillDataSetFromStatementWithoutTransaction(strQuery)
                            End If

                            If koDS Is Nothing Then
                                mnHasFramework = 0
                            Else
                                If mnHasFramework <> 0 Then mnHasFramework = 1
                                Try
                                    koDS.Dispose()
                                Catch
                                End Try
                            End If
                            koDS = Nothing
                        End If
                    Catch ex As Exception
                        If Not koDS Is Nothing Then
                            Try
                                koDS.Dispose()
                            Catch ex2 As Exception
                            End Try
                            koDS = Nothing
                        End If
                        mnHasFramework = 0
                    End Try
                    ' The KHData object goes back to DBManager only after the result has been
                    ' cached or the exception handled.
                    DBManager.KillKHDataObject(koKh)
                    koKh = Nothing
                End If
            End If
            ' A value of -1 falls to Case Else, so an undetermined state reads as False without
            ' being cached.
            Select Case mnHasFramework
                Case 0 : Return False
                Case 1 : Return True
                Case Else : Return False
            End Select
        End Get
        Set(value As Boolean)
            ' Setting the property overrides the cache, so later reads return this value without
            ' any registry or database check.
            If value Then
                mnHasFramework = 1
            Else
                mnHasFramework = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the OuterXml of view.xml from the folder of the executing assembly, which is found
    ''' from its CodeBase URI through LocalPath. The text is what XmlDocument writes back, not the
    ''' file's exact characters. A missing file gives String.Empty, while a load failure such as
    ''' malformed XML is logged and gives Nothing.
    ''' </summary>
    Friend Shared Function GetEvlavelViewXML() As String
        Try
            Dim sURL As String
            Dim defaultView As XmlDocument
            Dim assembly1 As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

            Dim uri As New Uri(assembly1.CodeBase)
            sURL = System.IO.Path.GetDirectoryName(uri.LocalPath.ToString) + "\view.xml"

            If System.IO.File.Exists(sURL) Then
                defaultView = New XmlDocument()
                defaultView.Load(sURL)
                Return defaultView.OuterXml
            End If
            Return String.Empty
        Catch ex As Exception
            BL.Debug.DebugMessage(KHTraceEventType.Error, "Error in GetEvlavelViewXML : " + ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole file as text, or String.Empty when GarlaZo.NetworkSecurity.FileExists
    ''' reports it missing. The literal "Error" is returned only if an exception escapes the inner
    ''' handlers.
    ''' </summary>
    Friend Shared Function ReadFromFile(ByVal FilePath As String) As String
        Try
            Dim strContent As String = String.Empty

            Dim oSR As StreamReader = Nothing
            If (GarlaZo.NetworkSecurity.FileExists(FilePath)) Then

                Try
                    ' Failures to open or read the file are swallowed and leave strContent empty,
                    ' so such a file returns the same result as an empty one.
                    oSR = New StreamReader(FilePath)
                Catch ex As Exception
                End Try

                If Not oSR Is Nothing Then
                    Try
                        strContent = oSR.ReadToEnd()
                    Catch ex As Exception
                    End Try

                    ' Close and Dispose are wrapped separately, so a failure in Close still lets
                    ' Dispose run and the reference be cleared.
                    Try
                        oSR.Close()
                    Catch ex As Exception
                    End Try

                    Try
                        oSR.Dispose()
                    Catch ex As Exception
                    End Try
                    oSR = Nothing
                End If
            Else
                Return String.Empty
            End If

            Return strContent
        Catch ex As Exception
            BL.Debug.DebugMessage(KHTraceEventType.Error, "ReadFromFile Error:- " + ex.Message)
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Returns the current user's logon. With the framework present, it logs on through
    ''' ComponentLogon.LogonHandler using the add-in's Azure email address and returns sHandler.
    ''' Otherwise, a new KHData object set to the KHFramework application reports CurrentLogon. Any
    ''' exception is logged and gives Nothing.
    ''' </summary>
    Friend Shared Function GetHandlerLogon() As String
        Dim objKH As GalvoNix.KHData = Nothing

        Try
            ' Reading HasFramework may run the full registry and database check on first use.
            If HasFramework Then
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)
                Return ComponentLogon.LogonHandler.sHandler
            Else
                objKH = New GalvoNix.KHData
                objKH.ApplicationName("KHFramework")
                Return objKH.CurrentLogon()
            End If
        Catch ex As Exception
            BL.Debug.DebugMessage(KHTraceEventType.Error, "Error in GetHandlerLogon() :" + ex.Message)
            Return Nothing
        Finally
            ' objKH is set only on the non-framework branch, so this disposal applies to that path
            ' alone.
            If Not objKH Is Nothing Then
                Try
                    objKH.Dispose()
                Catch
                End Try
                objKH = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the handler code, preferring a non-empty ComponentLogon.LogonHandler.sHandler over a
    ''' lookup. Otherwise it runs GetHandlerFromLogin for the current logon and reads CODE from the
    ''' first row.
    ''' </summary>
    Friend Shared Function GetHandlerCode() As String
        Dim dsHandlerCode As DataSet = Nothing
        Dim objKH As GalvoNix.KHData = Nothing

        Try

            ' Get the logon and query the handler code from it.
            If ComponentLogon.LogonHandler.sHandler Is Nothing = False AndAlso String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = False Then
                Return ComponentLogon.LogonHandler.sHandler
            Else
                ' GetHandlerLogon runs before the KHData object is obtained and may itself log on
                ' or query. If it returns Nothing, that value is passed into GetSQLStatement.
                Dim strQuery As String = Globals.GetSQLStatement("GetHandlerFromLogin", GetHandlerLogon())
                objKH = DBManager.GetGalvoNixObject
                If objKH Is Nothing = False Then

                    dsHandlerCode = objKH.FillDataSetFromStatementWithoutTransaction(strQuery)
                    If dsHandlerCode Is Nothing Then Return Nothing
                    ' An empty result table makes Rows(0) throw, and a null CODE fails the String
                    ' conversion. Both cases land in the Catch and return Nothing.
                    Return CType(dsHandlerCode.Tables(0).Rows(0).Item("CODE"), String)

                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            BL.Debug.DebugMessage(KHTraceEventType.Error, "Error in GetHandlerCode() :" + ex.Message)
            Return Nothing
        Finally
            ' The Finally block runs after every Return in the Try, so the DataSet is disposed and
            ' the KHData object released even on success.
            If Not dsHandlerCode Is Nothing Then
                Try
                    dsHandlerCode.Dispose()
                Catch
                End Try
                dsHandlerCode = Nothing
            End If

            ' KillKHDataObject is called even when objKH is still Nothing, as when the cached
            ' handler was returned.
            DBManager.KillKHDataObject(objKH)
            objKH = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns TEAM for handlerCode. It returns Nothing when no KHData object is available, when
    ''' the query gives no DataSet, or when any step throws.
    ''' </summary>
    Friend Shared Function GetHandlerTeam(ByVal handlerCode As String) As String
        Dim dsHandlerTeam As DataSet = Nothing
        Dim objKH As GalvoNix.KHData = Nothing
        Try
            ' Uses the same GetHandlerFromLogin query as GetHandlerCode, for the given handler code,
            ' but reads TEAM from the first row.
            Dim strQuery As String = Globals.GetSQLStatement("GetHandlerFromLogin", handlerCode)
            objKH = DBManager.GetGalvoNixObject
            If objKH Is Nothing = False Then

                dsHandlerTeam = objKH.FillDataSetFromStatementWithoutTransaction(strQuery)
                If dsHandlerTeam Is Nothing Then Return Nothing
                ' As in GetHandlerCode, an empty table or a null TEAM raises an exception, which
                ' the Catch turns into Nothing.
                Return CType(dsHandlerTeam.Tables(0).Rows(0).Item("TEAM"), String)

            Else
                Return Nothing
            End If
        Catch ex As Exception
            BL.Debug.DebugMessage(KHTraceEventType.Error, "Error in GetHandlerTeam() :" + ex.Message)
            Return Nothing
        Finally
            If Not dsHandlerTeam Is Nothing Then
                Try
                    dsHandlerTeam.Dispose()
                Catch
                End Try
                dsHandlerTeam = Nothing
            End If
            ' The KHData object goes back to DBManager whichever way the Try exits.
            DBManager.KillKHDataObject(objKH)
            objKH = Nothing
        End Try
    End Function
End Class
