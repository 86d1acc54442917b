''' <summary>
''' Holds the expedition part of an outgoing package's detail: time, by, storage id and note
''' strings; a modify flag; accepted-by and modified-by names; and a modification timestamp. It has
''' the same eight-member shape as the package-in stage parts, but with its own name prefix and no
''' shared base type or interface. Mapping code must therefore name each field explicitly. Each
''' accessor reads or replaces only its own field.
''' </summary>
Public Class getPackageOutExpeditionDetailData

    ''' <summary>
    ''' The expedition time is a String, so any text, including an empty or malformed one, is
    ''' accepted and returned unchanged.
    ''' </summary>
    Private _CEXPEDITION_DPT_TIME As String
    Public Property CEXPEDITION_DPT_TIME() As String
        Get
            Return _CEXPEDITION_DPT_TIME
        End Get
        Set(ByVal value As String)
            _CEXPEDITION_DPT_TIME = value
        End Set
    End Property

    Private _CEXPEDITION_DPT_BY As String
    Public Property CEXPEDITION_DPT_BY() As String
        Get
            Return _CEXPEDITION_DPT_BY
        End Get
        Set(ByVal value As String)
            _CEXPEDITION_DPT_BY = value
        End Set
    End Property

    Private _CEXPEDITION_STORAGE_ID As String
    Public Property CEXPEDITION_STORAGE_ID() As String
        Get
            Return _CEXPEDITION_STORAGE_ID
        End Get
        Set(ByVal value As String)
            _CEXPEDITION_STORAGE_ID = value
        End Set
    End Property

    Private _CEXPEDITION_NOTE As String
    Public Property CEXPEDITION_NOTE() As String
        Get
            Return _CEXPEDITION_NOTE
        End Get
        Set(ByVal value As String)
            _CEXPEDITION_NOTE = value
        End Set
    End Property

    ''' <summary>
    ''' False by default. No other setter in this class changes it, so marking a record modified is
    ''' left entirely to the caller.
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
    ''' Being a DateTime, this cannot hold Nothing. An unset value shows up as DateTime.MinValue.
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
