''' <summary>
''' Converts pages of a PDF into PNG images by running Ghostscript as a separate process. The caller
''' sets PDFFile, which also picks the output folder: the PDF's own folder, or otherwise a new
''' folder from Globals.CreateATempFolder. The caller can then set the page range, resolution,
''' colour depth, paper size and password, and calls RenderImages. RenderImages builds the
''' Ghostscript command line from these fields, waits for the process to end and returns the
''' expected path of the first image. Setting RenderTo after PDFFile overrides the folder PDFFile
''' chose, and setting PDFFile again replaces it.
''' </summary>
Friend Class PDFRendering
    Private msFileDoc As String = ""
    Private msRenderTo As String
    Private msPaperSize As String = "a4"
    Private mnResolution As Integer = 300
    ''' <summary>
    ''' This stays 0 until FirstPage is set, and RenderImages reads 0 as no range, so every page is
    ''' rendered even if LastPage was set.
    ''' </summary>
    Private mnFirstPage As Integer
    Private mnLastPage As Integer
    ''' <summary>
    ''' The starting value 0 maps to the pngmono device in RenderImages, so output is black and
    ''' white unless ColourDepth is set.
    ''' </summary>
    Private mnColourDepth As Integer           ' see https://www.ghostscript.com/doc/current/Devices.htm#Specifying_the_device_and_target_device
    Private msPassword As String = String.Empty
    Property Password() As String
        Get
            Return msPassword

        End Get
        Set(ByVal sPassword As String)
            ' Null is stored as an empty string, which RenderImages takes to mean no password.
            If String.IsNullOrEmpty(sPassword) Then
                msPassword = ""
            Else
                msPassword = sPassword
            End If
        End Set
    End Property

    Property RenderTo() As String
        Get
            Return msRenderTo

        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                msRenderTo = ""
            Else
                msRenderTo = Value
            End If
        End Set
    End Property
    Property FirstPage() As Integer
        Get
            Return mnFirstPage

        End Get
        Set(ByVal Value As Integer)
            ' Values below 1 become 1, and LastPage is raised to match if it is lower; for
            ' example, with LastPage 2, setting 5 gives pages 5 to 5.
            If Value < 1 Then
                Value = 1
            End If
            mnFirstPage = Value
            If mnFirstPage > mnLastPage Then
                mnLastPage = mnFirstPage
            End If
        End Set
    End Property
    Property LastPage() As Integer
        Get
            Return mnLastPage

        End Get
        Set(ByVal Value As Integer)
            If Value < 1 Then
                mnLastPage = Value
            End If
            mnLastPage = Value
            ' FirstPage is lowered to match when it is above the new value; for example, FirstPage
            ' 3 followed by LastPage 1 leaves both at 1.
            If mnFirstPage > mnLastPage Then
                mnFirstPage = mnLastPage
            End If
        End Set
    End Property
    Property Resolution() As Integer
        Get
            ' A stored value below 1 also falls back to 300 in the getter, so the property never
            ' reports less than 1.
            If mnResolution < 1 Then
                mnResolution = 300
            End If
            Return mnResolution

        End Get
        Set(ByVal Value As Integer)
            If Value < 1 Then
                Value = 300
            End If
            mnResolution = Value
        End Set
    End Property
    Property ColourDepth() As Integer
        Get
            Return mnColourDepth
        End Get
        Set(ByVal Value As Integer)
            ' Only 0 to 3 are kept, and anything else becomes 2, which is the png256 device in
            ' RenderImages.
            Select Case Value
                Case 0, 1, 2, 3
                    mnColourDepth = Value
                Case Else
                    mnColourDepth = 2  ' see https://www.ghostscript.com/doc/current/Devices.htm#Specifying_the_device_and_target_device
            End Select
        End Set
    End Property
    Property PaperSize() As String
        Get
            If String.IsNullOrEmpty(msPaperSize) Then
                msPaperSize = "a4"
            End If
            Return msPaperSize

        End Get
        Set(ByVal Value As String)
            Try
                If String.IsNullOrEmpty(Value) Then
                    msPaperSize = "a4"
                Else
                    msPaperSize = Value
                End If
            Catch ex As Exception
                msPaperSize = "a4"
            End Try
        End Set
    End Property
    Property PDFFile() As String
        Get
            Return msFileDoc

        End Get
        Set(ByVal Value As String)
            ' The folder part of the path becomes the output folder, so C:\Docs\a.pdf gives
            ' C:\Docs. A path without a backslash, or Nothing, makes Substring throw; the error is
            ' caught and a new temp folder is used instead. If creating that folder fails, the
            ' result is empty and RenderImages returns early.
            msFileDoc = Value


            msRenderTo = ""
            Try
                msRenderTo = msFileDoc.Substring(0, msFileDoc.LastIndexOf("\"))
            Catch ex As Exception
            End Try

            If msRenderTo = "" Then
                msRenderTo = Globals.CreateATempFolder(False)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Renders the pages through Ghostscript and returns the output folder plus sGuid_0001.png
    ''' without checking that the file was written. If RegCode.IsGhostscriptActive is False, the
    ''' Ghostscript path is empty or no output folder is set, it returns the PDF path unchanged
    ''' instead.
    ''' </summary>
    Function RenderImages(ByVal sGuid As String) As String
        Dim sOneFile As String = ""
        If String.IsNullOrEmpty(sGuid) Then
            sGuid = "Page"
        End If

        Dim sDevice As String

        ' The devices select Ghostscript's PNG output: in order, monochrome, 16 colours, 256
        ' colours and 24-bit colour.
        Select Case mnColourDepth
            Case 0
                sDevice = "pngmono"
            Case 1
                sDevice = "png16"
            Case 2
                sDevice = "png256"
            Case 3
                sDevice = "png16m"
            Case Else
                sDevice = "png256"
        End Select

        Dim sbBuilder As System.Text.StringBuilder
        Dim oProcessStartInfo As System.Diagnostics.ProcessStartInfo
        Dim oProcess As System.Diagnostics.Process
        Dim sGhostScriptProgPath As String
        Dim sRenderTo As String
        Dim sPaperSize As String
        Dim sOutFile As String
        Dim sOutputFile As String = ""
        Dim sFirstLast As String
        Dim sLogFile As String
        Dim sPassword As String


        sbBuilder = New System.Text.StringBuilder


        sbBuilder.Append(" " & "-dNOPAUSE")
        sbBuilder.Append(" " & "-dBATCH")
        sbBuilder.Append(" " & "-sDEVICE=" & sDevice)
        ' -dGraphicsAlphaBits=4 turns on Ghostscript's anti-aliasing of vector graphics.
        sbBuilder.Append(" " & "-dGraphicsAlphaBits=4")

        If Not RegCode.IsGhostscriptActive() Then
            Return msFileDoc
        End If

        sGhostScriptProgPath = RegCode.GhostScriptPath()
        If String.IsNullOrEmpty(sGhostScriptProgPath) Then
            Return msFileDoc
        End If

        If String.IsNullOrEmpty(msRenderTo) Then
            Return msFileDoc
        End If
        If Right(msRenderTo, 1) <> "\" Then
            sRenderTo = msRenderTo & "\"
        Else
            sRenderTo = msRenderTo
        End If
        sLogFile = " -sstdout=""" & sRenderTo & "LOG.txt"""

        If String.IsNullOrEmpty(msPaperSize) Then
            msPaperSize = "a4"
        Else
            msPaperSize = msPaperSize
        End If
        ' QuoteArgument keeps a paper size containing spaces or quotes as one command-line
        ' argument.
        sPaperSize = " -sPAPERSIZE=" & QuoteArgument(msPaperSize)


        ' Ghostscript fills %04d with a four-digit counter of output pages. With folder C:\Docs
        ' and prefix Page, the files are C:\Docs\Page_0001.png, Page_0002.png and so on, counted
        ' from 1 even when FirstPage is higher.
        sOutFile = sRenderTo & sGuid & "_%04d.png"
        sOutputFile = " -sOutputFile=""" & sOutFile & """"


        ' Comparing with Nothing compares with 0, the value FirstPage has before it is ever set.
        If mnFirstPage = Nothing Then
            sFirstLast = ""
        Else
            sFirstLast = " -dFirstPage=" & mnFirstPage.ToString & " -dLastPage=" & mnLastPage.ToString

        End If
        If mnResolution < 1 Then
            mnResolution = 300
        End If

        If msPassword = String.Empty Then
            sPassword = String.Empty
        Else
            sPassword = " -sPDFPassword=" & QuoteArgument(msPassword)
        End If

        ' With the defaults and pages 1 to 3, the arguments read -dNOPAUSE -dBATCH
        ' -sDEVICE=pngmono -dGraphicsAlphaBits=4 -sOutputFile="C:\Docs\Page_%04d.png"
        ' -dFirstPage=1 -dLastPage=3 -sPAPERSIZE="a4" -r300 -dQUIET "C:\Docs\a.pdf".
        sbBuilder.Append(sOutputFile & sFirstLast & sPaperSize & sPassword & " -r" & mnResolution.ToString & " -dQUIET ")

        sbBuilder.Append("""") '    start the quote

        sbBuilder.Append(msFileDoc)

        sbBuilder.Append("""") ' close the quote

        Try
            oProcessStartInfo = New System.Diagnostics.ProcessStartInfo

            oProcessStartInfo.FileName = sGhostScriptProgPath
            oProcessStartInfo.Arguments = sbBuilder.ToString()

            oProcessStartInfo.CreateNoWindow = True
            oProcessStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            oProcess = New System.Diagnostics.Process
            oProcess.StartInfo = oProcessStartInfo
            Try
                If oProcess.Start() Then
                    ' WaitForExit has no time limit, so this call blocks until Ghostscript ends.
                    ' If Start throws, the failure is swallowed and the method still returns the
                    ' expected image path.
                    oProcess.WaitForExit()
                End If
            Catch ex As Exception
            End Try
            Try
                ' Close and Dispose each have their own Try, so a failure in one does not skip the
                ' other.
                oProcess.Close()
            Catch ex As Exception
            End Try
            Try
                oProcess.Dispose()
            Catch ex As Exception
            End Try
            oProcess = Nothing

            oProcessStartInfo = Nothing
        Catch ex As Exception

        End Try


        Return sRenderTo & sGuid & "_0001.png"
    End Function

    ''' <summary>
    ''' Wraps a value in double quotes for a Windows command line. Backslashes before a quote are
    ''' doubled and the quote is escaped, and trailing backslashes are doubled so they do not escape
    ''' the closing quote. For example, a\"b becomes "a\\\"b" and C:\dir\ becomes "C:\dir\\".
    ''' </summary>
    Private Shared Function QuoteArgument(ByVal sValue As String) As String
        sValue = System.Text.RegularExpressions.Regex.Replace(sValue, "(\\*)""", "$1$1\""")
        sValue = System.Text.RegularExpressions.Regex.Replace(sValue, "(\\+)$", "$1$1")
        Return """" & sValue & """"
    End Function

    ''' <summary>
    ''' Leaves the field defaults in place: paper a4, 300 dpi, no password, colour depth 0 and no
    ''' page range.
    ''' </summary>
    Sub New()

    End Sub
End Class
