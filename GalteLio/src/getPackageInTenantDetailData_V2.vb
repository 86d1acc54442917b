''' <summary>
''' Holds the tenant part of a package-in detail: time, by, storage id and note strings; a modify
''' flag; accepted-by and modified-by names; and a modification timestamp.
''' getPackageInDetailResultDTO_V2 exposes one of these through getPackageTenantDetail. Every
''' accessor simply returns or replaces its own private field.
''' </summary>
Public Class getPackageInTenantDetailData_V2

    ''' <summary>
    ''' The time is a String rather than a DateTime, so it is neither validated nor parsed here and
    ''' comes back exactly as it was set.
    ''' </summary>
    Private _CTENANT_DPT_TIME As String
    Public Property CTENANT_DPT_TIME() As String
        Get
            Return _CTENANT_DPT_TIME
        End Get
        Set(ByVal value As String)
            _CTENANT_DPT_TIME = value
        End Set
    End Property

    Private _CTENANT_DPT_BY As String
    Public Property CTENANT_DPT_BY() As String
        Get
            Return _CTENANT_DPT_BY
        End Get
        Set(ByVal value As String)
            _CTENANT_DPT_BY = value
        End Set
    End Property

    Private _CTENANT_STORAGE_ID As String
    Public Property CTENANT_STORAGE_ID() As String
        Get
            Return _CTENANT_STORAGE_ID
        End Get
        Set(ByVal value As String)
            _CTENANT_STORAGE_ID = value
        End Set
    End Property

    Private _CTENANT_NOTE As String
    Public Property CTENANT_NOTE() As String
        Get
            Return _CTENANT_NOTE
        End Get
        Set(ByVal value As String)
            _CTENANT_NOTE = value
        End Set
    End Property

    ''' <summary>
    ''' The flag is False until assigned. Changing CMODIFIED_BY or DMODIFIED_DATE does not set it,
    ''' so the caller keeps the three consistent.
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
    ''' When never assigned this reads as DateTime.MinValue, because a DateTime value cannot be
    ''' Nothing.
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
