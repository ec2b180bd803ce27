Namespace My.Resources
    ''' <summary>The program's own resources (Resources.resx); the art is a blank placeholder.</summary>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("csReplication.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property cysania_adm() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cysania_adm"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
