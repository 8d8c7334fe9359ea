Imports System.Collections.Generic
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
End Class
