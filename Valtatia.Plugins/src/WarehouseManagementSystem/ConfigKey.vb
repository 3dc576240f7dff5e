' Configuration key names used within the WarehouseManagementSystem namespace, covering connection
' strings, the licensed company and last-sync markers. Declared Friend, so they are visible only
' inside this assembly.
Namespace WarehouseManagementSystem
    Friend Module ConfigKey
        Public Const LicensedCompany As String = "LicensedCompany"
        Public Const BIMConnectionString As String = "BIMConnectionString"
        Public Const LastSyncDate As String = "LastSyncDate"
        Public Const LastSyncOrderDate As String = "LastSyncOrderDate"
        Public Const SQLConnectionSMS As String = "SQLConnectionSMS"
        Public Const LastSaleOrder As String = "LastSaleOrder"
        Public Const LastSyncPeriod As String = "LastSyncPeriod"

    End Module
End Namespace
