''' <summary>
''' Groups the parts of a package-in detail into one object: the header data plus the central, tower
''' and tenant stage data. Each part is held as a separate object reference. The accessors store and
''' return those references as given, so a part read back is the same instance that was set, and
''' edits through either reference are shared.
''' </summary>
Public Class getPackageInDetailResultDTO_V2

    ''' <summary>
    ''' All four parts start as Nothing. A reader must therefore check each part for Nothing before
    ''' reading its fields if the producer may have left it unfilled.
    ''' </summary>
    Private _getPackageHeaderDetail As getPackageInHeaderDetailData_V2
    Public Property getPackageHeaderDetail() As getPackageInHeaderDetailData_V2
        Get
            Return _getPackageHeaderDetail
        End Get
        Set(value As getPackageInHeaderDetailData_V2)
            _getPackageHeaderDetail = value
        End Set
    End Property

    Private _getPackageCentralDetail As getPackageInCentralDetailData_V2
    Public Property getPackageCentralDetail() As getPackageInCentralDetailData_V2
        Get
            Return _getPackageCentralDetail
        End Get
        Set(value As getPackageInCentralDetailData_V2)
            _getPackageCentralDetail = value
        End Set
    End Property

    Private _getPackageTowerDetail As getPackageInTowerDetailData_V2
    Public Property getPackageTowerDetail() As getPackageInTowerDetailData_V2
        Get
            Return _getPackageTowerDetail
        End Get
        Set(value As getPackageInTowerDetailData_V2)
            _getPackageTowerDetail = value
        End Set
    End Property

    Private _getPackageTenantDetail As getPackageInTenantDetailData_V2
    Public Property getPackageTenantDetail() As getPackageInTenantDetailData_V2
        Get
            Return _getPackageTenantDetail
        End Get
        Set(value As getPackageInTenantDetailData_V2)
            _getPackageTenantDetail = value
        End Set
    End Property
End Class
