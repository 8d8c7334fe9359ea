Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class en_IE
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("KHDocumentSelector.en-IE", GetType(en_IE).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property Attachments() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Attachments", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONAudio() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONAudio", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONExcel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONExcel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONHTML() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONHTML", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONMail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONMail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONMovie() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONMovie", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONPDF() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONPDF", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONPowerpoint() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONPowerpoint", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONUnknown() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONUnknown", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONWord() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONWord", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property LISTICONXPS() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LISTICONXPS", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property OpenFolder40() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenFolder40", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Finds localized resources of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property SharedIcon16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SharedIcon16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
