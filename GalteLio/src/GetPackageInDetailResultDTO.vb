''' <summary>
''' Groups four detail values, header, central, tower and tenant, into one result object, each
''' settable on its own.
''' </summary>
Public Class getPackageInDetailResultDTO
    Public Property getPackageHeaderDetail As getPackageInHeaderDetailData
    Public Property getPackageCentralDetail As getPackageInCentralDetailData
    Public Property getPackageTowerDetail As getPackageInTowerDetailData
    Public Property getPackageTenantDetail As getPackageInTenantDetailData
End Class
