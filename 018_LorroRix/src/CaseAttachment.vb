''' <summary>
''' One case document listed in the attachment windows.
''' </summary>
Public Class CaseAttachment
  Public Property ClassDescription As String
  Public Property DateEntered As String
  Public Property DiaryID As Integer
  Public Property DocClass As String
  Public Property Document As String
  Public Property DocumentDate As String
  Public Property EnteredBy As String
  Public Property Extension As String
  Public Property FilePath As String
  Public Property UNCFilePath As String
  Public Property TempFilePath As String
  Public Property Name As String
  Public Property TrackReference As Integer
  Public Property TYPE As String
  Public Property VerboseType As String
  Public Property IsShared As Boolean
  Public Property AlreadyClicked As Boolean

  ''' <summary>The type column of the list shows the verbose type.</summary>
  Public ReadOnly Property DocumentType As String
    Get
      Return VerboseType
    End Get
  End Property

  ''' <summary>The class column of the list shows the class description.</summary>
  Public ReadOnly Property DocumentClass As String
    Get
      Return ClassDescription
    End Get
  End Property
End Class
