Namespace RendaVik.MachPanel.BusinessObjects
    ''' <summary>
    ''' The modules a company has enabled.
    ''' </summary>
    Public Class ModuleInfo
        ''' <summary>
        ''' Helper.GetModuleInfo sets these flags by name, as "Is" &amp; ModuleName &amp; "Enabled",
        ''' so each property name must match a ModuleName value in CompanyModules, and renaming one
        ''' breaks that lookup. Every flag starts False, so a company with no CompanyModules rows
        ''' gets all False, and a flag becomes True only when its module is listed.
        ''' </summary>
        Public Property IsActiveDirectoryEnabled As Boolean
        Public Property IsBillingEnabled As Boolean
        Public Property IsCRMEnabled As Boolean
        Public Property IsDedicatedHostingEnabled As Boolean
        Public Property IsDomainRegistrationEnabled As Boolean
        Public Property IsExchangeEnabled As Boolean
        Public Property IsHostedVoiceEnabled As Boolean
        Public Property IsLyncEnabled As Boolean
        Public Property IsMiscHostingEnabled As Boolean
        Public Property IsOffice365Enabled As Boolean
        Public Property IsRDSEnabled As Boolean
        Public Property IsSIPHostingEnabled As Boolean
        Public Property IsSSLEnabled As Boolean
        Public Property IsSharePointEnabled As Boolean
        Public Property IsVPSEnabled As Boolean
        Public Property IsWHMCSEnabled As Boolean
        Public Property IsWebHostingEnabled As Boolean
        Public Property IsWirelessEnabled As Boolean
        Public Property IsWorkFolderEnabled As Boolean
    End Class
End Namespace
