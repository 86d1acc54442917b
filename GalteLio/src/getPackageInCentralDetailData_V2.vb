''' <summary>
''' Holds the central part of a package-in detail: time, by, storage id and note strings; a modify
''' flag; accepted-by and modified-by names; and a modification timestamp.
''' getPackageInDetailResultDTO_V2 holds one of these next to the header, tower and tenant parts. It
''' has the same eight-member shape as the tower and tenant parts, with a different name prefix.
''' Each property is an independent get/set over its own field.
''' </summary>
Public Class getPackageInCentralDetailData_V2

    ''' <summary>
    ''' The time is kept as a String, so no format is enforced or parsed here. Whatever text is
    ''' assigned is returned unchanged, whereas DMODIFIED_DATE below is a real DateTime.
    ''' </summary>
    Private _CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_TIME() As String
        Get
            Return _CCENTRAL_DPT_TIME
        End Get
        Set(ByVal value As String)
            _CCENTRAL_DPT_TIME = value
        End Set
    End Property

    Private _CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_DPT_BY() As String
        Get
            Return _CCENTRAL_DPT_BY
        End Get
        Set(ByVal value As String)
            _CCENTRAL_DPT_BY = value
        End Set
    End Property

    Private _CCENTRAL_STORAGE_ID As String
    Public Property CCENTRAL_STORAGE_ID() As String
        Get
            Return _CCENTRAL_STORAGE_ID
        End Get
        Set(ByVal value As String)
            _CCENTRAL_STORAGE_ID = value
        End Set
    End Property

    Private _CCENTRAL_NOTE As String
    Public Property CCENTRAL_NOTE() As String
        Get
            Return _CCENTRAL_NOTE
        End Get
        Set(ByVal value As String)
            _CCENTRAL_NOTE = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False when never assigned, so a newly created object reads as not modified.
    ''' Nothing here sets the flag when other members change.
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
    ''' A DateTime cannot be Nothing, so an unset value reads as DateTime.MinValue. A reader cannot
    ''' tell an unset date from one explicitly set to that value.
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
