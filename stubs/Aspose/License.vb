' Stands in for Aspose.*.License (Pdf, Words, Cells, Email, Html, Imaging, Slides, Zip): a licence that accepts no key.

Namespace Aspose

    ''' <summary>Shared by every product licence: no licence text is accepted, so the libraries stay in their unlicensed state.</summary>
    Public MustInherit Class LicenseBase
        Public Sub SetLicense(licenseStream As IO.Stream)
            Throw New InvalidOperationException("No licence key is accepted by this build.")
        End Sub
        Public Sub SetLicense(licenseName As String)
            Throw New InvalidOperationException("No licence key is accepted by this build.")
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Words
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Cells
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Email
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Html
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Imaging
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Slides
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
Namespace Aspose.Zip
    Public Class License : Inherits Aspose.LicenseBase : End Class
End Namespace
