' Stand-in for the iManage Work server's library storage: workspaces, folders and documents kept in a folder on disk.
Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>
''' Each directory directly under the root is a workspace and each directory below that a folder.
''' A container's id sits in its ".id" file, given out from the counter in the root's ".next" file
''' the first time the directory is seen. A document numbered n lives in its folder as n.json (the
''' profile) and n.bin (the content); its id is DATABASE!n.1.
''' </summary>
Public Class DiskStore
    Private ReadOnly msRoot As String
    Private ReadOnly msDatabase As String
    Private ReadOnly moJson As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private ReadOnly moLock As New Object

    Public Sub New(sRoot As String, sDatabase As String)
        msRoot = Path.GetFullPath(sRoot)
        msDatabase = sDatabase
        Directory.CreateDirectory(msRoot)
    End Sub

    Public ReadOnly Property Database As String
        Get
            Return msDatabase
        End Get
    End Property

    ''' <summary>
    ''' Makes a workspace directory under the root and returns its id. A matter's workspace keeps its
    ''' client and matter number (custom1 and custom2) in its ".matter" file, one a line.
    ''' </summary>
    Public Function AddWorkspace(sName As String, Optional sClient As String = Nothing, Optional sMatterNo As String = Nothing) As String
        Dim sDir As String = Directory.CreateDirectory(Path.Combine(msRoot, sName)).FullName
        If sClient IsNot Nothing Then File.WriteAllLines(Path.Combine(sDir, ".matter"), {sClient, sMatterNo})
        Return IdOfDir(sDir)
    End Function

    ''' <summary>The workspaces whose custom1 and custom2 are the ones given (Nothing matches any).</summary>
    Public Function FindWorkspaces(sCustom1 As String, sCustom2 As String, sOwner As String) As List(Of Dictionary(Of String, Object))
        Dim oList As New List(Of Dictionary(Of String, Object))
        For Each sDir As String In Directory.GetDirectories(msRoot)
            Dim o As Dictionary(Of String, Object) = ContainerProfile(sDir, sOwner)
            If (sCustom1 Is Nothing OrElse sCustom1 = CStr(o("custom1"))) AndAlso (sCustom2 Is Nothing OrElse sCustom2 = CStr(o("custom2"))) Then oList.Add(o)
        Next
        Return oList
    End Function

    ''' <summary>Makes a folder inside a workspace or folder and returns its id.</summary>
    Public Function AddFolder(sParentId As String, sName As String) As String
        Dim sParent As String = FindContainer(sParentId)
        If sParent Is Nothing Then Throw New ArgumentException("No container " & sParentId)
        Return IdOfDir(Directory.CreateDirectory(Path.Combine(sParent, sName)).FullName)
    End Function

    Public Function AllContainers() As List(Of String)
        Return New List(Of String)(Directory.GetDirectories(msRoot, "*", SearchOption.AllDirectories))
    End Function

    Public Function IdOfDir(sDir As String) As String
        SyncLock moLock
            Dim sIdFile As String = Path.Combine(sDir, ".id")
            If File.Exists(sIdFile) Then Return File.ReadAllText(sIdFile).Trim
            Dim sId As String = msDatabase & "!" & NextNumber().ToString
            File.WriteAllText(sIdFile, sId)
            Return sId
        End SyncLock
    End Function

    Private Function NextNumber() As Integer
        SyncLock moLock
            Dim sFile As String = Path.Combine(msRoot, ".next")
            Dim n As Integer = 1
            If File.Exists(sFile) Then n = CInt(File.ReadAllText(sFile).Trim)
            File.WriteAllText(sFile, (n + 1).ToString)
            Return n
        End SyncLock
    End Function

    ''' <summary>The directory of the workspace or folder with this id, or Nothing.</summary>
    Public Function FindContainer(sId As String) As String
        If String.IsNullOrEmpty(sId) Then Return Nothing
        For Each sDir As String In AllContainers()
            If String.Equals(IdOfDir(sDir), sId, StringComparison.OrdinalIgnoreCase) Then Return sDir
        Next
        Return Nothing
    End Function

    Public Function IsWorkspace(sDir As String) As Boolean
        Return String.Equals(Path.GetDirectoryName(sDir.TrimEnd(Path.DirectorySeparatorChar)), msRoot, StringComparison.Ordinal)
    End Function

    Private Function WorkspaceDir(sDir As String) As String
        Do Until IsWorkspace(sDir)
            sDir = Path.GetDirectoryName(sDir)
        Loop
        Return sDir
    End Function

    Public Function ContainerProfile(sDir As String, sOwner As String) As Dictionary(Of String, Object)
        Dim sWorkspace As String = WorkspaceDir(sDir)
        Dim o As New Dictionary(Of String, Object)
        o("database") = msDatabase
        o("id") = IdOfDir(sDir)
        o("name") = Path.GetFileName(sDir)
        o("edit_date") = IsoDate(Directory.GetLastWriteTimeUtc(sDir))
        o("default_security") = "inherit"
        o("description") = String.Empty
        o("folder_type") = "regular"
        o("has_subfolders") = Directory.GetDirectories(sDir).Length > 0
        o("is_hidden") = False
        o("owner") = sOwner
        If Not IsWorkspace(sDir) Then o("parent_id") = IdOfDir(Path.GetDirectoryName(sDir))
        o("view_type") = "document"
        o("workspace_id") = IdOfDir(sWorkspace)
        o("workspace_name") = Path.GetFileName(sWorkspace)
        o("wstype") = If(IsWorkspace(sDir), "workspace", "folder")
        Dim sMatter As String = Path.Combine(sWorkspace, ".matter")
        Dim oCustom As String() = If(File.Exists(sMatter), File.ReadAllLines(sMatter), {"", ""})
        o("custom1") = oCustom(0)
        o("custom2") = oCustom(1)
        Return o
    End Function

    ''' <summary>The folders directly inside a workspace or folder, by name.</summary>
    Public Function Children(sDir As String, sOwner As String) As List(Of Dictionary(Of String, Object))
        Dim oList As New List(Of Dictionary(Of String, Object))
        Dim oDirs As String() = Directory.GetDirectories(sDir)
        Array.Sort(oDirs, StringComparer.OrdinalIgnoreCase)
        For Each sSub As String In oDirs
            oList.Add(ContainerProfile(sSub, sOwner))
        Next
        Return oList
    End Function

    ''' <summary>Stores a new document in the folder and returns its profile.</summary>
    Public Function AddDocument(sFolderDir As String, oProfile As Dictionary(Of String, Object), bContent As Byte()) As Dictionary(Of String, Object)
        Dim n As Integer = NextNumber()
        Dim o As New Dictionary(Of String, Object)
        For Each sKey As String In {"name", "author", "operator", "type", "class", "default_security", "extension", "last_user", "comment"}
            If oProfile.ContainsKey(sKey) AndAlso oProfile(sKey) IsNot Nothing Then o(sKey) = oProfile(sKey).ToString
        Next
        If Not o.ContainsKey("name") OrElse String.IsNullOrEmpty(CStr(o("name"))) Then Throw New ArgumentException("The document profile has no name")
        o("database") = msDatabase
        o("document_number") = n
        o("version") = 1
        o("id") = msDatabase & "!" & n.ToString & ".1"
        o("size") = bContent.Length
        Dim sNow As String = IsoDate(Date.UtcNow)
        o("edit_date") = sNow
        o("edit_profile_date") = sNow
        o("create_date") = sNow
        o("file_edit_date") = If(oProfile.ContainsKey("edit_date"), oProfile("edit_date"), sNow)
        o("file_create_date") = If(oProfile.ContainsKey("create_date"), oProfile("create_date"), sNow)
        o("in_use") = False
        o("is_checked_out") = False
        o("has_attachment") = False
        o("is_hipaa") = False
        o("wstype") = "document"
        File.WriteAllBytes(Path.Combine(sFolderDir, n.ToString & ".bin"), bContent)
        SaveDocument(sFolderDir, o)
        Return o
    End Function

    Public Sub SaveDocument(sFolderDir As String, o As Dictionary(Of String, Object))
        File.WriteAllText(Path.Combine(sFolderDir, o("document_number").ToString & ".json"), moJson.Serialize(o))
    End Sub

    ''' <summary>The folder holding the document with this id, or Nothing when there is none.</summary>
    Public Function FindDocument(sId As String, ByRef oProfile As Dictionary(Of String, Object)) As String
        For Each sDir As String In AllContainers()
            For Each sFile As String In Directory.GetFiles(sDir, "*.json")
                Dim o As Dictionary(Of String, Object) = ReadDocument(sFile)
                If String.Equals(CStr(o("id")), sId, StringComparison.OrdinalIgnoreCase) Then
                    oProfile = o
                    Return sDir
                End If
            Next
        Next
        Return Nothing
    End Function

    Public Function DocumentContent(sFolderDir As String, oProfile As Dictionary(Of String, Object)) As Byte()
        Return File.ReadAllBytes(Path.Combine(sFolderDir, oProfile("document_number").ToString & ".bin"))
    End Function

    ''' <summary>Every document in the directory and the folders below it, or in the whole library when sDir is Nothing.</summary>
    Public Function DocumentsUnder(sDir As String) As List(Of Dictionary(Of String, Object))
        Dim oList As New List(Of Dictionary(Of String, Object))
        Dim sStart As String = If(sDir, msRoot)
        For Each sFile As String In Directory.GetFiles(sStart, "*.json", SearchOption.AllDirectories)
            oList.Add(ReadDocument(sFile))
        Next
        oList.Sort(Function(a, b) CInt(a("document_number")).CompareTo(CInt(b("document_number"))))
        Return oList
    End Function

    Private Function ReadDocument(sFile As String) As Dictionary(Of String, Object)
        Return moJson.Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(sFile))
    End Function

    Public Shared Function IsoDate(d As Date) As String
        Return d.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
