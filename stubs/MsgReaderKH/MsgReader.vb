' Stand-in for the MsgReader (KH) library's MsgReader class: loads a .msg file and gives its sender's address, read with the served MsgReader package.
Imports System

Namespace MsgReader
    Public Class MsgReader
        Private msSenderAddress As String = String.Empty

        ''' <summary>True: addresses are taken as the file holds them, never looked up in a directory (none is looked up here either way).</summary>
        Public Sub NoLDAP(ByVal bNoLDAP As Boolean)
        End Sub

        Public Sub LoadFile(ByVal sPath As String)
            Using oMessage As New Global.MsgReader.Outlook.Storage.Message(sPath)
                Dim sAddress As String = Nothing
                If oMessage.Sender IsNot Nothing Then sAddress = oMessage.Sender.Email
                msSenderAddress = If(sAddress, String.Empty)
            End Using
        End Sub

        Public ReadOnly Property SenderAddress As String
            Get
                Return msSenderAddress
            End Get
        End Property
    End Class
End Namespace
