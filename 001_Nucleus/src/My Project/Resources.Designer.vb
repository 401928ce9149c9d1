Namespace My.Resources

    ''' <summary>
    ''' The strings of My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("Nucleus.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        ''' <summary>The database version that the embedded update commands reach.</summary>
        Friend ReadOnly Property ExpectedDBVersion() As String
            Get
                Return ResourceManager.GetString("ExpectedDBVersion")
            End Get
        End Property

        ''' <summary>The base address of the update web site.</summary>
        Friend ReadOnly Property WebResources() As String
            Get
                Return ResourceManager.GetString("WebResources")
            End Get
        End Property

        ''' <summary>The base address of the online documentation.</summary>
        Friend ReadOnly Property OnlineDocs() As String
            Get
                Return ResourceManager.GetString("OnlineDocs")
            End Get
        End Property

        ''' <summary>The providers that get the test updates.</summary>
        Friend ReadOnly Property TestUsers() As String
            Get
                Return ResourceManager.GetString("TestUsers")
            End Get
        End Property

        ''' <summary>The header panel of an adult practice's exam sheet (nedPanel XML).</summary>
        Friend ReadOnly Property VKartHDRFV() As String
            Get
                Return ResourceManager.GetString("VKartHDRFV")
            End Get
        End Property

        ''' <summary>The header panel of a child practice's exam sheet (nedPanel XML).</summary>
        Friend ReadOnly Property VKartHDRGY() As String
            Get
                Return ResourceManager.GetString("VKartHDRGY")
            End Get
        End Property

        ''' <summary>The header panel of the mini-lab sheet (nedPanel XML).</summary>
        Friend ReadOnly Property MLHDR() As String
            Get
                Return ResourceManager.GetString("MLHDR")
            End Get
        End Property

    End Module

End Namespace
