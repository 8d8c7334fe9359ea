' Stand-in for Microsoft.Office.Core (office.dll): document properties, command bars and the tri-state enum, held in memory.
Imports System.Collections
Imports System.Collections.Generic

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
        msoTriStateMixed = -2
        msoTriStateToggle = -3
    End Enum

    Public Enum MsoDocProperties
        msoPropertyTypeNumber = 1
        msoPropertyTypeBoolean = 2
        msoPropertyTypeDate = 3
        msoPropertyTypeString = 4
        msoPropertyTypeFloat = 5
    End Enum

    ''' <summary>One named property of a document; removed from its collection by Delete.</summary>
    Public Class DocumentProperty
        Private ReadOnly moOwner As DocumentProperties
        Public Property Name As String
        Public Property Value As Object
        Public Property Type As MsoDocProperties
        Public Property LinkToContent As Boolean

        Friend Sub New(owner As DocumentProperties, sName As String, oType As MsoDocProperties, oValue As Object)
            moOwner = owner
            Name = sName
            Type = oType
            Value = oValue
        End Sub

        Public Sub Delete()
            moOwner.RemoveProperty(Me)
        End Sub
    End Class

    ''' <summary>The custom (or built-in) properties of a document, found by name or by 1-based index.</summary>
    Public Class DocumentProperties
        Inherits Core.OfficeCollection(Of DocumentProperty)

        ''' <summary>Raised whenever a property is added, changed through Add or deleted, so the owning document counts as changed.</summary>
        Friend Event Changed()

        Default Public ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                If TypeOf Index Is String Then
                    For Each p In moList
                        If String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return p
                    Next
                    Throw New ArgumentException("No document property named " & CStr(Index))
                End If
                Return moList(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(Name As String, LinkToContent As Boolean, Optional Type As Object = Nothing, Optional Value As Object = Nothing, Optional LinkSource As Object = Nothing) As DocumentProperty
            For Each p In moList
                If String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("A document property named " & Name & " already exists")
            Next
            Dim oType As MsoDocProperties = If(Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing, MsoDocProperties.msoPropertyTypeString, CType(CInt(Type), MsoDocProperties))
            Dim oProperty As New DocumentProperty(Me, Name, oType, Value) With {.LinkToContent = LinkToContent}
            moList.Add(oProperty)
            RaiseEvent Changed()
            Return oProperty
        End Function

        Friend Sub RemoveProperty(p As DocumentProperty)
            If moList.Remove(p) Then RaiseEvent Changed()
        End Sub

    End Class

    ''' <summary>The host's commands by their IdMso; ExecuteMso runs the command the host registered under that id.</summary>
    Public Class CommandBars
        Private ReadOnly moCommands As New Dictionary(Of String, Action)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Host side: registers what a built-in command does.</summary>
        Public Sub RegisterMso(idMso As String, command As Action)
            moCommands(idMso) = command
        End Sub

        Public Sub ExecuteMso(idMso As String)
            Dim a As Action = Nothing
            If Not moCommands.TryGetValue(idMso, a) Then Throw New ArgumentException("Unknown command " & idMso)
            a()
        End Sub
    End Class

    Public Class CommandBar
        Public Property Name As String
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
    End Class

End Namespace
