Imports System.IO
Imports System.Windows

''' <summary>
''' The "Open Document" window: the case document list of AddCaseAttachmentsFmw (type and class
''' filters, search, sorting, folders, preview), whose button and double-click open the selected
''' documents instead of attaching them to a mail. The options that only concern attaching are
''' hidden.
''' </summary>
Public Class OpenCaseAttachmentsFmw
  Inherits AddCaseAttachmentsFmw

  ''' <summary>Raised once before the selected documents are handed on through OpenDocument.</summary>
  Public Event StartOpeningDocuments()
  ''' <summary>Raised for each selected document, in list order.</summary>
  Public Event OpenDocument(oDocument As DocumentToOpen)

  Public Sub New(sCaseLabel As String, bFileSharingEnabled As Boolean)
    MyBase.New(sCaseLabel, bFileSharingEnabled, False)
    Title = "Open " & sCaseLabel & " Documents"
    btnAttach.Content = "Open"
    cbConvertToPDF.Visibility = Visibility.Collapsed
    gLinks.Visibility = Visibility.Collapsed
    cbIncludeTrackChanges.Visibility = Visibility.Collapsed
    cbRemoveTrackreference.Visibility = Visibility.Collapsed
  End Sub

  ''' <summary>
  ''' Hands every selected document on to be opened and closes the window. With nothing selected
  ''' the window stays open.
  ''' </summary>
  Protected Overrides Sub AttachDocuments()
    Dim colSelected As New List(Of CaseAttachment)
    For Each oDocument As CaseAttachment In lvCaseDocuments.SelectedItems
      colSelected.Add(oDocument)
    Next
    If colSelected.Count = 0 Then Exit Sub

    RaiseEvent StartOpeningDocuments()
    For Each oDocument As CaseAttachment In colSelected
      RaiseEvent OpenDocument(New DocumentToOpen With {.TrackReference = oDocument.TrackReference,
                                                       .FileName = DocumentFileName(oDocument)})
    Next
    Cancelled = False
    Close()
  End Sub

  ''' <summary>
  ''' The document's name with its extension (e.g. "Letter.docx"); the stored file's own name when
  ''' the document has no name.
  ''' </summary>
  Private Shared Function DocumentFileName(oDocument As CaseAttachment) As String
    Dim sExt As String = If(oDocument.Extension, String.Empty).Trim().TrimStart("."c)
    Dim sName As String = If(oDocument.Document, String.Empty).Trim()
    If sName = String.Empty Then
      Return Path.GetFileName(If(oDocument.FilePath, String.Empty))
    End If
    If sExt <> String.Empty AndAlso Not sName.EndsWith("." & sExt, StringComparison.OrdinalIgnoreCase) Then
      sName &= "." & sExt
    End If
    Return sName
  End Function
End Class
