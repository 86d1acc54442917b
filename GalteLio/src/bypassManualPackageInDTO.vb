''' <summary>
''' Has the same eight property names and types as bypassDiscardPackageInDTO: seven strings and an
''' optional photo held as a byte array. It is a separate class with no shared base type, so one
''' cannot be passed where the other is expected, and mapping code must copy values property by
''' property. Every accessor only reads or replaces its own private field, with no checks. Unset
''' strings stay Nothing.
''' </summary>
Public Class bypassManualPackageInDTO
    '(#001)

    Private _CPROPERTY_ID As String
    Public Property CPROPERTY_ID() As String
        Get
            Return _CPROPERTY_ID
        End Get
        Set(ByVal value As String)
            _CPROPERTY_ID = value
        End Set
    End Property

    Private _CREFERENCE_NO As String
    Public Property CREFERENCE_NO() As String
        Get
            Return _CREFERENCE_NO
        End Get
        Set(ByVal value As String)
            _CREFERENCE_NO = value
        End Set
    End Property

    Private _CBUILDING_ID As String
    Public Property CBUILDING_ID() As String
        Get
            Return _CBUILDING_ID
        End Get
        Set(ByVal value As String)
            _CBUILDING_ID = value
        End Set
    End Property

    Private _CUNIT_ID As String
    Public Property CUNIT_ID() As String
        Get
            Return _CUNIT_ID
        End Get
        Set(ByVal value As String)
            _CUNIT_ID = value
        End Set
    End Property

    Private _CPOSITION_NAME As String
    Public Property CPOSITION_NAME() As String
        Get
            Return _CPOSITION_NAME
        End Get
        Set(ByVal value As String)
            _CPOSITION_NAME = value
        End Set
    End Property

    Private _CNOTE As String
    Public Property CNOTE() As String
        Get
            Return _CNOTE
        End Get
        Set(ByVal value As String)
            _CNOTE = value
        End Set
    End Property

    Private _CUPDATE_BY As String
    Public Property CUPDATE_BY() As String
        Get
            Return _CUPDATE_BY
        End Get
        Set(ByVal value As String)
            _CUPDATE_BY = value
        End Set
    End Property

    ''' <summary>
    ''' The photo is kept by reference, not copied. Bytes modified in the caller's array after
    ''' assignment show up through OPHOTO, and an unset photo reads as Nothing.
    ''' </summary>
    Private _OPHOTO() As Byte
    Public Property OPHOTO() As Byte()
        Get
            Return _OPHOTO
        End Get
        Set(value As Byte())
            _OPHOTO = value
        End Set
    End Property

End Class
