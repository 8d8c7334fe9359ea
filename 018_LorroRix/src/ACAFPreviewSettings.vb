''' <summary>
''' Reads ZenroTro.PreviewControl.LegacyPreviewer on every access and exposes that flag plus a
''' minimum previewer width: 300 when it is set, else 450.
''' </summary>
Public Class ACAFPreviewSettings
  Public ReadOnly Property UseLegacyPreviewer() As Boolean
    Get
      Return ZenroTro.PreviewControl.LegacyPreviewer
    End Get
  End Property

  Public ReadOnly Property PreviewerMinWidth() As Integer
    Get
      If ZenroTro.PreviewControl.LegacyPreviewer Then
        Return 300
      End If
      Return 450
    End Get
  End Property

End Class
