Imports System.Collections.Generic
Imports System.IO
''' <summary>
''' One mail or attachment to be saved to a case, with the options chosen for it.
''' </summary>
Public Class AttachmentEntry
  Public Property FilePath As String
  Public Property Name As String
  Public Property SaveName As String
  Public Property OriginalSubject As String
  Public Property FileDate As String
  Public Property FileDisplayDate As String
  Public Property ActualFileDate As Date
  Public Property Type As String
  Public Property VerboseType As String
  Public Property CaseCode As String
  Public Property ActionCode As String
  Public Property ActionWorkType As String
  Public Property ClassCode As String
  Public Property ClassDescription As String
  Public Property TrackReference As Integer
  Public Property FileText As String
  Public Property IsMainMailFile As Boolean
  Public Property IsEmbedded As Boolean
  Public Property Selected As Boolean
  Public Property CopyFailed As Boolean
  Public Property colDocumentClasses As List(Of DocumentClass)
  Public Property colTemplateActions As List(Of TemplateAction)
  Public Property colWorkTypes As List(Of WorkType)
  ''' <summary>Why the entry failed to reach the case; empty while nothing has gone wrong.</summary>
  Public Property Status As String = String.Empty

  ''' <summary>The copy into the case failed and no access error was reported.</summary>
  Public Sub SetStatusFileNotExists()
    CopyFailed = True
    Status = "The file does not exist or could not be copied"
  End Sub

  ''' <summary>The copy into the case was refused for lack of access.</summary>
  Public Sub SetStatusUnauthorisedHandler()
    CopyFailed = True
    Status = "You do not have access to the case folder"
  End Sub

  ''' <summary>
  ''' Once the entry has been saved to the case, the local copy of an email (the mail's own file,
  ''' or a .msg/.eml attachment) is deleted. A file that cannot be deleted is left in place.
  ''' </summary>
  Public Sub DeletedAddedEmail()
    If String.IsNullOrEmpty(FilePath) Then Exit Sub
    Dim sExt As String = Path.GetExtension(FilePath).ToLowerInvariant()
    If Not (IsMainMailFile OrElse sExt = ".msg" OrElse sExt = ".eml") Then Exit Sub
    Try
      If File.Exists(FilePath) Then
        File.SetAttributes(FilePath, FileAttributes.Normal)
        File.Delete(FilePath)
      End If
    Catch
    End Try
  End Sub
End Class
