Imports System.IO

Partial Public Class AddCaseAttachments

  ''' <summary>
  ''' The page for the browser preview: the temp copy when it is there, else the document itself,
  ''' else its UNC path; oDefault when none of them exists.
  ''' </summary>
  Private Function GetPreviewDoc(sPreviewTemp As String, sPreviewDoc As String, sPreviewUNC As String, oDefault As Uri) As Uri
    For Each sFile As String In {sPreviewTemp, sPreviewDoc, sPreviewUNC}
      If Not String.IsNullOrEmpty(sFile) AndAlso File.Exists(sFile) Then Return New Uri(sFile)
    Next
    Return oDefault
  End Function

End Class
