' Which call/desktop setting changed (IChatTabs.Update*Settings); same values as OM.RD.UpdateRDType.
Public Enum UpdateRDType
    All = OM.RD.UpdateRDType.All
    MasterVolumn = OM.RD.UpdateRDType.MasterVolumn
    ActivationLevel = OM.RD.UpdateRDType.ActivationLevel
End Enum
