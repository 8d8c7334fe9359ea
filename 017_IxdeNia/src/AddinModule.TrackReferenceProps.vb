' Part of the add-in module that writes four custom document properties (site ID, track reference,
' version number and original file location) onto an Office document through late-bound COM calls,
' and reports whether any existing value was changed. It also formats an integer HRESULT as an
' eight-digit hex string. The constructor subscribes module methods and shared global handlers to
' events raised by the data, case-document and network-security libraries before the designer
' components are built. CheckConnection runs a reset and re-authentication sequence when Globals
' says one is due, and it uses the class-level sHandler and moCaseDoc.
Imports System.Runtime.InteropServices

Imports System.Reflection
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports AddinExpress.MSO
Imports AddinExpress.XL
Imports AddinExpress.WD


Imports GalvoNix

Imports ComponentLogon
Imports ComponentLogon.LogonHandler

Imports KHCommonControls.SharedProc


Imports GarlaZo.NetworkSecurity

Imports KHConnectionChecker.ConnectionChecker

Imports KHAzureAuthentication.AzureAuthentication

Imports KHCaseDocs


Imports TelleVia.DocumentGenerator

Partial Public Class AddinModule


  Inherits ADXAddinModule
  Private msTempFolder As String = String.Empty
  Private mbSetFileAsTrackReferenceHandlerSet As Boolean = False

  ''' <summary>
  ''' Adds or updates the four properties and returns True only when an existing property held a
  ''' different value; DebuggerHidden stops the debugger from stepping into it, which also hides the
  ''' exceptions it swallows on purpose.
  ''' </summary>
  <DebuggerHidden()>
  Private Shared Function SetDocPropsTrackReferenceAndFileLocation(ByVal oDoc As Object, ByVal sSiteID As String, ByVal nTrackReference As Integer, ByVal nCurrentVersion As Integer, ByVal sOriginalFileLocation As String) As Boolean
    Dim sExistingSiteID As String = String.Empty
    Dim oCollection As Object = Nothing
    Dim oCollectionType As Type = Nothing
    Dim oFileLocation As Object = Nothing
    Dim oSiteID As Object = Nothing
    Dim oTrackReference As Object = Nothing
    Dim oVersionNo As Object = Nothing

    Dim bChanged As Boolean = False

    Try
      Try
        ' With no document, the collection and its type stay Nothing, so every later step is
        ' skipped and the function returns False.
        If Not (oDoc Is Nothing) Then
          oCollection = oDoc.CustomDocumentProperties
        End If

        If Not (oCollection Is Nothing) Then
          oCollectionType = oCollection.GetType
        End If
      Catch ex As Exception
      End Try

      ' Each lookup has its own Try because Item throws when the named property does not exist;
      ' the variable then stays Nothing, which makes the matching Add below create the property.
      If Not (oCollectionType Is Nothing) Then
        Try
          oSiteID = oCollectionType.InvokeMember("Item",
                                                 BindingFlags.GetProperty,
                                                 Nothing,
                                                 oCollection,
                                                 New Object() {"EvlavelSiteID"})
        Catch
        End Try
        Try
          oTrackReference = oCollectionType.InvokeMember("Item",
                                                         BindingFlags.GetProperty,
                                                         Nothing,
                                                         oCollection,
                                                         New Object() {"EvlavelTrackReference"})
        Catch
        End Try
        Try
          oVersionNo = oCollectionType.InvokeMember("Item",
                                                    BindingFlags.GetProperty,
                                                    Nothing,
                                                    oCollection,
                                                    New Object() {"EvlavelVersionNumber"})
        Catch
        End Try
        Try
          oFileLocation = oCollectionType.InvokeMember("Item",
                                                       BindingFlags.GetProperty,
                                                       Nothing,
                                                       oCollection,
                                                       New Object() {"EvlavelFileLocation"})
        Catch
        End Try
      End If

      ' Add is called with the name, LinkToContent False, a string type and the value. A newly
      ' created property already holds the requested value, so the comparison below finds no
      ' difference; on a document with none of the four properties, the call creates all of them
      ' and returns False.
      If oSiteID Is Nothing Then
        Try
          If Not (oCollectionType Is Nothing) Then
            oSiteID = oCollectionType.InvokeMember("Add",
                                                   BindingFlags.InvokeMethod,
                                                   Nothing,
                                                   oCollection,
                                                   New Object() {"EvlavelSiteID",
                                                                 False,
                                                                 MsoDocProperties.msoPropertyTypeString,
                                                                 sSiteID})
          End If
        Catch ex As Exception
        End Try
      End If

      ' The comparison is late bound on the property's value. For example, an existing "12"
      ' against a new "13" is rewritten and marks the result as changed, while an equal value
      ' causes no write.
      If Not (oSiteID Is Nothing) AndAlso oSiteID.value <> sSiteID Then
        oSiteID.value = sSiteID
        bChanged = True
      End If

      If oTrackReference Is Nothing Then
        Try
          If Not (oCollectionType Is Nothing) Then
            oTrackReference = oCollectionType.InvokeMember("Add",
                                                           BindingFlags.InvokeMethod,
                                                           Nothing,
                                                           oCollection,
                                                           New Object() {"EvlavelTrackReference",
                                                                         False,
                                                                         MsoDocProperties.msoPropertyTypeString,
                                                                         nTrackReference.ToString()})
          End If
        Catch ex As Exception
        End Try
      End If

      ' The track reference is stored as decimal text, so 4711 is compared and written as "4711"
      ' and never as a number.
      If Not (oTrackReference Is Nothing) AndAlso oTrackReference.value <> nTrackReference.ToString() Then
        oTrackReference.value = nTrackReference.ToString()
        bChanged = True
      End If

      If oVersionNo Is Nothing Then
        Try
          If Not (oCollectionType Is Nothing) Then
            oVersionNo = oCollectionType.InvokeMember("Add",
                                                      BindingFlags.InvokeMethod,
                                                      Nothing,
                                                      oCollection,
                                                      New Object() {"EvlavelVersionNumber",
                                                                    False,
                                                                    MsoDocProperties.msoPropertyTypeString,
                                                                    nCurrentVersion.ToString})
          End If
        Catch ex As Exception
        End Try
      End If

      If Not (oVersionNo Is Nothing) AndAlso oVersionNo.value <> nCurrentVersion.ToString Then
        oVersionNo.value = nCurrentVersion.ToString
        bChanged = True
      End If

      If oFileLocation Is Nothing Then
        Try
          If Not (oCollectionType Is Nothing) Then
            oFileLocation = oCollectionType.InvokeMember("Add",
                                                         BindingFlags.InvokeMethod,
                                                         Nothing,
                                                         oCollection,
                                                         New Object() {"EvlavelFileLocation",
                                                                       False,
                                                                       MsoDocProperties.msoPropertyTypeString,
                                                                       sOriginalFileLocation.ToString})
          End If
        Catch ex As Exception
        End Try
      End If

      If Not (oFileLocation Is Nothing) AndAlso oFileLocation.value <> sOriginalFileLocation.ToString Then
        oFileLocation.value = sOriginalFileLocation.ToString
        bChanged = True
      End If

    Catch ex As Exception
    End Try

    ' The releases run after the outer Try, so the proxies obtained are still freed when a step
    ' fails partway; in that case bChanged reflects only the writes made before the failure.
    If Not (oSiteID Is Nothing) Then
      Try
        Marshal.ReleaseComObject(oSiteID)
      Catch
      End Try
    End If
    If Not (oFileLocation Is Nothing) Then
      Try
        Marshal.ReleaseComObject(oFileLocation)
      Catch
      End Try
    End If
    If Not (oVersionNo Is Nothing) Then
      Try
        Marshal.ReleaseComObject(oVersionNo)
      Catch
      End Try
    End If
    If Not (oTrackReference Is Nothing) Then
      Try
        Marshal.ReleaseComObject(oTrackReference)
      Catch
      End Try
    End If
    If Not (oCollection Is Nothing) Then
      Try
        Marshal.ReleaseComObject(oCollection)
      Catch
      End Try
    End If


    oSiteID = Nothing
    oFileLocation = Nothing
    oVersionNo = Nothing
    oTrackReference = Nothing
    oCollection = Nothing
    oCollectionType = Nothing

    ' After all references are dropped, a full collection is forced so that leftover COM wrappers
    ' are reclaimed now instead of at a later collection.
    GC.Collect()

    SetDocPropsTrackReferenceAndFileLocation = bChanged

  End Function


  ''' <summary>
  ''' Builds the hex text digit by digit, looking up each remainder from 0 to 15 in sHexDigits, and
  ''' then pads the result to eight digits and adds a 0x prefix.
  ''' </summary>
  Friend Shared Function ConvertHResultToHexString(ByVal nHResult As Integer) As String
    Dim nRem As Long
    Dim nWork As Long
    Dim sRem As String
    Dim sResult As String

    nWork = nHResult
    sResult = String.Empty

    ' A negative Integer widened to Long carries all ones in its upper 32 bits, and the Xor clears
    ' them to give the unsigned 32-bit value. For example, -1 becomes 4294967295, which yields
    ' eight digits for 15.
    If nWork < 0 Then
      nWork = nWork Xor &HFFFFFFFF00000000L
    End If

    ' Each pass takes the lowest hex digit and puts it in front of the text built so far.
    ' Subtracting the remainder first makes the division by 16 exact. An input of zero skips the
    ' loop, and the padding then gives eight zeros.
    Do While nWork > 0
      nRem = nWork Mod 16
      sResult = sHexDigits(nRem) & sResult
      nWork = nWork - nRem
      nWork = nWork \ 16
    Loop

    ' For example, 255 gives two digits from the loop, and six leading zeros are added here.
    Do While Len(sResult) < 8
      sResult = "0" & sResult
    Loop

    sResult = "0x" & sResult

    Return sResult

  End Function

  <System.Diagnostics.DebuggerNonUserCode()>
  Public Sub New()
    MyBase.New()

    ' The handlers are attached before InitializeComponent, so these events are already routed by
    ' the time the designer components exist.
    AddHandler KHData.AzureHandler, AddressOf Globals.SetAzureHandler
    AddHandler KHData.IPChanged, AddressOf Globals.IPChanged
    AddHandler CaseDoc.OpenPDFFromTrackReference, AddressOf OpenPDFFromTrackReference
    AddHandler CaseDoc.OpenWordDocumentFromTrackReference, AddressOf OpenWordDocumentFromTrackReference
    AddHandler CaseDoc.OpenExcelDocumentFromTrackReference, AddressOf OpenExcelDocumentFromTrackReference
    AddHandler CaseDoc.CheckConnection, AddressOf CheckConnection
    ' The lambda adapts the event to DocText.GetDocumentText with True fixed as its second
    ' argument and returns the text through the ByRef parameter.
    AddHandler GarlaZo.NetworkSecurity.GetDocumentText, Sub(sFile As String, ByRef sDocumentText As String) KHDocTextHandler.DocText.GetDocumentText(sFile, True, sDocumentText)

    Application.EnableVisualStyles()

    'This call is required by the Component Designer.
    InitializeComponent()

  End Sub

  ''' <summary>
  ''' Raised by CaseDoc before a connection is used. When a reset is due, it clears the cached
  ''' identity and settings, authenticates again and, if that succeeds, confirms that a handler code
  ''' is available before validating the connection.
  ''' </summary>
  Private Sub CheckConnection()
    ' Nothing happens unless Globals reports that a reset is needed; the email is cleared and the
    ' data, module, shared and network-security settings are reset in that order.
    If Globals.MustReset() Then
      AzureEmailAddress = String.Empty

      KHData.FullReset(True)
      Reset()
      KHCommonControls.SharedProc.ResetSettings()

      GarlaZo.NetworkSecurity.ResetSettings()

      ' Authentication is attempted only when Globals reports that blob storage applies, and the
      ' connection is validated only if authentication succeeds.
      If Globals.CheckAzureBlobStorage() Then
        Dim bAuthenticated As Boolean = False

        CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bAuthenticated)
        If bAuthenticated Then
          ' A handler code is looked for only when sHandler is empty. It is taken first from the
          ' current KHData object; if that is blank, a logon is tried, any logon error is ignored,
          ' and success is judged only by whether sHandler got set.
          If String.IsNullOrEmpty(sHandler) Then
            Dim oKHData As KHData = Nothing
            Dim bOK As Boolean = False
            Try
              oKHData = Globals.GetGalvoNixObject()
              If Not oKHData.CurrentHandlerCode Is Nothing AndAlso oKHData.CurrentHandlerCode.Length > 0 Then
                sHandler = oKHData.CurrentHandlerCode
                bOK = True
              Else
                Try
                  LogonToEvlavel("KHFramework",
                                  "KHDesktop_OfficeAddin")
                Catch
                End Try
                If String.IsNullOrEmpty(sHandler) = False Then
                  bOK = True
                End If
              End If
            Catch
            Finally
              ' The KHData object is disposed in the Finally block, so it is released whether the
              ' lookup succeeds, falls back to logon or throws.
              If Not (oKHData Is Nothing) Then
                Try
                  oKHData.Dispose()
                Catch
                End Try
                oKHData = Nothing
              End If
            End Try
            ' Without a handler code the user is told a login is required, and the connection
            ' check is skipped.
            If Not bOK Then
              MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
              Exit Sub
            End If
          End If
          CheckConnectionValid(moCaseDoc, Me.HostApplication)
        End If
      End If
    End If

  End Sub

  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

End Class
