Namespace My.Resources

    ''' <summary>The images of the project (My Project/Resources.resx, files in src/Resources).</summary>
    <HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("CSBrowser.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        ''' <summary>A new Bitmap on every call.</summary>
        Private Function GetImage(Name As String) As Bitmap
            Return CType(ResourceManager.GetObject(Name), Bitmap)
        End Function

        Friend ReadOnly Property domview As Bitmap
            Get
                Return GetImage("domview")
            End Get
        End Property

        Friend ReadOnly Property Internet_24 As Bitmap
            Get
                Return GetImage("Internet_24")
            End Get
        End Property

        Friend ReadOnly Property shield_green As Bitmap
            Get
                Return GetImage("shield_green")
            End Get
        End Property

        Friend ReadOnly Property shield_yellow As Bitmap
            Get
                Return GetImage("shield_yellow")
            End Get
        End Property

        Friend ReadOnly Property shield_red As Bitmap
            Get
                Return GetImage("shield_red")
            End Get
        End Property

    End Module

End Namespace
