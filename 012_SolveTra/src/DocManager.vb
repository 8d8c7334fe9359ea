' Routes a document conversion by file-name extension: word-processing formats go to ConvertToDOCX
' and spreadsheet formats go to ConvertToXLSX. Any other type is reported through a
' DocManagerResult, not thrown. Shared properties hold bespoke start and end tokens and lazily
' cache the Word application and document COM types, resolved from their ProgIDs on first access.
' The shorter overloads forward to the full ones with the extra flags set to False.
Option Strict Off
Imports System
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Xml.Serialization


Partial Public Class DocManager

    Private Shared _BespokeStartToken As String
    Public Shared Property BespokeStartToken() As String
        Get
            Return _BespokeStartToken
        End Get
        Set(ByVal Value As String)
            _BespokeStartToken = Value
        End Set
    End Property

    Private Shared _BespokeEndToken As String
    Public Shared Property BespokeEndToken() As String
        Get
            Return _BespokeEndToken
        End Get
        Set(ByVal Value As String)
            _BespokeEndToken = Value
        End Set
    End Property

    ''' <summary>
    ''' Type.GetTypeFromProgID returns Nothing when the ProgID is not registered, so the cache then
    ''' stays empty and the lookup is repeated on every access.
    ''' </summary>
    Private Shared goWordType As Type = Nothing
    Private Shared ReadOnly Property WordType() As Type
        Get
            If goWordType Is Nothing Then
                goWordType = Type.GetTypeFromProgID("word.application")
            End If
            Return goWordType
        End Get
    End Property

    Private Shared goWordDocumentType As Type = Nothing
    Private Shared ReadOnly Property WordDocumentType() As Type
        Get
            If goWordDocumentType Is Nothing Then
                goWordDocumentType = Type.GetTypeFromProgID("word.document")
            End If
            Return goWordDocumentType
        End Get
    End Property

    Public Shared Function ConvertDocument(ByVal sOriginal As String, ByVal sPath As String, ByVal bSetExpandShiftReturn As Boolean, ByVal bFixEvlavelXML As Boolean, ByVal bUTC As Boolean) As DocManagerResult
        Dim sExtension As String
        ' The extension is the text after the last dot, upper-cased, so "Report.final.Docx" yields
        ' "DOCX". A name with no dot yields an empty extension, which falls through to Case Else.
        If sOriginal.LastIndexOf(".") < 0 Then
            sExtension = String.Empty
        Else
            sExtension = sOriginal.Substring(sOriginal.LastIndexOf(".") + 1).ToUpper
        End If

        Select Case sExtension

            Case "HTM", "HTML", "DOCX", "DOC", "RTF", "TXT", "WPS", "ODT"
                Return ConvertToDOCX(sOriginal, sPath, bSetExpandShiftReturn, bFixEvlavelXML, bUTC)
            Case "XLS", "XLSX", "CSV", "ODS"
                Return ConvertToXLSX(sOriginal, sPath)
            ' Unsupported types build an exception object and store it in the result without
            ' throwing it. The extra output text says whether the extension was missing or just
            ' unrecognised.
            Case Else
                Dim oResult As New DocManagerResult
                oResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                oResult.DocManagerException = New Exception("There is no converter for this type of document")
                oResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
                If sExtension = String.Empty Then
                    oResult.DocManagerAdditionalOutput = "Cannot convert document " & sOriginal & ". It contains no extension so we cannot establish its type"
                Else
                    oResult.DocManagerAdditionalOutput = "Cannot convert document " & sOriginal & " of type """ & sExtension & """"
                End If
                Return oResult

        End Select

    End Function

    ''' <summary>
    ''' Convenience overload that runs ConvertDocument with all three flags set to False.
    ''' </summary>
    Public Shared Function ConvertDocument(ByVal sOriginal As String, ByVal sPath As String) As DocManagerResult
        Return ConvertDocument(sOriginal, sPath, False, False, False)
    End Function
    ''' <summary>
    ''' Converts straight to DOCX without checking the extension, passing False for the EvlavelXML
    ''' and UTC flags.
    ''' </summary>
    Public Shared Function ConvertToDOCX(ByVal sOriginal As String, ByVal sPath As String, ByVal bSetExpandShiftReturn As Boolean) As DocManagerResult
        Return ConvertToDOCX(sOriginal, sPath, bSetExpandShiftReturn, False, False)

    End Function

End Class
