' Shared licensing constants: an offline license duration, an update-check interval, a product key
' mask pattern, and connection settings for an online license database.
Namespace SelteRen
Partial Public Module SelteRen_CommonConst
    Public Const OfflineLicenseDuration As Integer = 7
    Public Const UpdateCheckInterval As Integer = 7

    Public Const LicenseProductKeyMask As String = "AAAAAA-AAAAAA-AAAAAA-AAAAAAaaaaa"

#Region " LICENSE ONLINE "
    ''' <summary>
    ''' Server, database name, user ID and password are kept together for reaching the online
    ''' license database.
    ''' </summary>
    Public Const SelteRenSqlServerURL As String = "license-db.example"
    Public Const DBName As String = "SelteRen_License"
    Public Const DBUserID As String = "license_client"
    Public Const DBPassword As String = "<DB_PASSWORD>"
#End Region

End Module
End Namespace
