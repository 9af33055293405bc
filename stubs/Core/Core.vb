' Stand-in for Microsoft.Office.Core (office.dll), the shared Office type library: only the
' enumerations that the module and the other stand-ins name, with Office's own values.
Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityByUI = 2
        msoAutomationSecurityForceDisable = 3
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDExeMode = 4
    End Enum

    Public Enum MsoLineStyle
        msoLineSingle = 1
    End Enum
End Namespace
