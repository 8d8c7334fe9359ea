''' <summary>
''' Supplies display wording for the case, client and associate terms: the shared Global*Label
''' properties hold the current words, defaulting to "Case", "Client" and "Associate", and the
''' instance properties read them on every access, so changing a shared label changes what every
''' instance returns. Composite strings are built the same way; with GlobalCaseLabel set to
''' "Matter", SelectCaseAssociates gives "Select Matter Associates".
''' </summary>
Public Class LabelHelper

    Public Shared Property GlobalCaseLabel As String = "Case"

    Public Shared Property GlobalClientLabel As String = "Client"

    Public Shared Property GlobalAssociateLabel As String = "Associate"


    Public ReadOnly Property ClientLabel As String
        Get
            Return GlobalClientLabel
        End Get
    End Property

    Public ReadOnly Property CaseLabel As String
        Get
            Return GlobalCaseLabel
        End Get
    End Property

    Public ReadOnly Property AssociateLabel As String
        Get
            Return GlobalAssociateLabel
        End Get
    End Property

    Public ReadOnly Property LowerCaseCaseLabel As String
        Get
            Return GlobalCaseLabel.ToLower
        End Get
    End Property

    Public ReadOnly Property SelectDocumentsToAssign As String
        Get
            Return "Select documents to Assign to this " & GlobalCaseLabel
        End Get
    End Property

    Public ReadOnly Property SelectCaseAssociates As String
        Get
            Return "Select " & GlobalCaseLabel & " " & GlobalAssociateLabel & "s"
        End Get
    End Property

End Class
