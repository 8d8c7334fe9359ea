' The project's images (My.Resources): blank placeholders in Resources\, embedded as DalvaNia.Resources.<name>.png.
Imports System.Drawing

Namespace My.Resources
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private Function GetImage(sName As String) As Bitmap
            Using oStream As IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("DalvaNia.Resources." & sName & ".png")
                Return New Bitmap(oStream)
            End Using
        End Function

        Friend ReadOnly Property EvlavelCircle32 As Bitmap
            Get
                Return GetImage("EvlavelCircle32")
            End Get
        End Property
        Friend ReadOnly Property attachment32 As Bitmap
            Get
                Return GetImage("attachment32")
            End Get
        End Property
        Friend ReadOnly Property Open32 As Bitmap
            Get
                Return GetImage("Open32")
            End Get
        End Property
        Friend ReadOnly Property DocPreview As Bitmap
            Get
                Return GetImage("DocPreview")
            End Get
        End Property
        Friend ReadOnly Property QuestionMark32 As Bitmap
            Get
                Return GetImage("QuestionMark32")
            End Get
        End Property
        Friend ReadOnly Property UpdateFolder As Bitmap
            Get
                Return GetImage("UpdateFolder")
            End Get
        End Property
        Friend ReadOnly Property Contacts40 As Bitmap
            Get
                Return GetImage("Contacts40")
            End Get
        End Property
        Friend ReadOnly Property MenuItemSortUp As Bitmap
            Get
                Return GetImage("MenuItemSortUp")
            End Get
        End Property
        Friend ReadOnly Property MenuItemSortDown As Bitmap
            Get
                Return GetImage("MenuItemSortDown")
            End Get
        End Property
        Friend ReadOnly Property KHCircle150 As Bitmap
            Get
                Return GetImage("KHCircle150")
            End Get
        End Property
    End Module
End Namespace
