Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property App_Company() As String
            Get
                Return ResourceManager.GetString("App_Company", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property App_LogFile() As String
            Get
                Return ResourceManager.GetString("App_LogFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property App_LogFolder() As String
            Get
                Return ResourceManager.GetString("App_LogFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property App_Title() As String
            Get
                Return ResourceManager.GetString("App_Title", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property imageTitleLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imageTitleLeft", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property imageTitleMiddle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imageTitleMiddle", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property imageTitleRight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imageTitleRight", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Removal_Timeout() As String
            Get
                Return ResourceManager.GetString("Removal_Timeout", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Resource_DomainGroupsFile() As String
            Get
                Return ResourceManager.GetString("Resource_DomainGroupsFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Resource_ExtensionEncrypted() As String
            Get
                Return ResourceManager.GetString("Resource_ExtensionEncrypted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Resource_ExtensionUnencrypted() As String
            Get
                Return ResourceManager.GetString("Resource_ExtensionUnencrypted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Resource_PolicyFile() As String
            Get
                Return ResourceManager.GetString("Resource_PolicyFile", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
