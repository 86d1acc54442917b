' Anchor classes of the per-procedure resources (RSP_<procedure>Resources): R_Utility.R_GetError looks
' a procedure's error messages up by the anchor's namespace.
Namespace Global.RSP_BF_CANCEL_BOOKINGResources
    ''' <summary>
    ''' Empty by design: only the namespace around it is read, so members added here would serve no
    ''' lookup.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_BF_MAINTAIN_BOOKING_FACILITYResources
    ''' <summary>
    ''' Every anchor uses the same class name, and only the enclosing namespace tells them apart, so
    ''' code that names one must qualify it fully.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_BF_RESCHEDULE_BOOKING_FACILITYResources
    ''' <summary>
    ''' The booking anchors follow the pattern Global.RSP_&lt;procedure&gt;Resources exactly; Global
    ''' keeps each namespace from being nested under the project's root namespace.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_BP_ADMIN_LOGINResources
    ''' <summary>
    ''' Anchor for the admin login procedure's messages, separate from the OS user login anchor
    ''' further down.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_BP_GET_EFORM_ADMINResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_BP_MAINTAIN_WORKKING_PERMITResources
    ''' <summary>
    ''' The namespace copies the procedure name as it stands, doubled K included, because the name
    ''' is what ties the two together.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_ACCEPT_ORDERResources
    ''' <summary>
    ''' The RSP_OS_ anchors cover the order and product procedures, and each procedure gets its own
    ''' namespace even when two names sound alike.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_ADD_PRODUCT_QUANTITY_ON_ORDERResources
    ''' <summary>
    ''' Adding and rolling back product quantity on an order have separate anchors, so each
    ''' procedure's messages stay apart.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_CANCEL_ORDERResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_AVAILABLE_VENDOR_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_EXPECTED_DELIVERY_TIME_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_ORDER_DETAIL_ACCESSIBLEResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_ORDER_DETAIL_HEADERResources
    ''' <summary>
    ''' Each order detail procedure has its own anchor: header, photo, product list, summary and
    ''' accessible are looked up separately.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_ORDER_DETAIL_PHOTOResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_ORDER_DETAIL_PRODUCT_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_ORDER_DETAIL_SUMMARYResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_PRODUCT_DETAILResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_PRODUCT_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_TENANT_ORDER_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_VENDOR_ORDER_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_GET_VENDOR_USER_DETAILResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_INSERT_ORDERResources
    ''' <summary>
    ''' Insert order and insert order detail are two procedures and need two anchors; one cannot
    ''' stand in for the other.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_INSERT_ORDER_DETAILResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_ROLLBACK_PRODUCT_QUANTITY_ON_ORDERResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_UPDATE_PRODUCTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_UPDATE_PRODUCT_PROFIT_SHARINGResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_USER_LOGINResources
    ''' <summary>
    ''' Anchor for the OS user login, distinct from the admin login anchor above.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_OS_VALIDATE_PRODUCT_AVAILABILITYResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_BYPS_DISCARD_PKG_INResources
    ''' <summary>
    ''' The RSP_PM_ anchors cover the package procedures, from lists and details to insert, proceed,
    ''' cancel, complete and bypass.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_BYPS_MANUAL_PKG_INResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_CANCEL_PACKAGE_INResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_CANCEL_PACKAGE_OUTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_CMPLT_FROM_CTR_PKG_INResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_CMPLT_FROM_TWR_PKG_OUTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_BUILDING_LISTResources
    ''' <summary>
    ''' The list lookups (building, floor, unit and package categories) have anchors too, so their
    ''' errors resolve the same way as those of the write procedures.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_FLOOR_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_PACKAGE_CATEGORIESResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_PACKAGE_IN_DETAILResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_PACKAGE_OUT_DETAILResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_PRRTY_PKG_IN_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_PRRTY_PKG_OUT_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_TENANT_PACKAGE_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_GET_UNIT_LISTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_INSERT_PACKAGE_INResources
    ''' <summary>
    ''' The package in and package out procedures have parallel anchors, and a new procedure on
    ''' either side needs its own.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_INSERT_PACKAGE_OUTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_MODIFY_PACKAGE_INResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_PROCEED_PACKAGE_INResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_PROCEED_PACKAGE_OUTResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_VALIDATE_DETAIL_PACKAGE_INResources
    Public Class Resources_Dummy_Class
    End Class
End Namespace
Namespace Global.RSP_PM_VALIDATE_PACKAGE_INResources
    ''' <summary>
    ''' To add a procedure, add a namespace named RSP_&lt;procedure&gt;Resources that holds this
    ''' empty class, in the same form as the ones above.
    ''' </summary>
    Public Class Resources_Dummy_Class
    End Class
End Namespace
