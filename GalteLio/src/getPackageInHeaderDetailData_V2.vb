''' <summary>
''' Carries the header of a package-in detail. It holds company, property, reference, building, unit
''' and tenant identifiers; receiver and position names; a building name; a package category code,
''' name and priority; a unique code; a transaction status code and name; and the last update user
''' and date. Codes and their display names sit side by side in separate fields, and nothing here
''' ties one to the other, so whoever fills the object must keep each pair consistent. Strings start
''' as Nothing, the date as DateTime.MinValue and the priority as 0.
''' </summary>
Public Class getPackageInHeaderDetailData_V2
    ''' <summary>
    ''' Like every member in this class, the company id is stored exactly as assigned; no format or
    ''' emptiness check is made.
    ''' </summary>
    Private _CCOMPANY_ID As String
    Public Property CCOMPANY_ID() As String
        Get
            Return _CCOMPANY_ID
        End Get
        Set(ByVal value As String)
            _CCOMPANY_ID = value
        End Set
    End Property
    '----------------------------------------------------
    Private _CPROPERTY_ID As String
    Public Property CPROPERTY_ID() As String
        Get
            Return _CPROPERTY_ID
        End Get
        Set(ByVal value As String)
            _CPROPERTY_ID = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CREFERENCE_NO As String
    Public Property CREFERENCE_NO() As String
        Get
            Return _CREFERENCE_NO
        End Get
        Set(ByVal value As String)
            _CREFERENCE_NO = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CBUILDING_ID As String
    Public Property CBUILDING_ID() As String
        Get
            Return _CBUILDING_ID
        End Get
        Set(ByVal value As String)
            _CBUILDING_ID = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CUNIT_ID As String
    Public Property CUNIT_ID() As String
        Get
            Return _CUNIT_ID
        End Get
        Set(ByVal value As String)
            _CUNIT_ID = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CTENANT_ID As String
    ''' <summary>
    ''' CTENANT_ID is independent of CUNIT_ID and CBUILDING_ID; setting one does not fill or check
    ''' the others.
    ''' </summary>
    Public Property CTENANT_ID() As String
        Get
            Return _CTENANT_ID
        End Get
        Set(ByVal value As String)
            _CTENANT_ID = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CRECEIVER_NAME As String
    Public Property CRECEIVER_NAME() As String
        Get
            Return _CRECEIVER_NAME
        End Get
        Set(ByVal value As String)
            _CRECEIVER_NAME = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CPOSITION_NAME As String
    Public Property CPOSITION_NAME() As String
        Get
            Return _CPOSITION_NAME
        End Get
        Set(ByVal value As String)
            _CPOSITION_NAME = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CBUILDING_NAME As String
    Public Property CBUILDING_NAME() As String
        Get
            Return _CBUILDING_NAME
        End Get
        Set(ByVal value As String)
            _CBUILDING_NAME = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CPACKAGE_CATEGORY As String
    ''' <summary>
    ''' CPACKAGE_CATEGORY and CPACKAGE_CATEGORY_NAME are separate strings. Assigning one leaves the
    ''' other unchanged, so a caller that changes the code must also update the name.
    ''' </summary>
    Public Property CPACKAGE_CATEGORY() As String
        Get
            Return _CPACKAGE_CATEGORY
        End Get
        Set(ByVal value As String)
            _CPACKAGE_CATEGORY = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CPACKAGE_CATEGORY_NAME As String
    Public Property CPACKAGE_CATEGORY_NAME() As String
        Get
            Return _CPACKAGE_CATEGORY_NAME
        End Get
        Set(ByVal value As String)
            _CPACKAGE_CATEGORY_NAME = value
        End Set
    End Property

    '----------------------------------------------------
    Private _CUNIQUE_CODE As String
    ''' <summary>
    ''' Stored as given. Nothing in this class checks that the code is unique, non-empty or of any
    ''' length.
    ''' </summary>
    Public Property CUNIQUE_CODE() As String
        Get
            Return _CUNIQUE_CODE
        End Get
        Set(ByVal value As String)
            _CUNIQUE_CODE = value
        End Set
    End Property
    '----------------------------------------------------
    Private _CTRANSACTION_STATUS_CODE As String
    ''' <summary>
    ''' As with the category pair, the status code and CTRANSACTION_STATUS_NAME are set separately.
    ''' They can disagree if a caller updates only one of them.
    ''' </summary>
    Public Property CTRANSACTION_STATUS_CODE() As String
        Get
            Return _CTRANSACTION_STATUS_CODE
        End Get
        Set(ByVal value As String)
            _CTRANSACTION_STATUS_CODE = value
        End Set
    End Property
    '----------------------------------------------------
    Private _CTRANSACTION_STATUS_NAME As String
    Public Property CTRANSACTION_STATUS_NAME() As String
        Get
            Return _CTRANSACTION_STATUS_NAME
        End Get
        Set(ByVal value As String)
            _CTRANSACTION_STATUS_NAME = value
        End Set
    End Property
    '----------------------------------------------------
    Private _CUPDATE_BY As String
    ''' <summary>
    ''' The update fields are not stamped automatically. Setting other properties leaves CUPDATE_BY
    ''' and DUPDATE_DATE unchanged unless the caller assigns them too.
    ''' </summary>
    Public Property CUPDATE_BY() As String
        Get
            Return _CUPDATE_BY
        End Get
        Set(ByVal value As String)
            _CUPDATE_BY = value
        End Set
    End Property

    '----------------------------------------------------
    Private _DUPDATE_DATE As Date
    ''' <summary>
    ''' Declared as Date, which is the same type as DateTime. When unset it reads as
    ''' DateTime.MinValue, not Nothing.
    ''' </summary>
    Public Property DUPDATE_DATE() As Date
        Get
            Return _DUPDATE_DATE
        End Get
        Set(ByVal value As Date)
            _DUPDATE_DATE = value
        End Set
    End Property

    '----------------------------------------------------
    Private _IPACKAGE_CATEGORY_PRIORITY As Integer
    ''' <summary>
    ''' Defaults to 0, so a priority of 0 cannot be told apart from a missing one. No range is
    ''' enforced, and any Integer, including a negative one, is accepted.
    ''' </summary>
    Public Property IPACKAGE_CATEGORY_PRIORITY() As Integer
        Get
            Return _IPACKAGE_CATEGORY_PRIORITY
        End Get
        Set(ByVal value As Integer)
            _IPACKAGE_CATEGORY_PRIORITY = value
        End Set
    End Property

End Class
