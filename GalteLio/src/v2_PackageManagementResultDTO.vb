' Result types of v2_PackageManagementCLS's write jobs: each is only the type of locals that are never used.
Public Class insertPackageInResultDTO : End Class
Public Class proceedPackageInResultDTO : End Class
Public Class cancelPackageInResultDTO : End Class
Public Class modifyPackageInResultDTO : End Class
Public Class completeFromCentralPackageInResultDTO : End Class
Public Class completeFromTowerPackageInResultDTO : End Class
Public Class bypassManualPackageInResultDTO : End Class
Public Class bypassDiscardPackageInResultDTO : End Class
Public Class insertPackageOutResultDTO : End Class
Public Class proceedPackageOutResultDTO : End Class
Public Class cancelPackageOutResultDTO : End Class
Public Class completePackageOutFromTowerResultDTO : End Class
