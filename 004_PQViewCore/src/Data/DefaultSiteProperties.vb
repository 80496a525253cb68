' Codes for default site properties; BasePower is implicitly 2, and no member has 3.
Namespace Data
    Public Enum DefaultSiteProperties
        BaseCurrent = 1
        BasePower
        CustomerNumber = 4
    End Enum
End Namespace
