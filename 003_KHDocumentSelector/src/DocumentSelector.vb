' Lets other code show a modal WPF window for picking a Word, Excel or PowerPoint document, and
' returns the chosen list item or Nothing on cancel. The shared class also reads two
' document-folder configuration settings. It caches the current handler's privilege bits and
' queries the database again only when the logged-on handler changes.
Imports System.Windows
Imports System.Windows.Interop
Imports KHCommonControls

Public Class DocumentSelector
    ''' <summary>
    ''' Handler code whose privileges are held in mnHandlerPrivileges; together the two fields form
    ''' a one-entry cache keyed on the handler.
    ''' </summary>
    Friend Shared msLastHandlerRetrieved As String = String.Empty
    Private Shared mnHandlerPrivileges As Long = 0
    Friend Shared ReadOnly Property HandlerPrivileges() As Long
        Get
            ' Two reads as handler A query once; a later switch to handler B resets the value to 0
            ' and queries again.
            If msLastHandlerRetrieved = ComponentLogon.LogonHandler.sHandler Then
                ' Current handler same as previously retrieved handler
            Else
                ' Current handler different from previous; set last handler and reset mnHandlerPrivileges
                msLastHandlerRetrieved = ComponentLogon.LogonHandler.sHandler
                mnHandlerPrivileges = 0

                ' Retrieve Privileges
                Dim objKHData As GalvoNix.KHData = Nothing

                ' If the data object cannot be created, the Fill call below throws and is
                ' swallowed, so the value stays 0 for this handler until the handler changes.
                Try
                    objKHData = New GalvoNix.KHData()
                Catch
                End Try

                Dim ds As DataSet = Nothing
                Dim aParam(0) As OleDb.OleDbParameter
                aParam(0) = New OleDb.OleDbParameter("@HandlerCode", OleDb.OleDbType.VarChar, 10)
                aParam(0).Value = msLastHandlerRetrieved

                Try
                    ds = objKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetHandlerLogon]", aParam)
                Catch
                End Try

                If ds IsNot Nothing Then
                    If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso _
                        ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then

                        ' Only the first row's BitWiseID is used; with no tables or rows the value
                        ' stays 0 and is still cached.
                        mnHandlerPrivileges = ds.Tables(0).Rows(0).Item("BitWiseID")
                    End If
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                End If
            End If

            Return mnHandlerPrivileges
        End Get
    End Property

    Public Shared Function SelectDocument(nOwner As IntPtr, ByVal SelectDocType As DocumentType) As DSDocumentListItem
        Dim oDlg As New DocumentSelectorWindow

        ' Setting the Win32 owner keeps the dialog modal over a non-WPF host window; IntPtr.Zero
        ' leaves it unowned.
        If nOwner <> IntPtr.Zero Then
            Dim wOwner As New WindowInteropHelper(oDlg)
            wOwner.Owner = nOwner
        End If

        ' Values outside the three cases leave the dialog's list type at its default.
        Select Case SelectDocType

            Case DocumentType.Word
                oDlg.DoListDocumentType = DSDocumentListItem.ListDocumentType.Document
            Case DocumentType.Excel
                oDlg.DoListDocumentType = DSDocumentListItem.ListDocumentType.Spreadsheet
            Case DocumentType.Powerpoint
                oDlg.DoListDocumentType = DSDocumentListItem.ListDocumentType.Presentation
        End Select

        ' ShowDialog returns a nullable Boolean, so comparing with True treats both False and
        ' Nothing as a cancel.
        If oDlg.ShowDialog = True Then
            If oDlg.SelectedDocument IsNot Nothing Then
                Return oDlg.SelectedDocument
            End If
        End If

        Return Nothing
    End Function
    Public Enum DocumentType
        Word = 1
        Excel = 2
        Powerpoint = 3
    End Enum
    ''' <summary>
    ''' The private constructor stops instances being made; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub
    Public Shared ReadOnly Property DocFolderDefaultRootName() As String
        Get
            Dim strResult As String = KHCommonControls.SharedProc.GetConfigurationSetting("DocFolderDefaultRootName")

            ' A blank or whitespace-only setting falls back to "Documents"; other values are
            ' returned trimmed, so "  Docs " becomes "Docs".
            If String.IsNullOrEmpty(strResult.Trim) = True Then
                strResult = "Documents"
            End If

            Return strResult.Trim

        End Get
    End Property
    Public Shared ReadOnly Property UseDocFolders() As Boolean
        Get
            Dim strResult As String = KHCommonControls.SharedProc.GetConfigurationSetting("UseDocFolders")

            ' Only the exact text "True" enables folders; any other value, including a missing
            ' one, gives False.
            If Not strResult = "True" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

End Class
Public Class MatterItem
    Public Property Code As String
    Public Property Name As String
    Public Property Description As String

End Class
