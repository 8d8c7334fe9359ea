Imports System.Net
Imports System.Text
Imports System.Windows
Imports Newtonsoft.Json

''' <summary>
''' Sends the typed one-time code together with the token and user name. If anything fails before
''' a response arrives, it returns quietly, so the dialog stays open and Cancelled stays True.
''' </summary>
Public Class Evlavel365OTP

  Private msAzureMaster As String
  Private msOTPToken As String
  Private msUserName As String

  ''' <summary>
  ''' This only becomes False once a response body has been read. Callers should check it before
  ''' using ResponseString.
  ''' </summary>
  Public Property Cancelled As Boolean = True
  Public Property ResponseString As String = String.Empty

  Public Sub New(ByVal sAzureMaster As String, ByVal sOTPToken As String, ByVal sUserName As String, ByVal sPhoneNo As String)

    ' This call is required by the designer.
    InitializeComponent()
    rPhoneNumber.Text = sPhoneNo
    ' Add any initialization after the InitializeComponent() call.
    msAzureMaster = sAzureMaster
    msOTPToken = sOTPToken
    msUserName = sUserName
  End Sub

  Private Sub AuthenticateOTP(sender As Object, e As RoutedEventArgs)

    ' Craft the message to send:
    Const sTemplate As String = "{0}api/Account/AuthVerifyOTPForKEYHM"
    Dim sVerifyURL As String = String.Format(sTemplate, msAzureMaster)

    ' Create the URL that I'm going to send this to:
    Dim URL As Uri = Nothing
    Try
      URL = New Uri(sVerifyURL)
    Catch ex As Exception
      ' If the base address can't be parsed, nothing is sent and the dialog stays open.
      Return
    End Try

    ' Create the REST method
    Dim request As WebRequest = Nothing
    Try
      ' TryCast gives Nothing for a scheme that isn't HTTP, and then the whole exchange is
      ' skipped.
      request = TryCast(HttpWebRequest.Create(URL), HttpWebRequest)
    Catch ex As Exception
    End Try

    If Not request Is Nothing Then

      ' Set the Request method
      Try
        request.Method = "POST"
        request.ContentType = "application/json"
      Catch ex As Exception
        Try
          request = Nothing
        Catch innerEx As Exception
        End Try
        Return
      End Try

      ' Convert the post to a JSON object
      Dim JsonPostMsg As String = JsonConvert.SerializeObject(New AzureLogonDTO With {.OTPAccessToken = msOTPToken, .Username = msUserName, .OTPCode = tbOTP.Text})
      Dim encoding As New UTF8Encoding()
      ' ContentLength must be the UTF-8 byte count, not the character count, because "é" is one
      ' character but two bytes.
      Dim bytes As Byte() = encoding.GetBytes(JsonPostMsg)

      ' Set the length of what's being added into the http packet
      request.ContentLength = bytes.Length
      Dim newStream As System.IO.Stream = Nothing

      ' Convert the post to a request object
      Try
        newStream = request.GetRequestStream()
        newStream.Write(bytes, 0, bytes.Length)
      Catch ex As Exception
        If Not newStream Is Nothing Then
          Try
            newStream.Close()
          Catch innerEx As Exception
          End Try
          Try
            newStream.Dispose()
          Catch innerEx As Exception
          End Try
          newStream = Nothing
          request = Nothing
          Return
        End If
      End Try

      ' The request stream must be closed before GetResponse, or the body is not finished.
      If Not newStream Is Nothing Then
        Try
          newStream.Close()
        Catch ex As Exception
        End Try
        Try
          newStream.Dispose()
        Catch ex As Exception
        End Try
      End If

      ' Send this to the server
      Dim response As HttpWebResponse = Nothing
      Try
        ' A status that isn't a success raises a WebException here: its response is released,
        ' the user is told, and the dialog stays open for another try.
        response = TryCast(request.GetResponse, HttpWebResponse)
      Catch ex As WebException When ex.Response IsNot Nothing
        Try
          ex.Response.Close()
        Catch innerEx As Exception
        End Try
        MessageBox.Show(ResCode.GetResourceString("AzureAuthenticationFailure"), ResCode.GetResourceString("CannotProceed"), MessageBoxButton.OK, MessageBoxImage.Error)
        request = Nothing
        Return
      Catch ex As Exception
        request = Nothing
        Return
      End Try

      If Not response Is Nothing Then
        Dim statusCode As HttpStatusCode = response.StatusCode    ' Not used, but retained for ease of debugging
      End If
      ' Not testing the response status code, becuase the response string might have information in it:
      Dim stream As System.IO.Stream = Nothing

      Try
        stream = response.GetResponseStream()
      Catch ex As Exception
        Try
          response.Close()
        Catch innerEx As Exception
        End Try
        Try
          response.Dispose()
        Catch innerEx As Exception
        End Try
        response = Nothing
        request = Nothing
        Return
      End Try

      If stream Is Nothing Then
        Try
          response.Close()
        Catch ex As Exception
        End Try
        Try
          response.Dispose()
        Catch ex As Exception
        End Try
        response = Nothing
        request = Nothing
        Return
      End If

      Dim sr As System.IO.StreamReader = Nothing
      Try
        sr = New System.IO.StreamReader(stream)
      Catch ex As Exception
        Try
          stream.Close()
        Catch ex2 As Exception
        End Try
        Try
          stream.Dispose()
        Catch ex2 As Exception
        End Try
        Try
          response.Close()
        Catch ex2 As Exception
        End Try
        Try
          response.Dispose()
        Catch ex2 As Exception
        End Try
        response = Nothing
        request = Nothing
        Return
      End Try

      Dim sReadData As String = String.Empty

      Try
        ' If this read fails, the dialog still closes, with Cancelled False and an empty
        ' ResponseString.
        sReadData = sr.ReadToEnd()
      Catch ex As Exception
      End Try

      Try
        sr.Close()
      Catch ex As Exception
      End Try

      Try
        sr.Dispose()
      Catch ex As Exception
      End Try
      sr = Nothing

      Try
        stream.Close()
      Catch ex As Exception
      End Try
      Try
        stream.Dispose()
      Catch ex As Exception
      End Try
      stream = Nothing
      Try
        response.Close()
      Catch ex As Exception
      End Try
      Try
        response.Dispose()
      Catch ex As Exception
      End Try
      response = Nothing
      request = Nothing

      ' The raw body is handed back unparsed, and the caller decides what it means.
      Me.ResponseString = sReadData

      Cancelled = False
      GetWindow(Me).Close()
    End If
  End Sub

  Private Sub Outtahere(sender As Object, e As RoutedEventArgs)
    GetWindow(Me).Close()
  End Sub

  Private Sub Evlavel365OTP_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    ' The code box gets focus every time the window is activated, so the user can type straight
    ' away.
    tbOTP.Focus()
  End Sub
End Class
