' Decides whether the document, workbook or presentation open in the Office host should be treated
' as read-only. Word, Excel and PowerPoint are handled in three parallel branches that follow the
' same rule: an item the host reports as read-only counts as read-only, unless its full path
' starts with the local application data folder and contains "Content.Outlook". Every other host,
' and any error, gives False.
Imports AddinExpress.OL
Imports System.Management
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Microsoft.Office.Core
Imports System.Drawing

Imports GalvoNix
Imports NetDocument.Utils
Imports NetDocument
Imports GalvoNix.EvlavelNetDoc

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "PRIVATE FUNCTIONS"

    ''' <summary>
    ''' Returns True only when the host flags the active item read-only and the Outlook path
    ''' exception does not apply; otherwise it returns False.
    ''' </summary>
    Private Function IsActiveItemReadOnly() As Boolean
        Try
            If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                ' If Word reports the document as writable, this branch exits and execution drops
                ' to the final Return False.
                If (CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument, Microsoft.Office.Interop.Word._Document).ReadOnly = True) Then
                    Dim sFullName As String = String.Empty
                    Dim bReadOnly As Boolean = True
                    ' A failure reading FullName is swallowed, so the path test below runs on
                    ' whatever name was read.
                    Try
                        sFullName = CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument, Microsoft.Office.Interop.Word._Document).FullName
                    Catch
                    End Try
                    ' Both conditions must hold to clear the flag. For example, a path under the
                    ' local application data folder that contains "\Content.Outlook\" is cleared,
                    ' while the same file name under another folder stays read-only.
                    If sFullName.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)) = 0 Then
                        If sFullName.IndexOf("Content.Outlook") > -1 Then
                            bReadOnly = False
                        End If
                    End If

                    Return bReadOnly

                End If
            ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                If (CType(CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).ReadOnly = True) Then
                    Dim sFullName As String = String.Empty
                    Dim bReadOnly As Boolean = True
                    Try
                        sFullName = CType(CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).FullName
                    Catch
                    End Try
                    If sFullName.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)) = 0 Then
                        If sFullName.IndexOf("Content.Outlook") > -1 Then
                            bReadOnly = False
                        End If
                    End If

                    Return bReadOnly

                End If
            ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
                ' PowerPoint reports ReadOnly as an MsoTriState rather than a Boolean, so any
                ' value other than msoFalse counts as read-only.
                If (CType(CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).ReadOnly <> MsoTriState.msoFalse) Then
                    Dim sFullName As String = String.Empty
                    Dim bReadOnly As Boolean = True
                    Try
                        sFullName = CType(CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).FullName
                    Catch
                    End Try
                    If sFullName.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)) = 0 Then
                        If sFullName.IndexOf("Content.Outlook") > -1 Then
                            bReadOnly = False
                        End If
                    End If

                    Return bReadOnly

                End If

            End If
        Catch
        End Try
        ' This is reached for an unrecognised host, for a writable item, or when any call above
        ' throws.
        Return False
    End Function
#End Region

End Class
