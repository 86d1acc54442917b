''' <summary>
''' Holds the tower part of a package-in detail, exposed through getPackageTowerDetail of
''' getPackageInDetailResultDTO_V2. It stores time, by, storage id and note strings; a modify flag;
''' accepted-by and modified-by names; and a modification timestamp. Members are independent get/set
''' pairs with no checks, so unset strings read as Nothing.
''' </summary>
Public Class getPackageInTowerDetailData_V2

    ''' <summary>
    ''' The time is held as free text. No date or time format is required, and assigned text is
    ''' returned unchanged.
    ''' </summary>
    Private _CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_TIME() As String
        Get
            Return _CTOWER_DPT_TIME
        End Get
        Set(ByVal value As String)
            _CTOWER_DPT_TIME = value
        End Set
    End Property

    Private _CTOWER_DPT_BY As String
    Public Property CTOWER_DPT_BY() As String
        Get
            Return _CTOWER_DPT_BY
        End Get
        Set(ByVal value As String)
            _CTOWER_DPT_BY = value
        End Set
    End Property

    Private _CTOWER_STORAGE_ID As String
    Public Property CTOWER_STORAGE_ID() As String
        Get
            Return _CTOWER_STORAGE_ID
        End Get
        Set(ByVal value As String)
            _CTOWER_STORAGE_ID = value
        End Set
    End Property

    Private _CTOWER_NOTE As String
    Public Property CTOWER_NOTE() As String
        Get
            Return _CTOWER_NOTE
        End Get
        Set(ByVal value As String)
            _CTOWER_NOTE = value
        End Set
    End Property

    ''' <summary>
    ''' The flag and the modified-by and modified-date members are set separately, and nothing here
    ''' keeps them in step.
    ''' </summary>
    Private _LMODIFY As Boolean
    Public Property LMODIFY() As Boolean
        Get
            Return _LMODIFY
        End Get
        Set(ByVal value As Boolean)
            _LMODIFY = value
        End Set
    End Property

    Private _CACCEPTED_BY As String
    Public Property CACCEPTED_BY() As String
        Get
            Return _CACCEPTED_BY
        End Get
        Set(ByVal value As String)
            _CACCEPTED_BY = value
        End Set
    End Property

    Private _CMODIFIED_BY As String
    Public Property CMODIFIED_BY() As String
        Get
            Return _CMODIFIED_BY
        End Get
        Set(ByVal value As String)
            _CMODIFIED_BY = value
        End Set
    End Property

    ''' <summary>
    ''' An unset timestamp reads as DateTime.MinValue rather than Nothing, so readers that treat
    ''' that value as missing must test for it explicitly.
    ''' </summary>
    Private _DMODIFIED_DATE As DateTime
    Public Property DMODIFIED_DATE() As DateTime
        Get
            Return _DMODIFIED_DATE
        End Get
        Set(ByVal value As DateTime)
            _DMODIFIED_DATE = value
        End Set
    End Property

End Class
