' Gives shared, lazily cached access to the Outlook host application, its MAPI namespace, default
' folders and the current user's identity, plus a few settings read from the database. Each getter
' checks a shared field and fills it on first use, so values live for the whole process and later
' calls skip the lookup. objOutlookApp is the root: SetOutlookApp or the add-in module's host
' application provides it, MAPINamespace builds on it, and the folder properties build on
' MAPINamespace. ConnectionMode and the MyOwn* functions read mobjNS directly, so they see the
' namespace only after MAPINamespace has run once. Database lookups build their SQL through
' Globals.GetSQLStatement and run it on a KHData connection.
#Region " Imports "
Imports System.Threading
Imports System.Deployment.Application
Imports System.Web
Imports GalvoNix.DBManager
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports DalvaNia.BL
Imports KHCommonLib
Imports KHOutlookServices.IOManager
Imports KHOutlookServices.DBManager
Imports Newtonsoft.Json
Imports KHOutlookServices.UtilsComInterop
Imports Microsoft.Office.Core
Imports KHConnectionChecker.ConnectionChecker

#End Region

Namespace BL
	Partial Friend Class OutlookCode

#Region " Declarations "

		Private Shared msCollectionThreadErrors As String

		Private Shared WithEvents mdtLaunchCollectionThread As System.Windows.Forms.Timer

		'event declaration
		Public Shared Event ProcessingComplete As ProcessingCompleteEventHandler

		''' <summary>
		''' Cached MAPI namespace, assigned only by MAPINamespace; other members read this field
		''' directly and see Nothing until that property has been called.
		''' </summary>
		Private Shared mobjNS As Outlook.NameSpace

		Friend Shared olUsername As String

		Private WithEvents dtRetrySaveFile As System.Windows.Forms.Timer

		Private Shared msCurrentHandlerCode As String = String.Empty
		Private Shared msCurrentHandlerTeam As String = String.Empty

		''' <summary>
		''' Cached for the process; it stays 0 after a failed lookup, so the query runs again on the
		''' next call.
		''' </summary>
		Private Shared mnAllowAssignToClosed As Integer = 0 '1=true, 2=false, 0=default (initial)
		Private Shared msDefaultAttWorktype As String = Nothing
		Private Shared msDefaultAttActionCode As String = Nothing
		Private Shared msDefaultWorktype As String = Nothing
		Private Shared msDefaultActionCode As String = Nothing

		''' <summary>
		''' IsThreading reports True whenever this list holds at least one thread.
		''' </summary>
		Private Shared moListOfCollectionThreads As New System.Collections.Generic.List(Of Threading.Thread)

#End Region

#Region " Private Shared Functions "

		''' <summary>
		''' Runs the lookup for the current handler logon once, then answers from
		''' mnAllowAssignToClosed; a DBNull or false column both become 2, so only a stored true
		''' allows assignment. On any exception it kills the passed connection and returns False
		''' without caching. Because myoConn is ByVal, the caller's variable still points at the
		''' killed object.
		''' </summary>
		Private Shared Function AllowAssignToClosed(ByVal myoConn As GalvoNix.KHData) As Boolean
			Dim oRow As DataRow = Nothing
			Dim oDS As DataSet = Nothing
			If mnAllowAssignToClosed = 0 Then 'default value
				Dim sSQL As String = String.Empty
				oRow = Nothing
				oDS = Nothing
				Try
					sSQL = Globals.GetSQLStatement("AllowAssignToClosed", New String() {IOManager.GetHandlerLogon()})
					oDS = myoConn.FillDataSetFromStatementWithoutTransaction(sSQL)
					' Throws when the query returns no rows, which goes to the Catch branch and
					' yields False.
					oRow = oDS.Tables(0).Rows(0)
					If IsDBNull(oRow("AllowAssignToClosed")) = True Then
						mnAllowAssignToClosed = 2
					ElseIf CBool(oRow("AllowAssignToClosed")) = True Then
						mnAllowAssignToClosed = 1
					Else
						mnAllowAssignToClosed = 2
					End If
				Catch ex As Exception
					DBManager.KillKHDataObject(myoConn) : myoConn = Nothing
					Return False
				Finally
					If oDS IsNot Nothing Then
						Try : oDS.Dispose() : Catch : End Try
						oDS = Nothing
					End If
				End Try
			End If

			'already got the value at this point
			If mnAllowAssignToClosed = 1 Then 'true
				Return True
			Else
				Return False
			End If

		End Function

		''' <summary>
		''' Queries only when sDefaultAttWorktype is still Nothing, using the incoming
		''' sDefaultAttActionCode as the SQL parameter, then overwrites both ByRef arguments with
		''' the WKTCODE and ACTIONCODE columns. It returns True only when this call loaded the
		''' values; it also returns False when they were already set, so False alone does not mean
		''' failure.
		''' </summary>
		Private Shared Function GetEmailAction(ByVal myoConn As GalvoNix.KHData, ByRef sDefaultAttWorktype As String, ByRef sDefaultAttActionCode As String) As Boolean
			Dim oRow As DataRow = Nothing
			Dim oDS As DataSet = Nothing
			If sDefaultAttWorktype Is Nothing Then
				Dim sSQL As String = String.Empty
				oRow = Nothing
				oDS = Nothing
				Try
					sSQL = Globals.GetSQLStatement("GetEmailAction", New String() {sDefaultAttActionCode})
					oDS = myoConn.FillDataSetFromStatementWithoutTransaction(sSQL)
					oRow = oDS.Tables(0).Rows(0)
					sDefaultAttWorktype = oRow("WKTCODE").ToString
					sDefaultAttActionCode = oRow("ACTIONCODE").ToString
					Return True
				Catch ex As Exception
					' On failure it stops and clears EventHandler.oSDTA's timers as well as
					' killing the connection.
					If EventHandler.oSDTA IsNot Nothing Then
						Try : EventHandler.oSDTA.KillMyTimers() : Catch : End Try
						EventHandler.oSDTA = Nothing
					End If
					DBManager.KillKHDataObject(myoConn) : myoConn = Nothing
					Return False
				Finally
					If oDS IsNot Nothing Then
						Try : oDS.Dispose() : Catch : End Try
					End If
					oDS = Nothing
				End Try
			End If
			Return False
		End Function

#End Region

#Region " Frig Email "

		''' <summary>
		''' Hands back the cached selected case code through the ByRef argument.
		''' </summary>
		Private Shared Sub GetSelectedCaseCode(ByRef sMatter As String)
			sMatter = msSelectedCaseCode
		End Sub

		Public Shared ReadOnly Property IsThreading() As Boolean
			Get
				If moListOfCollectionThreads Is Nothing Then
					Return False
				ElseIf moListOfCollectionThreads.Count > 0 Then
					Return True
				Else
					Return False
				End If
			End Get
		End Property

#End Region

#Region " Outlook App "

		''' <summary>
		''' Tests the field without triggering the host-application lookup that objOutlookApp
		''' performs.
		''' </summary>
		Friend Shared ReadOnly Property OutlookAppSet() As Boolean
			Get
				If mobjOutlookApp Is Nothing Then
					Return False
				Else
					Return True
				End If
			End Get
		End Property

		''' <summary>
		''' When nothing was set, it falls back to the current add-in module's host application. If
		''' CurrentInstance is not an AddinModule, TryCast yields Nothing and the HostApplication
		''' access throws into the inner Catch, leaving Nothing; the lookup is then retried on the
		''' next call.
		''' </summary>
		Friend Shared ReadOnly Property objOutlookApp As Outlook.Application
			Get
				Try
					If mobjOutlookApp Is Nothing Then
						Try
							mobjOutlookApp = CType(TryCast(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule).HostApplication, Outlook.Application)
						Catch
							' we were unable to get the app in this manner
						End Try
					End If
				Catch
					'we are in shutdown mode and thus mobjoutlookapp should already have vanished
					mobjOutlookApp = Nothing
				End Try
				Return mobjOutlookApp
			End Get
		End Property

		''' <summary>
		''' The first non-Nothing application wins; later calls and Nothing arguments leave the
		''' cached instance unchanged.
		''' </summary>
		Friend Shared Sub SetOutlookApp(ByVal oOutlookApp As Outlook.Application)

			If oOutlookApp IsNot Nothing Then
				If mobjOutlookApp Is Nothing Then
					mobjOutlookApp = oOutlookApp
				End If
			End If

		End Sub

		Private Shared mobjOutlookApp As Outlook.Application = Nothing
		Private Shared msSelectedCaseCode As String = String.Empty

		''' <summary>
		''' olNoExchange doubles as the "not read yet" marker for ConnectionMode.
		''' </summary>
		Private Shared moConnectionMode As Outlook.OlExchangeConnectionMode = Outlook.OlExchangeConnectionMode.olNoExchange
		Private Shared moAccountType As Outlook.OlAccountType = Outlook.OlAccountType.olOtherAccount
		Private Shared mbAccountTypeEstablished As Boolean = False

		Private Shared moSentItems As Outlook.MAPIFolder = Nothing
		Private Shared moInbox As Outlook.MAPIFolder = Nothing
		Private Shared moOutbox As Outlook.MAPIFolder = Nothing
		Private Shared moDeletedItems As Outlook.MAPIFolder = Nothing
		Private Shared moAllPublicFolders As Outlook.MAPIFolder = Nothing
		''' <summary>
		''' Set before the public-folder lookup so that a failed lookup is not attempted again.
		''' </summary>
		Private Shared mbAllPublicFoldersGot As Boolean = False
		Private Shared msMyOwnEmailAddress As String = String.Empty
		Private Shared msMyOwnOutlookName As String = String.Empty
		Private Shared moMyOwnOutlookAddressEntry As Object = Nothing

		''' <summary>
		''' "notset" separates "never queried" from "queried, empty"; once SiteGuid has run, this
		''' field is never "notset" again.
		''' </summary>
		Private Shared msSiteGuid As String = "notset"

		Private Shared mnHasCreateDATXML As Int32 = 0
		Private Shared mnHasDATSuccessTable As Integer = 0
		Private Shared msOutlookRecoveryFolder As String = Nothing

		''' <summary>
		''' Reads the type of the first account (Outlook collections are 1-based) and caches it only
		''' when at least one account exists. Otherwise it returns the olOtherAccount default and
		''' tries again on the next call.
		''' </summary>
		Public Shared ReadOnly Property AccountType() As Outlook.OlAccountType
			Get
				If Not mbAccountTypeEstablished AndAlso objOutlookApp IsNot Nothing AndAlso objOutlookApp.Session IsNot Nothing AndAlso objOutlookApp.Session.Accounts IsNot Nothing AndAlso objOutlookApp.Session.Accounts.Count > 0 Then
					moAccountType = objOutlookApp.Session.Accounts(1).AccountType
					mbAccountTypeEstablished = True
				End If
				Return moAccountType
			End Get
		End Property

		''' <summary>
		''' When the real mode is olNoExchange, the marker never changes, so the namespace is read
		''' again on every call.
		''' </summary>
		Public Shared ReadOnly Property ConnectionMode() As Outlook.OlExchangeConnectionMode
			Get
				If moConnectionMode = Outlook.OlExchangeConnectionMode.olNoExchange Then
					moConnectionMode = mobjNS.ExchangeConnectionMode
				End If
				Return moConnectionMode
			End Get
		End Property

		''' <summary>
		''' Opens its own connection and always kills it in Finally. The field is cleared to empty
		''' before the query, so any failure, including CStr on a DBNull value, leaves an empty
		''' string that is cached and never retried. With several rows, the last row's value is
		''' kept.
		''' </summary>
		Public Shared ReadOnly Property SiteGuid() As String
			Get
				If msSiteGuid <> "notset" Then
					Return msSiteGuid
				Else
					Dim oConn As GalvoNix.KHData = Nothing
					msSiteGuid = String.Empty
					Dim oDS As DataSet = Nothing
					Try
						oConn = DBManager.GetGalvoNixObject()
						If oConn IsNot Nothing Then
							Dim sSQL As String = Globals.GetSQLStatement("GetSiteGuid", New String() {})
							oDS = oConn.FillDataSetFromStatementWithoutTransaction(sSQL)
							If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
								For Each oRow As DataRow In oDS.Tables(0).Rows
									msSiteGuid = CStr(oRow("SiteGuid"))
									If String.IsNullOrEmpty(msSiteGuid) Then
										msSiteGuid = String.Empty
									End If
								Next
							End If
						End If
					Catch
						msSiteGuid = String.Empty
					Finally
						If oDS IsNot Nothing Then
							Try : oDS.Dispose() : Catch : End Try
							oDS = Nothing
						End If
						If oConn IsNot Nothing Then
							DBManager.KillKHDataObject(oConn) : oConn = Nothing
						End If
					End Try
					Return msSiteGuid
				End If
			End Get
		End Property

		Public Shared Sub DummySub()
		End Sub

		''' <summary>
		''' True when any open inspector shows a MailItem that is not yet sent. An exception during
		''' the initial checks is treated as composing and returns True.
		''' </summary>
		Public Shared Function IsComposing() As Boolean
			Try
				If objOutlookApp Is Nothing Then
					Return False
				End If
				If objOutlookApp.Inspectors Is Nothing Then
					Return False
				End If
				If objOutlookApp.Inspectors.Count = 0 Then
					Return False
				End If
			Catch
				Return True
			End Try
			For i As Integer = 1 To objOutlookApp.Inspectors.Count
				If objOutlookApp.Inspectors(i).CurrentItem IsNot Nothing AndAlso TypeOf objOutlookApp.Inspectors(i).CurrentItem Is Outlook.MailItem Then
					' Defaults to True so that an item whose Sent property cannot be read is
					' treated as sent and skipped.
					Dim bSent As Boolean = True
					Try
						bSent = TryCast(objOutlookApp.Inspectors(i).CurrentItem, Outlook.MailItem).Sent
					Catch
					End Try
					If Not bSent Then
						Return True
					End If
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Only a non-empty address is reused from the cache, so an empty result is looked up again
		''' next time. The first pass uses the first account of mobjNS; the second pass uses
		''' objOutlookApp.Session.CurrentUser. Each pass prefers the Exchange user's
		''' PrimarySmtpAddress, then AddressEntry.Address, then CurrentUser.Address.
		''' </summary>
		Public Shared Function MyOwnEmailAddress() As String
			If Not String.IsNullOrEmpty(msMyOwnEmailAddress) Then
				Return msMyOwnEmailAddress
			End If

			If mobjNS IsNot Nothing AndAlso mobjNS.Accounts IsNot Nothing AndAlso mobjNS.Accounts.Count > 0 Then
				Try
					If mobjNS.Accounts(1).CurrentUser.AddressEntry Is Nothing Then
						If mobjNS.Accounts(1).CurrentUser.Address IsNot Nothing Then
							msMyOwnEmailAddress = mobjNS.Accounts(1).CurrentUser.Address.ToString.Trim
							Return msMyOwnEmailAddress
						End If
					Else
						' Only Exchange user entries try GetExchangeUser; if it throws, the
						' recipient's Address is used instead.
						If mobjNS.Accounts(1).CurrentUser.AddressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Then
							Try
								If Not String.IsNullOrEmpty(mobjNS.Accounts(1).CurrentUser.AddressEntry.GetExchangeUser().PrimarySmtpAddress) Then
									msMyOwnEmailAddress = mobjNS.Accounts(1).CurrentUser.AddressEntry.GetExchangeUser().PrimarySmtpAddress
								End If
							Catch
								If mobjNS.Accounts(1).CurrentUser.Address IsNot Nothing Then
									msMyOwnEmailAddress = mobjNS.Accounts(1).CurrentUser.Address.ToString.Trim
								End If
							End Try
							If Not String.IsNullOrEmpty(msMyOwnEmailAddress) Then
								Return msMyOwnEmailAddress
							End If
						End If
						' Reached for non-Exchange entries and for Exchange entries whose SMTP
						' lookup produced nothing.
						Try
							msMyOwnEmailAddress = mobjNS.Accounts(1).CurrentUser.AddressEntry.Address.ToString.Trim
						Catch
							If mobjNS.Accounts(1).CurrentUser.Address IsNot Nothing Then
								msMyOwnEmailAddress = mobjNS.Accounts(1).CurrentUser.Address.ToString.Trim
							End If
						End Try
						If Not String.IsNullOrEmpty(msMyOwnEmailAddress) Then
							Return msMyOwnEmailAddress
						End If
					End If
				Catch ex As Exception
				End Try
			End If

			' Second pass, used when mobjNS is unset, has no accounts, or gave no address.
			If objOutlookApp Is Nothing Then
				msMyOwnEmailAddress = String.Empty
				Return msMyOwnEmailAddress
			ElseIf objOutlookApp.Session Is Nothing Then
				msMyOwnEmailAddress = String.Empty
				Return msMyOwnEmailAddress
			ElseIf objOutlookApp.Session.CurrentUser Is Nothing Then
				msMyOwnEmailAddress = String.Empty
				Return msMyOwnEmailAddress
			ElseIf objOutlookApp.Session.CurrentUser.AddressEntry Is Nothing Then
				If objOutlookApp.Session.CurrentUser.Address IsNot Nothing Then
					msMyOwnEmailAddress = objOutlookApp.Session.CurrentUser.Address.ToString.Trim
				End If
				Return msMyOwnEmailAddress
			Else
				If objOutlookApp.Session.CurrentUser.AddressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Then
					Try
						If Not String.IsNullOrEmpty(objOutlookApp.Session.CurrentUser.AddressEntry.GetExchangeUser().PrimarySmtpAddress) Then
							msMyOwnEmailAddress = objOutlookApp.Session.CurrentUser.AddressEntry.GetExchangeUser().PrimarySmtpAddress
						End If
					Catch
						If objOutlookApp.Session.CurrentUser.Address IsNot Nothing Then
							msMyOwnEmailAddress = objOutlookApp.Session.CurrentUser.Address.ToString.Trim
						End If
					End Try
					If Not String.IsNullOrEmpty(msMyOwnEmailAddress) Then
						Return msMyOwnEmailAddress
					End If
				End If
				Try
					msMyOwnEmailAddress = objOutlookApp.Session.CurrentUser.AddressEntry.Address.ToString.Trim
				Catch
					If objOutlookApp.Session.CurrentUser.Address IsNot Nothing Then
						msMyOwnEmailAddress = objOutlookApp.Session.CurrentUser.Address.ToString.Trim
					End If
				End Try
				If Not String.IsNullOrEmpty(msMyOwnEmailAddress) Then
					Return msMyOwnEmailAddress
				Else
					msMyOwnEmailAddress = String.Empty
					Return msMyOwnEmailAddress
				End If
			End If
		End Function

		''' <summary>
		''' Takes the name from the first account's current user, then from the session's current
		''' user. An empty name is not treated as cached, so the lookup repeats next call.
		''' </summary>
		Public Shared Function MyOwnOutlookName() As String
			If Not String.IsNullOrEmpty(msMyOwnOutlookName) Then
				Return msMyOwnOutlookName
			End If

			If mobjNS IsNot Nothing AndAlso mobjNS.Accounts IsNot Nothing AndAlso mobjNS.Accounts.Count > 0 Then
				Try
					msMyOwnOutlookName = mobjNS.Accounts(1).CurrentUser.Name
					If Not String.IsNullOrEmpty(msMyOwnOutlookName) Then
						Return msMyOwnOutlookName
					End If
				Catch ex As Exception
				End Try
			End If

			If objOutlookApp Is Nothing Then
				msMyOwnOutlookName = String.Empty
				Return msMyOwnOutlookName
			ElseIf objOutlookApp.Session Is Nothing Then
				msMyOwnOutlookName = String.Empty
				Return msMyOwnOutlookName
			ElseIf objOutlookApp.Session.CurrentUser Is Nothing Then
				msMyOwnOutlookName = String.Empty
				Return msMyOwnOutlookName
			Else
				msMyOwnOutlookName = objOutlookApp.Session.CurrentUser.Name
				If Not String.IsNullOrEmpty(msMyOwnOutlookName) Then
					Return msMyOwnOutlookName
				Else
					msMyOwnOutlookName = String.Empty
					Return msMyOwnOutlookName
				End If
			End If
		End Function

		''' <summary>
		''' The entry is held in an Object field and cast back on return; a Nothing result is not
		''' remembered, so later calls look it up again.
		''' </summary>
		Public Shared Function MyOwnOutlookAddressEntry() As Outlook.AddressEntry
			If moMyOwnOutlookAddressEntry IsNot Nothing Then
				Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
			End If

			If mobjNS IsNot Nothing AndAlso mobjNS.Accounts IsNot Nothing AndAlso mobjNS.Accounts.Count > 0 Then
				Try
					moMyOwnOutlookAddressEntry = mobjNS.Accounts(1).CurrentUser.AddressEntry
					If moMyOwnOutlookAddressEntry IsNot Nothing Then
						Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
					End If
				Catch ex As Exception
				End Try
			End If

			If objOutlookApp Is Nothing Then
				moMyOwnOutlookAddressEntry = Nothing
				Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
			ElseIf objOutlookApp.Session Is Nothing Then
				moMyOwnOutlookAddressEntry = Nothing
				Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
			ElseIf objOutlookApp.Session.CurrentUser Is Nothing Then
				moMyOwnOutlookAddressEntry = Nothing
				Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
			Else
				moMyOwnOutlookAddressEntry = objOutlookApp.Session.CurrentUser.AddressEntry
				If moMyOwnOutlookAddressEntry IsNot Nothing Then
					Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
				Else
					moMyOwnOutlookAddressEntry = Nothing
					Return CType(moMyOwnOutlookAddressEntry, Outlook.AddressEntry)
				End If
			End If
		End Function

		''' <summary>
		''' Fills mobjNS from objOutlookApp on first use, so objOutlookApp must be available by
		''' then.
		''' </summary>
		Friend Shared ReadOnly Property MAPINamespace() As Outlook.NameSpace
			Get
				If mobjNS IsNot Nothing Then
					Return mobjNS
				Else
					mobjNS = objOutlookApp.GetNamespace("MAPI")
					Return mobjNS
				End If
			End Get
		End Property

		''' <summary>
		''' Cached after the first successful lookup; errors from GetDefaultFolder reach the caller.
		''' InboxFolder and OutboxFolder follow the same pattern.
		''' </summary>
		Friend Shared ReadOnly Property SentItemsFolder() As Outlook.MAPIFolder
			Get
				If moSentItems IsNot Nothing Then
					Return moSentItems
				Else
					moSentItems = MAPINamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)
					Return moSentItems
				End If
			End Get
		End Property

		''' <summary>
		''' Unlike the other default folders, errors are swallowed here and Nothing is returned,
		''' with the lookup retried on the next call.
		''' </summary>
		Friend Shared ReadOnly Property DeletedItemsFolder() As Outlook.MAPIFolder
			Get
				If moDeletedItems IsNot Nothing Then
					Return moDeletedItems
				Else
					Try
						moDeletedItems = MAPINamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
					Catch
					End Try
					Return moDeletedItems
				End If
			End Get
		End Property

		Friend Shared ReadOnly Property InboxFolder() As Outlook.MAPIFolder
			Get
				If moInbox IsNot Nothing Then
					Return moInbox
				Else
					moInbox = MAPINamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
					Return moInbox
				End If
			End Get
		End Property

		Friend Shared ReadOnly Property OutboxFolder() As Outlook.MAPIFolder
			Get
				If moOutbox IsNot Nothing Then
					Return moOutbox
				Else
					moOutbox = MAPINamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderOutbox)
					Return moOutbox
				End If
			End Get
		End Property

		''' <summary>
		''' The lookup is attempted at most once: mbAllPublicFoldersGot is set first, so if the
		''' store has no public folders or the call throws, every later call returns Nothing without
		''' retrying.
		''' </summary>
		Friend Shared ReadOnly Property AllPublicFolders() As Outlook.MAPIFolder
			Get
				If moAllPublicFolders IsNot Nothing Then
					Return moAllPublicFolders
				ElseIf mbAllPublicFoldersGot Then
					Return Nothing
				Else
					mbAllPublicFoldersGot = True
					Try
						moAllPublicFolders = MAPINamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olPublicFoldersAllPublicFolders)
					Catch
					End Try
					Return moAllPublicFolders
				End If
			End Get
		End Property

#End Region

	End Class

End Namespace
