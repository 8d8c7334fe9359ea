''' <summary>
''' CalvoTo's own helpers: the session temp folder for downloads and file name cleaning.
''' </summary>
Friend Class Globals
    Private Shared msSessionTempFolder As String

    ''' <summary>
    ''' One folder under the user's temp path for this process, created on first use.
    ''' </summary>
    Friend Shared ReadOnly Property SessionTempFolder As String
        Get
            If String.IsNullOrEmpty(msSessionTempFolder) Then
                msSessionTempFolder = IO.Path.Combine(IO.Path.GetTempPath(), "CalvoTo", Process.GetCurrentProcess().Id.ToString)
            End If
            IO.Directory.CreateDirectory(msSessionTempFolder)
            Return msSessionTempFolder
        End Get
    End Property

    ''' <summary>
    ''' Replaces each character outside the allowed set with "_", one for one, so the length
    ''' never changes. Separators such as \ / : are replaced too, so pass a single name.
    ''' </summary>
    Friend Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        Dim i As Integer = sOrg.Length()
        Dim nPos As Integer
        Dim sTest As String
        Dim sRep As String = ""

        For nPos = 1 To i
            sTest = sOrg.Substring(nPos - 1, 1)
            Select Case True
                Case sTest >= "a" And sTest <= "z"
                    sRep = sRep & sTest
                Case sTest >= "A" And sTest <= "Z"
                    sRep = sRep & sTest
                Case sTest >= "0" And sTest <= "9"
                    sRep = sRep & sTest
                Case sTest = "#" Or sTest = "$" Or sTest = "@" Or sTest = " " Or sTest = "."
                    sRep = sRep & sTest
                Case "'-&éáíóúâäàåçêëèïîìÄÅÉæÆôöòûùÿÖÜ€¢$£ð¥₧ŠšŽœŒžŸ¢£ÀÁÂÃÇÈÉÊËÌÍÎÏÐñÑÒÓÔÕÖØÙÚÛÜÝß=".IndexOf(sTest) > -1
                    sRep = sRep & sTest
                Case Else
                    sRep = sRep & "_"
            End Select
        Next

        Return sRep
    End Function
End Class
