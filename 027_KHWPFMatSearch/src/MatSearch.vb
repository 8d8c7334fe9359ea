Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Interop
Imports System.Xml

''' <summary>
''' Lets the user pick a case (and, with document folders on, a folder of it) in a modal search
''' window. The callers hold one of these per search.
''' </summary>
Public Class MatSearch

    ''' <summary>
    ''' Raised while the window is open when the user picks a choice marked RequestAction; the
    ''' argument is that choice's ButtonOption. The window closes after the handler returns.
    ''' </summary>
    Public Event RequestAction(sActionRequest As String)

    ''' <summary>
    ''' Shows the search owned by oOwner, or else by the native window hOwner. sHandler (else
    ''' AdvancedMatterSearchFmw.msCurrentHandler) is the handler the search runs for; sSearchText
    ''' is searched for at once; sPrompt is shown above the search. One button is shown per choice.
    ''' bCancelled is True when the window is closed without a choice; otherwise oMatter is the
    ''' chosen case and, when bUseDocFolders is on, oDocFolders holds
    ''' &lt;selectedfolders&gt; with a &lt;folder id name&gt; for a saved folder picked in the tree.
    ''' bIncludeClosed lists closed cases too; bFileSharing turns on the tree's sharing options;
    ''' sDocFolderRootName names the root of a case that has no folders yet. No caller passes True
    ''' for bReserved and nothing depends on it.
    ''' </summary>
    Public Sub AdvancedMatterSearchForFramework(ByVal oOwner As Window, ByVal hOwner As IntPtr, ByVal sHandler As String,
                                                ByVal sSearchText As String, ByVal sPrompt As String, ByRef bCancelled As Boolean,
                                                ByVal oChoices As List(Of MatterSearchChoice), ByRef oMatter As MatterListEntry,
                                                ByVal bIncludeClosed As Boolean, ByVal bReserved As Boolean, ByVal bUseDocFolders As Boolean,
                                                ByVal bFileSharing As Boolean, ByVal sDocFolderRootName As String, ByRef oDocFolders As XmlDocument)
        If String.IsNullOrEmpty(sHandler) Then
            sHandler = AdvancedMatterSearchFmw.msCurrentHandler
        End If
        If oChoices Is Nothing Then
            oChoices = New List(Of MatterSearchChoice)
        End If

        Dim oWin As New AdvancedMatterSearchFmw(sHandler, sSearchText, sPrompt, oChoices, bIncludeClosed, bUseDocFolders, bFileSharing, sDocFolderRootName)
        If oOwner IsNot Nothing Then
            oWin.Owner = oOwner
        ElseIf hOwner <> IntPtr.Zero Then
            Dim oHelper As New WindowInteropHelper(oWin)
            oHelper.Owner = hOwner
        End If
        AddHandler oWin.RequestAction, AddressOf Window_RequestAction

        Dim bResult As Boolean? = oWin.ShowDialog()

        RemoveHandler oWin.RequestAction, AddressOf Window_RequestAction
        bCancelled = Not (bResult.HasValue AndAlso bResult.Value)
        If Not bCancelled Then
            oMatter = oWin.SelectedMatter
            If bUseDocFolders Then
                oDocFolders = oWin.DocumentFolders
            End If
        End If
    End Sub

    Private Sub Window_RequestAction(sActionRequest As String)
        RaiseEvent RequestAction(sActionRequest)
    End Sub

End Class
