Friend Module Licensing

    ''' <summary>The assembly's version information, read when the module is first used.</summary>
    Friend Info As FileVersionInfo = ReadInfo()

    Friend ReadOnly Property IsDevEnv As Boolean
        Get
            Return ComponentModel.LicenseManager.UsageMode = ComponentModel.LicenseUsageMode.Designtime
        End Get
    End Property

    ''' <summary>No licence key is held here and nothing can supply one, so the check stays in force and the
    ''' unlicensed notice is always shown.</summary>
    Friend ReadOnly Property IsUnlocked As Boolean
        Get
            Return False
        End Get
    End Property

    Friend Sub GetVersionInfo()
        Info = ReadInfo()
    End Sub

    Private Function ReadInfo() As FileVersionInfo
        Return FileVersionInfo.GetVersionInfo(GetType(Licensing).Assembly.Location)
    End Function

End Module
