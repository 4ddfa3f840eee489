Imports VB = Microsoft.VisualBasic

Public Module MIniFiles

    Public Enum eSections
        ''' <summary>Раздел [Language]</summary>
        Language
        ''' <summary>Раздел [HVLimits]</summary>
        HVLimits
        ''' <summary>Раздел [Monitoring]</summary>
        Monitoring
        ''' <summary>Раздел [Tools]</summary>
        Tools
        ''' <summary>Раздел [MoneyCodes]</summary>
        MoneyCodes
        ''' <summary>Раздел [UserDefs]</summary>
        UserDefs
    End Enum

End Module
